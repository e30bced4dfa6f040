' Partner record stored in tbParceiros, where Id is the _id and DHC holds the creation time as
' text.
Namespace DB
Public Class Parceiro
    Public Property Id As Integer
    Public Property Titulo As String
    Public Property Link As String
    Public Property Status As Boolean
    Public Property Token As String
    Public Property DHC As String

End Class
End Namespace
