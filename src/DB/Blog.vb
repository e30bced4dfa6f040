' Plain record for a blog post, with its dates kept as strings rather than DateTime.
Namespace DB
Public Class Blog
    Public Property Id As Integer
    Public Property Titulo As String
    Public Property Conteudo As String
    Public Property DataHora As String
    Public Property Status As Boolean
    Public Property Slug As String
    Public Property Token As String
    Public Property DHC As String
End Class
End Namespace
