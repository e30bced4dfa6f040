Namespace NsvcContato
''' <summary>
''' The same fields as ContatoGeral plus Empresa, sent to the EmailProposta address.
''' </summary>
Public Class Proposta
    Public Property Nome As String
    Public Property Email As String
    Public Property Telefone As String
    Public Property Empresa As String
    Public Property Mensagem As String
End Class
End Namespace
