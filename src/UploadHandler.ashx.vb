Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState

''' <summary>
''' Takes image uploads for two modules and saves each into its own folder under the application
''' root. IRequiresSessionState gives it session access for the login check.
''' </summary>
Public Class UploadHandler
    Implements System.Web.IHttpHandler, IRequiresSessionState

    Dim IDCliente As Integer = 0
    ' Only the image types that Web.config hands to ImagemHandler are kept.
    Private Shared ReadOnly TiposImagem() As String = {".jpg", ".jpeg", ".png", ".gif", ".bmp"}

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' The timeout is in seconds, so 10800 allows three hours for large uploads.
        context.Server.ScriptTimeout = 10800
        ' Only "parceiros" or "blog" requests that carry a file field named "imagem" are handled.
        ' Any other request gets an empty response with the default status.
        If context.Request("modulo") = "parceiros" AndAlso context.Request.Files("imagem") IsNot Nothing Then
            ' Rejects the request unless a login exists and its Id is positive. 605 is a
            ' non-standard status that the client must read as failure.
            If Not ADM.ADMFactory.VerificaLogin OrElse ADM.ADMFactory.DadosLogin.Id > 0 = False Then
                context.Response.Write("Faça Login")
                context.Response.StatusCode = 605
                Exit Sub
            End If
            Dim arquivoImagem As HttpPostedFile = context.Request.Files("imagem")

            Dim extensao As String = ""
            ' If GetExtension throws, extensao stays empty and the whitelist below rejects the
            ' upload.
            Try
                extensao = System.IO.Path.GetExtension(arquivoImagem.FileName).ToLower
            Catch ex As Exception

            End Try
            ' The check uses the lowered extension, so "FOTO.JPG" passes as ".jpg".
            If Not TiposImagem.Contains(extensao) Then
                context.Response.StatusCode = 605
            Else
                Dim token As String = ""
                If Not System.IO.Directory.Exists(CaminhoW & "images\parceiros") Then
                    System.IO.Directory.CreateDirectory(CaminhoW & "images\parceiros")
                End If
                ' IsNumeric runs first through AndAlso, so the late-bound "> 0" comparison only
                ' sees numeric text. A positive ID becomes the file name. Every file with that
                ' name and any extension is deleted first, so a new 7.png removes an old 7.jpg.
                If IsNumeric(context.Request("ID")) AndAlso context.Request("ID") > 0 Then
                    token = context.Request("ID")
                    For Each f As String In System.IO.Directory.GetFiles(CaminhoW & "images\parceiros", token & ".*")
                        Try
                            System.IO.File.Delete(f)
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    ' Without an ID, a token sent by the client is reused, otherwise CriaChave(10)
                    ' supplies one.
                    If context.Request("token") = "" Then
                        token = CriaChave(10)
                    Else
                        token = context.Request("token")
                    End If
                End If
                ' For numeric tokens, Exit For removes only the first match in the folder and the
                ' first in each immediate subfolder. After the ID path, the folder's own matches
                ' are already gone.
                If IsNumeric(token) Then
                    For Each f As String In System.IO.Directory.GetFiles(CaminhoW & "images\parceiros\", token & ".*")
                        System.IO.File.Delete(f)
                        Exit For
                    Next
                    For Each f As String In System.IO.Directory.GetDirectories(CaminhoW & "images\parceiros")
                        For Each sf As String In System.IO.Directory.GetFiles(f, token & ".*")
                            System.IO.File.Delete(sf)
                            Exit For
                        Next
                    Next
                End If
                ' The saved extension keeps the original case of the uploaded name, so "a.JPG" is
                ' stored as token.JPG.
                Dim destino As String = CaminhoW & "images\parceiros\" & token & System.IO.Path.GetExtension(arquivoImagem.FileName)
                ' The token can come from the request, so the full path is checked to stay inside
                ' the folder before anything is written.
                If Not DentroDaPasta(CaminhoW & "images\parceiros", destino) Then
                    context.Response.StatusCode = 605
                    Return
                End If
                arquivoImagem.SaveAs(destino)
                ' The token is returned so the client can store it or send it back as "token" on a
                ' later upload.
                context.Response.Write(token)
            End If
            Return
        ElseIf context.Request("modulo") = "blog" AndAlso context.Request.Files("imagem") IsNot Nothing Then
            If Not ADM.ADMFactory.VerificaLogin OrElse ADM.ADMFactory.DadosLogin.Id > 0 = False Then
                context.Response.Write("Faça Login")
                context.Response.StatusCode = 605
                Exit Sub
            End If
            Dim arquivoImagem As HttpPostedFile = context.Request.Files("imagem")

            Dim extensao As String = ""
            Try
                extensao = System.IO.Path.GetExtension(arquivoImagem.FileName).ToLower
            Catch ex As Exception

            End Try
            If Not TiposImagem.Contains(extensao) Then
                context.Response.StatusCode = 605
            Else
                Dim token As String = ""
                If Not System.IO.Directory.Exists(CaminhoW & "images\blog") Then
                    System.IO.Directory.CreateDirectory(CaminhoW & "images\blog")
                End If
                If IsNumeric(context.Request("ID")) AndAlso context.Request("ID") > 0 Then
                    token = context.Request("ID")
                    For Each f As String In System.IO.Directory.GetFiles(CaminhoW & "images\blog", token & ".*")
                        Try
                            System.IO.File.Delete(f)
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    If context.Request("token") = "" Then
                        token = CriaChave(10)
                    Else
                        token = context.Request("token")
                    End If
                End If
                If IsNumeric(token) Then
                    For Each f As String In System.IO.Directory.GetFiles(CaminhoW & "images\blog\", token & ".*")
                        System.IO.File.Delete(f)
                        Exit For
                    Next
                    For Each f As String In System.IO.Directory.GetDirectories(CaminhoW & "images\blog")
                        For Each sf As String In System.IO.Directory.GetFiles(f, token & ".*")
                            System.IO.File.Delete(sf)
                            Exit For
                        Next
                    Next
                End If
                Dim destino As String = CaminhoW & "images\blog\" & token & System.IO.Path.GetExtension(arquivoImagem.FileName)
                If Not DentroDaPasta(CaminhoW & "images\blog", destino) Then
                    context.Response.StatusCode = 605
                    Return
                End If
                arquivoImagem.SaveAs(destino)
                context.Response.Write(token)
            End If
            Return
        End If

    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath. The folder is trimmed and given exactly one
    ''' trailing separator, so "...\parceiros2\x" is not taken as inside "...\parceiros". The match
    ''' ignores case. Any exception, such as from an invalid path, returns False.
    ''' </summary>
    Private Shared Function DentroDaPasta(ByVal pasta As String, ByVal arquivo As String) As Boolean
        Try
            Dim baseCompleta As String = System.IO.Path.GetFullPath(pasta).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Return System.IO.Path.GetFullPath(arquivo).StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Files with non-numeric names are moved to caminho under their own name, falling back to a
    ''' CriaChave(10) name if that move throws. Files with numeric names always get a CriaChave(10)
    ''' name and keep their extension.
    ''' </summary>
    Private Sub AlinhaFotos(ByVal caminho As String, ByVal nivel As Integer, ByVal ID As String)
        For Each f As String In System.IO.Directory.GetFiles(caminho)

            If Not IsNumeric(System.IO.Path.GetFileNameWithoutExtension(f)) Then
                Try
                    System.IO.File.Move(f, caminho & "\" & System.IO.Path.GetFileName(f))
                Catch ex As Exception
                    System.IO.File.Move(f, caminho & "\" & CriaChave(10) & System.IO.Path.GetExtension(f))
                End Try
            Else
                System.IO.File.Move(f, caminho & "\" & CriaChave(10) & System.IO.Path.GetExtension(f))
            End If
        Next
        ' Each subfolder is processed the same way first and then removed with the non-recursive
        ' Directory.Delete, which throws if it is not empty.
        For Each f As String In System.IO.Directory.GetDirectories(caminho)
            AlinhaFotos(f, 1, ID)
            System.IO.Directory.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET use a fresh handler instance per request, so instance fields
    ''' such as IDCliente are never shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
