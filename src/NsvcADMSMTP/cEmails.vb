Namespace NsvcADMSMTP
''' <summary>
''' Carries the two appSettings addresses that svcContato sends each form to.
''' </summary>
Public Class cEmails
    Public Property EmailContato As String
    Public Property EmailProposta As String
End Class
End Namespace
