Namespace NsvcADM
''' <summary>
''' Body of svcADM.AlterarSenha, which refuses Nothing or an empty Senha.
''' </summary>
Public Class AlterarSenha
    Public Property Senha As String
End Class
End Namespace
