Namespace NsvcADM
''' <summary>
''' Body of svcADM.Login, which needs a non-empty Email and a non-Nothing Senha.
''' </summary>
Public Class Login
    Public Property Email As String
    Public Property Senha As String
End Class
End Namespace
