Imports System.Security.Cryptography
Imports System.Text

Namespace CYTARIA.Criptografia
''' <summary>
''' AES keyed by chave. The IV also comes from chave, so the same text always gives the same
''' Base64 result, which lets a typed password be compared with the stored one.
''' </summary>
Public Class Criptografia
    Private ReadOnly Chave() As Byte
    Private ReadOnly Vetor() As Byte

    Public Sub New(ByVal chave As String)
        Using sha As SHA256 = SHA256.Create(), md5 As MD5 = MD5.Create()
            Me.Chave = sha.ComputeHash(Encoding.UTF8.GetBytes(chave))
            Me.Vetor = md5.ComputeHash(Encoding.UTF8.GetBytes(chave))
        End Using
    End Sub

    Public Function Cifrar(ByVal texto As String) As String
        Using aes As Aes = Aes.Create(), cifrador As ICryptoTransform = aes.CreateEncryptor(Chave, Vetor)
            Dim dados() As Byte = Encoding.UTF8.GetBytes(texto)
            Return Convert.ToBase64String(cifrador.TransformFinalBlock(dados, 0, dados.Length))
        End Using
    End Function
End Class
End Namespace
