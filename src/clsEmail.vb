Imports Microsoft.VisualBasic
Imports System.Net.Mail
Imports System.Collections.Generic

Public Class clsEmail
    ''' <summary>
    ''' Monta Email executa com parametro.
    ''' </summary>
    ''' <param name="assunto">assunto</param>
    ''' <param name="StrConteudo">Conteudo do e-mail</param>
    ''' <param name="emailCli">Lista de destinatarios</param>
    ''' <param name="emailRe">Endereço de RESPONDER PARA</param>
    ''' <param name="emailCopiaOculta">Lista de emails c/ copia oculta</param>
    Public Shared Sub EmailENVIAR(ByVal assunto As String, ByVal StrConteudo As String, ByVal emailCli() As String, ByVal emailRe As String, Optional ByVal emailCopiaOculta() As String = Nothing, Optional ByVal ANEXOS As List(Of String) = Nothing)
        '====================================================================================
        '=Monta e Envia o e-mail
        ' == Mensagem que será enviada ==
        Dim Mensagem As New MailMessage()
        Mensagem.From = New MailAddress(CYTARIA.Config.Settings.EmailSMTP)

        ' == For e if para definir o destinatário ==
        For i As Integer = 0 To emailCli.Length - 1

            ' Entries without "@" are skipped silently, and the others are trimmed and
            ' lower-cased; emailCli itself must not be Nothing.
            If emailCli(i).Contains("@") Then
                Mensagem.[To].Add(New MailAddress(emailCli(i).Trim.ToLower))

            End If
        Next

        If ANEXOS IsNot Nothing Then
            For Each Anexo As String In ANEXOS
                ' Each entry is a file path that is opened as an attachment.
                Mensagem.Attachments.Add(New Attachment(Anexo))
            Next
        End If

        Mensagem.Body = StrConteudo
        Mensagem.IsBodyHtml = True

        Mensagem.Subject = assunto
        ' emailRe is required: a missing or empty value throws before sending.
        Mensagem.ReplyTo = New MailAddress(emailRe.Trim.ToLower)

        If Not emailCopiaOculta Is Nothing Then
            For i As Integer = 0 To emailCopiaOculta.Length - 1
                If emailCopiaOculta(i).Contains("@") Then
                    Mensagem.Bcc.Add(New MailAddress(emailCopiaOculta(i).Trim.ToLower))
                End If
            Next
        End If

        'envio
        Dim cliente As New SmtpClient()
        ' The timeout is 15000 ms, that is 15 seconds. Host and credentials come from the
        ' application's mail settings.
        cliente.Timeout = 15000
        cliente.Send(Mensagem)
        Mensagem.Dispose()

    End Sub
End Class
