Imports System.Security.Cryptography
Imports System.Text

Namespace CYTARIA.HASH
    Public Class Arquivo

        ''' <summary>
        ''' Streams the file, opened read-only, through MD5 and returns the 16-byte digest as 32
        ''' lowercase hex characters. Both Using blocks dispose the stream and hasher even if
        ''' hashing throws. A missing file makes the FileStream constructor throw before any
        ''' hashing.
        ''' </summary>
        Public Shared Function MD5CalcFile(ByVal filepath As String) As String
            Using reader As New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
                Using md5 As New MD5CryptoServiceProvider
                    Dim hash() As Byte = md5.ComputeHash(reader)
                    Return ByteArrayToString(hash)
                End Using
            End Using
        End Function
        ''' <summary>
        ''' Hashes an in-memory array, so for the same content it returns the same string as the
        ''' path overload.
        ''' </summary>
        Public Shared Function MD5CalcFile(ByVal fileBytes As Byte()) As String
            Using md5 As New MD5CryptoServiceProvider
                Dim hash() As Byte = md5.ComputeHash(fileBytes)
                Return ByteArrayToString(hash)
            End Using
        End Function

        ''' <summary>
        ''' SHA-512 gives 64 bytes, so the returned string is 128 hex characters.
        ''' </summary>
        Public Shared Function SHA512CalcFile(ByVal filepath As String) As String
            Using reader As New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
                Using SHA512 As New SHA512CryptoServiceProvider
                    Dim hash() As Byte = SHA512.ComputeHash(reader)
                    Return ByteArrayToString(hash)
                End Using
            End Using
        End Function
        Public Shared Function SHA512CalcFile(ByVal fileBytes As Byte()) As String
            Using SHA512 As New SHA512CryptoServiceProvider
                Dim hash() As Byte = SHA512.ComputeHash(fileBytes)
                Return ByteArrayToString(hash)
            End Using
        End Function

        ''' <summary>
        ''' "X2" turns each byte into two uppercase hex digits, and the whole string is lowered at
        ''' the end, so byte 10 gives "0A" and then "0a". The capacity is preset to twice the
        ''' length. An empty array gives an empty string.
        ''' </summary>
        Private Shared Function ByteArrayToString(ByVal arrInput() As Byte) As String
            Dim sb As New StringBuilder(arrInput.Length * 2)
            For i As Integer = 0 To arrInput.Length - 1
                sb.Append(arrInput(i).ToString("X2"))
            Next
            Return sb.ToString().ToLower
        End Function

    End Class

End Namespace
