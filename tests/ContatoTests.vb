Imports System.IO
Imports System.Net
Imports System.Net.Http

''' <summary>
''' The contact form, e-mailed through the SMTP server to the addresses in Web.config,
''' and the admin mail settings that change them.
''' </summary>
<Collection("Site")>
Public Class ContatoTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' The message received whose content holds marca, or Nothing.
    ''' </summary>
    Private Function Recebida(marca As String) As String
        ' The mail folder exists only once a message has arrived, so a missing folder means
        ' nothing was received.
        If Not Directory.Exists(Site.Correio) Then Return Nothing
        ' Each marker is a new GUID, so at most one file should hold it. SingleOrDefault throws if
        ' two do.
        Return Directory.GetFiles(Site.Correio).Select(Function(f) File.ReadAllText(f)).SingleOrDefault(Function(t) t.Contains(marca))
    End Function

    ''' <summary>
    ''' The value of the header nome in a message.
    ''' </summary>
    Private Shared Function Cabecalho(msg As String, nome As String) As String
        ' Multiline match of "nome: value" at a line start; the optional \r keeps the CR of CRLF
        ' out of the value. The result is "" when the header is absent.
        Return Text.RegularExpressions.Regex.Match(msg, "(?m)^" & nome & ": (.*?)\r?$").Groups(1).Value
    End Function

    ''' <summary>
    ''' Logs in on a fresh client and asserts success, so later admin calls run in that session.
    ''' </summary>
    Private Function Logado(email As String, senha As String) As HttpClient
        Dim c = Site.Cliente()
        Assert.True(SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADM.svc/Login", New With {.Email = email, .Senha = senha}))
        Return c
    End Function

    ''' <summary>
    ''' Wraps the marker in &lt;b&gt; so tests can check that the visitor's markup arrives escaped.
    ''' Each call uses a new client without a login.
    ''' </summary>
    Private Function Envia(formulario As String, marca As String, Optional email As String = "visitante@exemplo.com") As Boolean
        Return SiteFixture.Pede(Of Boolean)(Site.Cliente(), "POST", "contato/svcContato.svc/" & formulario,
            New With {.Nome = "Ana", .Email = email, .Telefone = "11 5555", .Empresa = "ACME", .Mensagem = "Texto <b>" & marca & "</b>"})
    End Function

    <Fact>
    Public Sub GeneralMessageAndProposalArriveAtTheirAddressesReplyingToTheVisitor()
        ' Each form goes to its own address, and Reply-To is the visitor's address.
        For Each F In {New With {.Nome = "Geral", .Para = "contato@localhost"}, New With {.Nome = "Proposta", .Para = "proposta@localhost"}}
            Dim Marca = Guid.NewGuid.ToString("N")
            Assert.True(Envia(F.Nome, Marca))
            Dim Msg = Recebida(Marca)
            Assert.NotNull(Msg)
            Assert.Equal(F.Para, Cabecalho(Msg, "To"))
            Assert.Equal("visitante@exemplo.com", Cabecalho(Msg, "Reply-To"))
            Assert.Contains("<b>Nome:</b> Ana", Msg)
            Assert.Contains("<b>Telefone:</b> 11 5555", Msg)
            Assert.Contains("&lt;b&gt;" & Marca, Msg)
            ' Only the proposal form includes the company line.
            Assert.Equal(F.Nome = "Proposta", Msg.Contains("<b>Empresa:</b> ACME"))
        Next
    End Sub

    <Fact>
    Public Sub InvalidEmailAnswersFalseAndSendsNothing()
        Dim Marca = Guid.NewGuid.ToString("N")
        ' One address without a dotted domain and one without an @ are both refused, and no
        ' message with the marker is sent.
        Assert.False(Envia("Geral", Marca, "visitante@semdominio"))
        Assert.False(Envia("Proposta", Marca, "sem arroba"))
        Assert.Null(Recebida(Marca))
    End Sub

    <Fact>
    Public Sub MailSettingsAreSavedInWebConfigReadBackAndUsedWithoutRestart()
        ' The current settings are read first so the Finally block can put them back for the other
        ' tests.
        Dim c = Logado("admin@localhost", "admin123")
        Dim SMTP = SiteFixture.Pede(Of NsvcADMSMTP.cSMTP)(c, "GET", "adm/svcADMSMTP.svc/SMTP")
        Dim Emails = SiteFixture.Pede(Of NsvcADMSMTP.cEmails)(c, "GET", "adm/svcADMSMTP.svc/Emails")
        Try
            ' Host and Port are kept, so mail still reaches the test server while the user and
            ' password change.
            Dim Novo As New NsvcADMSMTP.cSMTP With {.User = "teste@localhost", .Password = "segredo", .Host = SMTP.Host, .Port = SMTP.Port, .SSL = False}
            Assert.True(SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADMSMTP.svc/SMTP", Novo))
            Dim Lido = SiteFixture.Pede(Of NsvcADMSMTP.cSMTP)(c, "GET", "adm/svcADMSMTP.svc/SMTP")
            ' Compared as strings so the mixed types fit one array.
            Assert.Equal({"teste@localhost", "segredo", SMTP.Host, SMTP.Port.ToString, "False"}, {Lido.User, Lido.Password, Lido.Host, Lido.Port.ToString, Lido.SSL.ToString})

            Assert.True(SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADMSMTP.svc/Emails", New NsvcADMSMTP.cEmails With {.EmailContato = "novo@localhost", .EmailProposta = "outra@localhost"}))
            Assert.Equal("outra@localhost", SiteFixture.Pede(Of NsvcADMSMTP.cEmails)(c, "GET", "adm/svcADMSMTP.svc/Emails").EmailProposta)
            ' The saved values are written into Web.config itself.
            Dim Config = File.ReadAllText(Path.Combine(Site.Pasta, "Web.config"))
            Assert.Contains("""novo@localhost""", Config)
            Assert.Contains("""segredo""", Config)

            Dim Marca = Guid.NewGuid.ToString("N")
            Assert.True(Envia("Geral", Marca))
            ' The next message already goes to the new address, so the setting is read again
            ' without a restart.
            Assert.Equal("novo@localhost", Cabecalho(Recebida(Marca), "To"))
            ' An address the mail cannot go to makes the send fail: False.
            Assert.True(SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADMSMTP.svc/Emails", New NsvcADMSMTP.cEmails With {.EmailContato = "ninguem", .EmailProposta = "outra@localhost"}))
            Assert.False(Envia("Geral", Marca))
        Finally
            ' Restores the settings read at the start, even when an assertion above failed.
            SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADMSMTP.svc/SMTP", SMTP)
            SiteFixture.Pede(Of Boolean)(c, "POST", "adm/svcADMSMTP.svc/Emails", Emails)
        End Try
    End Sub

    <Fact>
    Public Sub MailSettingsAnswer403AndChangeNothingWithoutBit8()
        ' Nivel 7 is 1 + 2 + 4, every bit but 8, which the mail settings require.
        Site.Banco.GetCollection(Of DB.Usuario)("tbUsuarios").Save(New DB.Usuario With {
            .Id = 508, .Nome = "Sem bit 8", .Email = "sem8@localhost", .Senha = DefaultModule.CRIPTO.Cifrar("senha8"), .Status = True, .Nivel = 7})
        ' Both a logged-in user without the bit and an anonymous client must be refused.
        For Each c In {Logado("sem8@localhost", "senha8"), Site.Cliente()}
            For Each Pedido In {New HttpRequestMessage(HttpMethod.Get, "adm/svcADMSMTP.svc/SMTP"),
                                New HttpRequestMessage(HttpMethod.Get, "adm/svcADMSMTP.svc/Emails"),
                                New HttpRequestMessage(HttpMethod.Post, "adm/svcADMSMTP.svc/Emails") With {
                                    .Content = New StringContent("{""EmailContato"":""intruso@localhost"",""EmailProposta"":""intruso@localhost""}", Text.Encoding.UTF8, "application/json")},
                                New HttpRequestMessage(HttpMethod.Post, "adm/svcADMSMTP.svc/SMTP") With {
                                    .Content = New StringContent("{""User"":""intruso@localhost"",""Host"":""intruso.local"",""Port"":25}", Text.Encoding.UTF8, "application/json")}}
                Dim Resposta = c.SendAsync(Pedido).Result
                Assert.Equal(HttpStatusCode.Forbidden, Resposta.StatusCode)
                ' The refusal body contains no "@", so no configured address leaks out.
                Assert.DoesNotContain("@", Resposta.Content.ReadAsStringAsync().Result)
            Next
        Next
        ' None of the refused POSTs reached Web.config.
        Assert.DoesNotContain("intruso", File.ReadAllText(Path.Combine(Site.Pasta, "Web.config")))
    End Sub
End Class
