' Extracts a zip archive into a destination folder using SharpZipLib, one entry at a time. Each
' entry's combined path is checked by DentroDaPasta, and the entry is skipped if that path
' resolves outside the folder. Folder entries are created and file entries are streamed to disk.
' Returns 1 after the last entry and 0 if anything throws, and the input stream is closed either
' way.
Imports System
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Public Class Compressao

    Public Function Descompactar(ByVal ficheiroZip As String, ByVal pastaDeDestino As String) As Integer
        Dim Resultado As Integer = -1
        Dim fluxoZip As ZipInputStream = Nothing
        Try
            fluxoZip = New ZipInputStream(File.OpenRead(ficheiroZip))

            Dim entrada As ZipEntry = fluxoZip.GetNextEntry()

            While Not entrada Is Nothing

                Dim nomeDeDestino As String = Path.Combine(pastaDeDestino, entrada.Name)

                If Not DentroDaPasta(nomeDeDestino, pastaDeDestino) Then
                    ' entrada fora da pasta de destino é ignorada
                ElseIf entrada.IsDirectory() Then
                    Directory.CreateDirectory(nomeDeDestino)
                Else
                    Dim BlockSize As Integer = 2048


                    Dim Local As String = Path.GetDirectoryName(nomeDeDestino)
                    If Not Directory.Exists(Local) Then
                        Directory.CreateDirectory(Local)
                    End If

                    ' Bloco(BlockSize) gives an upper bound, so the buffer has 2049 bytes.
                    ' BlockSize then holds the count from each Read, which is 0 at the end of the
                    ' entry.
                    Dim Bloco(BlockSize) As Byte

                    Using FicheiroDescompactado As FileStream = New FileStream(nomeDeDestino, FileMode.Create)

                        Do
                            BlockSize = fluxoZip.Read(Bloco, 0, Bloco.Length)

                            If BlockSize > 0 Then
                                FicheiroDescompactado.Write(Bloco, 0, BlockSize)
                            Else
                                Exit Do
                            End If
                        Loop
                    End Using
                End If
                entrada = fluxoZip.GetNextEntry()
            End While
            Resultado = 1

        Catch
            Resultado = 0

        Finally
            If (fluxoZip IsNot Nothing) Then
                fluxoZip.Close()
            End If
        End Try
        Return Resultado

    End Function

    Private Shared Function DentroDaPasta(ByVal caminho As String, ByVal pasta As String) As Boolean
        Dim Base As String = Path.GetFullPath(If(String.IsNullOrEmpty(pasta), ".", pasta))
        ' The trailing separator keeps C:\out from accepting a sibling such as C:\outro\a.txt.
        If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then Base &= Path.DirectorySeparatorChar
        Dim Completo As String = Path.GetFullPath(caminho)
        ' Example: folder C:\out and entry ..\x.txt resolve to C:\x.txt, which lacks the prefix
        ' C:\out\, so the entry is skipped.
        Return Completo.StartsWith(Base, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
