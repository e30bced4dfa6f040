' Counter document: Id names a sequence and seq holds its last value.
Namespace DB
Public Class counters
    Public Property Id As String
    Public Property seq As Integer
End Class
End Namespace
