Namespace NsvcADMSMTP
''' <summary>
''' Mirrors Web.config's smtp network settings; SalvaSMTP also copies User into EmailSMTP.
''' </summary>
Public Class cSMTP
    Public Property User As String
    Public Property Password As String
    Public Property Host As String
    Public Property Port As Integer
    Public Property SSL As Boolean
End Class
End Namespace
