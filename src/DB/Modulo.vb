' Plain record for a module entry, with its level value stored as a string.
Namespace DB
Public Class Modulo
    Public Property Id As Integer
    Public Property Modulo As String
    Public Property URL As String
    Public Property ValorNivel As String
    Public Property Status As Boolean
End Class
End Namespace
