' User shape for the admin user service: ID is a string, levels are a list of integers, and
' Modulos starts empty.
Namespace NsvcADMUsuarios
Public Class Usuario
    Public Property ID As String
    Public Property Nome As String
    Public Property Email As String
    Public Property Senha As String
    Public Property Status As Boolean
    Public Property DHC As String
    Public Property NivelAcesso As Integer = 0
    Public Property Nivel As New List(Of Integer)
    Public Property Modulos As String = ""
End Class
End Namespace
