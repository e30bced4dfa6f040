' Module-wide helpers: a shared Criptografia instance and a random key builder drawing from a
' cryptographic number source.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports MongoDB
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Builders
Imports System.Net.Mail

Public Module DefaultModule

    Public CRIPTO As New CYTARIA.Criptografia.Criptografia("CHAVE_CRIPTOGRAFIA_AQUI")

    Private ReadOnly Gerador As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()

    Private Function Sorteia(ByVal limite As Integer) As Integer
        Dim B(3) As Byte
        ' The generator is one shared instance, so calls to it are serialized across threads.
        SyncLock Gerador
            Gerador.GetBytes(B)
        End SyncLock
        ' Returns 0 to limite-1. limite must be positive, since 0 divides by zero and a negative
        ' value fails CUInt.
        Return CInt(BitConverter.ToUInt32(B, 0) Mod CUInt(limite))
    End Function

    Public Function CriaChave(ByVal tamanho As Integer) As String
        Dim Vl As String, i As Integer
        Dim C() As String = {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", _
                   "s", "t", "u", "v", "x", "z", "w", "y", "0", "2", "3", "4", "5", "6", "7", "8", "9"}
        Vl = ""
        ' Each character first draws its case and then one of the 35 entries of C. Digits are
        ' unchanged by UCase, and a tamanho of 0 or less gives an empty string.
        For i = 1 To tamanho
            If Sorteia(2) = 1 Then
                Vl = Vl + UCase(C(Sorteia(C.Length)))
            Else
                Vl = Vl + LCase(C(Sorteia(C.Length)))
            End If
        Next
        Return Vl
    End Function
End Module
