Imports System.Web
Imports System.ServiceModel.Activation
Imports System.Web.Configuration

''' <summary>
''' Serviço /contato/svcContato.svc: each form is e-mailed to its address in appSettings, read from
''' Web.config as it stands, since svcADMSMTP saves them there.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed),
System.ServiceModel.Web.JavascriptCallbackBehavior(UrlParameterName:="callback")>
Public Class svcContato
    Implements IsvcContato

    Public Function Geral(P As NsvcContato.ContatoGeral) As Boolean Implements IsvcContato.Geral
        Return Envia("EmailContato", "Contato pelo site", P.Email,
                     "Nome", P.Nome, "E-mail", P.Email, "Telefone", P.Telefone, "Mensagem", P.Mensagem)
    End Function

    Public Function Proposta(P As NsvcContato.Proposta) As Boolean Implements IsvcContato.Proposta
        Return Envia("EmailProposta", "Proposta pelo site", P.Email,
                     "Nome", P.Nome, "E-mail", P.Email, "Telefone", P.Telefone, "Empresa", P.Empresa, "Mensagem", P.Mensagem)
    End Function

    ''' <summary>
    ''' Sends the fields, given as label and value pairs, to the address under chave, replying to
    ''' the visitor. False for an invalid e-mail or a send that fails.
    ''' </summary>
    Private Function Envia(chave As String, assunto As String, email As String, ParamArray campos() As String) As Boolean
        If String.IsNullOrEmpty(email) OrElse Not StringExtender.isEmail(email) Then Return False

        Dim Corpo As New System.Text.StringBuilder()
        For i As Integer = 0 To campos.Length - 1 Step 2
            Corpo.Append("<p><b>" & campos(i) & ":</b> " & HttpUtility.HtmlEncode(campos(i + 1)) & "</p>")
        Next
        Try
            Dim Destino As String = WebConfigurationManager.OpenWebConfiguration("~").AppSettings.Settings(chave).Value
            clsEmail.EmailENVIAR(assunto, Corpo.ToString, {Destino}, email)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
