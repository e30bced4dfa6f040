Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports MongoDB.Driver.Builders

''' <summary>
''' The admin panel over HTTP, each client keeping its own session cookie.
''' </summary>
<Collection("Site")>
Public Class AdminTests
    Private ReadOnly Site As SiteFixture
    ''' <summary>
    ''' Path prefixes of the four admin services: A is login and session, U is users, B is blog and
    ''' P is partners. Each test joins one of them to an operation name.
    ''' </summary>
    Const A = "adm/svcADM.svc/", U = "adm/svcADMUsuarios.svc/", B = "adm/svcADMBlog.svc/", P = "adm/svcADMParceiros.svc/"

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Delegates to SiteFixture.Pede so the calls here can skip the class name.
    ''' </summary>
    Private Shared Function Pede(Of T)(c As HttpClient, metodo As String, caminho As String, Optional corpo As Object = Nothing) As T
        Return SiteFixture.Pede(Of T)(c, metodo, caminho, corpo)
    End Function

    ''' <summary>
    ''' Logs in on a fresh client and fails the test if the login answers False. The client returned
    ''' keeps that session's cookie, so later calls on it run as this user.
    ''' </summary>
    Private Function Entra(email As String, senha As String) As HttpClient
        Dim c = Site.Cliente()
        Assert.True(Pede(Of Boolean)(c, "POST", A & "Login", New With {.Email = email, .Senha = senha}))
        Return c
    End Function

    ''' <summary>
    ''' Writes the user straight into tbUsuarios, so a test needs no admin call to set it up. Save
    ''' replaces any document with the same Id, so a rerun overwrites it. The stored password is
    ''' CRIPTO.Cifrar of "s" &amp; id, which means user 9101 logs in with "s9101".
    ''' </summary>
    Private Function Usuario(id As Integer, nivel As Integer, Optional status As Boolean = True) As String
        Dim Email = "u" & id & "@teste"
        Site.Banco.GetCollection(Of DB.Usuario)("tbUsuarios").Save(New DB.Usuario With {.Id = id, .Nome = "U" & id, .Email = Email, .Senha = CRIPTO.Cifrar("s" & id), .Status = status, .Nivel = nivel, .DHC = "2026-01-01T00:00:00"})
        Return Email
    End Function

    ''' <summary>
    ''' Posts a multipart form to UploadHandler.ashx. The form carries the module name, the bytes as
    ''' field "imagem" under the file name nome, and an "ID" field only when id is given. The caller
    ''' reads the status and body.
    ''' </summary>
    Private Shared Function Envia(c As HttpClient, modulo As String, bytes As Byte(), Optional id As String = Nothing, Optional nome As String = "foto.png") As HttpResponseMessage
        Dim F As New MultipartFormDataContent From {{New StringContent(modulo), "modulo"}, {New ByteArrayContent(bytes), "imagem", nome}}
        If id IsNot Nothing Then F.Add(New StringContent(id), "ID")
        Return c.PostAsync("UploadHandler.ashx", F).Result
    End Function

    ''' <summary>
    ''' Returns the raw body, so tests can compare exact JSON such as "null" or "[]" without
    ''' deserializing it.
    ''' </summary>
    Private Shared Function Cru(c As HttpClient, caminho As String) As String
        Return c.GetStringAsync(caminho).Result
    End Function

    ''' <summary>
    ''' Sets counter nome to 5000. The tests then expect the next item created in that module to get
    ''' Id 5001.
    ''' </summary>
    Private Sub Contador(nome As String)
        Site.Banco.GetCollection("counters").Save(New MongoDB.Bson.BsonDocument From {{"_id", nome}, {"seq", 5000}})
    End Sub

    <Fact>
    Public Sub SessionLogsInChangesPasswordListsModulesAndLogsOff()
        ' Nivel 5 holds bits 4 and 1, which the Modulos answer below turns into Blog and Usuários.
        ' User 9102 is saved inactive.
        Dim Email = Usuario(9101, 5)
        Usuario(9102, 15, False)
        Dim Fora = Site.Cliente()
        ' Three refused logins: a wrong password, an inactive user, and an address lacking its
        ' last letter, which is not matched as a prefix.
        Assert.False(Pede(Of Boolean)(Fora, "POST", A & "Login", New With {.Email = Email, .Senha = "errada"}))
        Assert.False(Pede(Of Boolean)(Fora, "POST", A & "Login", New With {.Email = "u9102@teste", .Senha = "s9102"}))
        Assert.False(Pede(Of Boolean)(Fora, "POST", A & "Login", New With {.Email = "u9101@test", .Senha = "s9101"}))

        ' The client gets its own CookieContainer so the ASP.NET_SessionId cookie can be read back
        ' at the ASPSESSID check.
        Dim Pote As New CookieContainer
        Dim c As New HttpClient(New HttpClientHandler With {.CookieContainer = Pote}) With {.BaseAddress = New Uri(Site.Url)}
        ' The upper-cased address still logs in, so the e-mail is matched regardless of case.
        Assert.True(Pede(Of Boolean)(c, "POST", A & "Login", New With {.Email = Email.ToUpper, .Senha = "s9101"}))
        Assert.True(Pede(Of Boolean)(c, "GET", A & "EstouLogado"))
        Assert.Equal(9101, Pede(Of DB.Usuario)(c, "GET", A & "DadosLogin").Id)
        Assert.Equal("[{""Key"":""Usuários"",""Value"":""usuarios.html""},{""Key"":""Blog"",""Value"":""blog.html""}]", Cru(c, A & "Modulos"))
        Assert.Equal(Pote.GetCookies(New Uri(Site.Url))("ASP.NET_SessionId").Value, Pede(Of String)(c, "GET", A & "ASPSESSID"))
        ' The auth operation answers, as a JSON string, the value of the .ASPXAUTH cookie sent
        ' with the request, even on a client that is not logged in.
        Dim Pedido As New HttpRequestMessage(HttpMethod.Get, A & "auth")
        Pedido.Headers.Add("Cookie", ".ASPXAUTH=abc123")
        Assert.Equal("""abc123""", Site.Cliente().SendAsync(Pedido).Result.Content.ReadAsStringAsync().Result)

        ' An empty new password is refused. The next call then stores the new one ciphered, and a
        ' separate client logs in with it.
        Assert.False(Pede(Of Boolean)(c, "PUT", A & "AlterarSenha", New With {.Senha = ""}))
        Assert.True(Pede(Of Boolean)(c, "PUT", A & "AlterarSenha", New With {.Senha = "nova"}))
        Assert.Equal(CRIPTO.Cifrar("nova"), Site.Banco.GetCollection(Of DB.Usuario)("tbUsuarios").FindOne(Query.EQ("_id", 9101)).Senha)
        Entra(Email, "nova")

        ' After Sair the same cookie has no login: Modulos is empty, the user count is 0 and
        ' password changes are refused.
        Assert.True(Pede(Of Boolean)(c, "GET", A & "Sair"))
        Assert.False(Pede(Of Boolean)(c, "GET", A & "EstouLogado"))
        Assert.Equal("[]", Cru(c, A & "Modulos"))
        Assert.Equal(0, Pede(Of Integer)(c, "GET", U & "Usuarios"))
        Assert.False(Pede(Of Boolean)(c, "PUT", A & "AlterarSenha", New With {.Senha = "x"}))
    End Sub

    <Fact>
    Public Sub UsersAreCreatedListedReadUpdatedToggledAndDeleted()
        ' The admin account with these credentials is expected to exist in the site's database.
        Dim c = Entra("admin@localhost", "admin123")
        Dim TB = Site.Banco.GetCollection(Of DB.Usuario)("tbUsuarios")
        ' Removes any "ana@teste" left over from an earlier run, because a second user with the
        ' same address is refused.
        TB.Remove(Query.EQ("Email", "ana@teste"))
        Assert.True(Pede(Of Boolean)(c, "POST", U & "Usuario", New With {.Nome = "Ana", .Email = "ana@teste", .Senha = "s1", .NivelAcesso = 6}))
        ' An address differing only in case counts as a duplicate.
        Assert.False(Pede(Of Boolean)(c, "POST", U & "Usuario", New With {.Nome = "Outra", .Email = "ANA@Teste", .Senha = "s2", .NivelAcesso = 1}))
        Dim Id = TB.FindOne(Query.EQ("Email", "ana@teste")).Id

        ' NivelAcesso 6 is 4 plus 2, listed as the Blog and Parceiros modules. Reading the user
        ' back splits the level into its bits, largest first: {4, 2}.
        Dim Linha = Pede(Of List(Of NsvcADMUsuarios.Usuario))(c, "GET", U & "Usuarios/0/1000").Single(Function(u) u.ID = Id)
        Assert.Equal("Blog<br>Parceiros<br>", Linha.Modulos)
        Assert.Equal({4, 2}, Pede(Of NsvcADMUsuarios.Usuario)(c, "GET", U & "Usuario/" & Id).Nivel)

        ' The ID goes as a string. Nivel 1 comes back as the single bit {1}, and the new address
        ' and password log in at once.
        Assert.True(Pede(Of Boolean)(c, "PUT", U & "Usuario", New With {.ID = CStr(Id), .Nome = "Ana B", .Email = "anab@teste", .Senha = "s3", .NivelAcesso = 1}))
        Dim Lida = Pede(Of NsvcADMUsuarios.Usuario)(c, "GET", U & "Usuario/" & Id)
        Assert.Equal({"Ana B", "anab@teste"}, {Lida.Nome, Lida.Email})
        Assert.Equal({1}, Lida.Nivel)
        Entra("anab@teste", "s3")
        ' Taking the admin's address, even in other case, is refused and leaves the stored address
        ' unchanged.
        Assert.False(Pede(Of Boolean)(c, "PUT", U & "Usuario", New With {.ID = CStr(Id), .Nome = "Ana B", .Email = "Admin@localhost", .NivelAcesso = 1}))
        Assert.Equal("anab@teste", TB.FindOne(Query.EQ("_id", Id)).Email)

        ' MudaStatus flips the active user to inactive, and its answer, False, matches the stored
        ' status.
        Assert.False(Pede(Of Boolean)(c, "PUT", U & "MudaStatus/" & Id))
        Assert.False(TB.FindOne(Query.EQ("_id", Id)).Status)
        Assert.True(Pede(Of Boolean)(c, "DELETE", U & "Usuario/" & Id))
        Assert.Null(TB.FindOne(Query.EQ("_id", Id)))
        ' The module drop-down offers the four bit values 1, 2, 4 and 8. The test compares them
        ' sorted as strings.
        Assert.Equal({"1", "2", "4", "8"}, Pede(Of List(Of JsonClassesADM.DropDown))(c, "GET", U & "Modulos").Select(Function(m) m.Valor).OrderBy(Function(v) v))

        ' A non-numeric id gives JSON null rather than an error.
        Assert.Equal("null", Cru(c, U & "Usuario/abc"))
    End Sub

    <Fact>
    Public Sub UserWithoutTheBitGetsEmptyAnswers()
        ' Nivel 4 is the Blog bit only. Every users operation then answers 0, null or False, and
        ' the partners count is also 0 without bit 2.
        Dim c = Entra(Usuario(9201, 4), "s9201")
        Assert.Equal(0, Pede(Of Integer)(c, "GET", U & "Usuarios"))
        Assert.Equal("null", Cru(c, U & "Usuarios/0/10"))
        Assert.Equal("null", Cru(c, U & "Usuario/1"))
        Assert.False(Pede(Of Boolean)(c, "POST", U & "Usuario", New With {.Nome = "X", .Email = "x9201@teste", .Senha = "x", .NivelAcesso = 15}))
        Assert.False(Pede(Of Boolean)(c, "PUT", U & "MudaStatus/1"))
        Assert.False(Pede(Of Boolean)(c, "DELETE", U & "Usuario/1"))
        Assert.Equal(0, Pede(Of Integer)(c, "GET", P & "Parceiros"))
    End Sub

    <Fact>
    Public Sub BlogPostTakesItsImageAndSlugAndIsHiddenAndDeleted()
        ' With the counter at 5000, the first post gets Id 5001 and the second gets 5002.
        Contador("IDBlog")
        Dim c = Entra("admin@localhost", "admin123")
        Dim Pasta = Path.Combine(Site.Pasta, "images", "blog")
        ' The upload answers a token, and the image is kept as images/blog/<token>.png until a
        ' post claims it.
        Dim Token = Envia(c, "blog", {1, 2, 3}).Content.ReadAsStringAsync().Result
        Assert.True(File.Exists(Path.Combine(Pasta, Token & ".png")))
        Dim Post = New With {.Titulo = "Olá Teste Admin", .Conteudo = "<p>a</p>", .DataHora = "2026-03-01T10:30:00", .Token = Token}
        Assert.True(Pede(Of Boolean)(c, "POST", B & "Texto", Post))
        ' A second post with the same title and no token is accepted. It gets 5002 and the slug
        ' "ola-teste-admin1".
        Assert.True(Pede(Of Boolean)(c, "POST", B & "Texto", New With {.Titulo = Post.Titulo, .DataHora = Post.DataHora}))
        Dim Id = 5001
        Assert.Contains(Id, Pede(Of List(Of DB.Blog))(c, "GET", B & "Textos/0/100000").Select(Function(x) x.Id))
        ' Once claimed, the token file is renamed to the post's Id: the only file matching either
        ' name is 5001.png.
        Assert.Equal({Path.Combine(Pasta, Id & ".png")}, Directory.GetFiles(Pasta, "*" & Token & "*").Concat(Directory.GetFiles(Pasta, Id & ".*")))
        Dim Lido = Pede(Of DB.Blog)(c, "GET", B & "Texto/" & Id)
        Assert.Equal("ola-teste-admin", Lido.Slug)
        Assert.Equal("ola-teste-admin1", Pede(Of DB.Blog)(c, "GET", B & "Texto/" & (Id + 1)).Slug)

        ' An update that keeps the title keeps the slug, and the public blog service finds the
        ' post by that slug.
        Assert.True(Pede(Of Boolean)(c, "PUT", B & "Texto", New With {.Id = Id, .Titulo = Post.Titulo, .Conteudo = "<p>b</p>", .DataHora = Lido.DataHora, .Status = True}))
        Lido = Pede(Of DB.Blog)(c, "GET", B & "Texto/" & Id)
        Assert.Equal({"ola-teste-admin", "<p>b</p>"}, {Lido.Slug, Lido.Conteudo})
        Assert.Equal(Id, Pede(Of DB.Blog)(c, "GET", "blog/svcBlog.svc/Texto/ola-teste-admin").Id)

        ' A PUT with no body toggles the post off, which hides it from the public list. Deleting
        ' it then removes its image.
        Assert.False(Pede(Of Boolean)(c, "PUT", B & "Texto/" & Id))
        Assert.DoesNotContain(Id, Pede(Of List(Of DB.Blog))(c, "GET", "blog/svcBlog.svc/Textos/0/100000").Select(Function(x) x.Id))
        Assert.True(Pede(Of Boolean)(c, "DELETE", B & "Texto/" & Id))
        Assert.False(File.Exists(Path.Combine(Pasta, Id & ".png")))
        Assert.Equal("null", Cru(c, B & "Texto/" & Id))
        Assert.Equal("null", Cru(c, B & "Texto/abc"))
    End Sub

    <Fact>
    Public Sub PartnerTakesItsImageAndShowsPubliclyWhileActive()
        ' As with the blog, the counter reset makes the new partner's Id 5001.
        Contador("IDParceiro")
        Dim c = Entra("admin@localhost", "admin123")
        Dim Token = Envia(c, "parceiros", {1, 2}).Content.ReadAsStringAsync().Result
        Assert.True(Pede(Of Boolean)(c, "POST", P & "Parceiro", New With {.Titulo = "Acme", .Link = "http://acme", .Token = Token}))
        Dim Id = 5001
        Assert.Contains(Id, Pede(Of List(Of DB.Parceiro))(c, "GET", P & "Parceiros/0/100000").Select(Function(x) x.Id))
        Assert.True(File.Exists(Path.Combine(Site.Pasta, "images", "parceiros", Id & ".png")))
        Assert.True(Pede(Of Boolean)(c, "PUT", P & "Parceiro", New With {.Id = Id, .Titulo = "Acme 2", .Link = "http://acme2", .Status = True}))
        Assert.Equal("Acme 2", Pede(Of DB.Parceiro)(c, "GET", P & "Parceiro/" & Id).Titulo)
        ' The lambda re-queries the public partner list, so it can be checked before and after the
        ' status toggle.
        Dim Publicos = Function() Pede(Of List(Of DB.Parceiro))(c, "GET", "parceiros/svcParceiros.svc/Parceiros/0/100000").Select(Function(x) x.Id)
        Assert.Contains(Id, Publicos())

        Assert.False(Pede(Of Boolean)(c, "PUT", P & "Parceiro/" & Id))
        Assert.DoesNotContain(Id, Publicos())
        Assert.True(Pede(Of Boolean)(c, "DELETE", P & "Parceiro/" & Id))
        Assert.False(File.Exists(Path.Combine(Site.Pasta, "images", "parceiros", Id & ".png")))
        Assert.Equal("null", Cru(c, P & "Parceiro/abc"))
    End Sub

    <Fact>
    Public Sub UploadNeedsLoginAndReplacesTheImageOfAnId()
        ' Without a login the handler answers status 605 and the text "Faça Login".
        Dim Fora = Envia(Site.Cliente(), "blog", {1})
        Assert.Equal(605, CInt(Fora.StatusCode))
        Assert.Equal("Faça Login", Fora.Content.ReadAsStringAsync().Result)

        Dim c = Entra("admin@localhost", "admin123")
        ' Given an ID, the upload answers that ID. A second upload with the same ID overwrites the
        ' file, so the bytes read back are the last ones sent.
        Assert.Equal("7777", Envia(c, "parceiros", {1}, "7777").Content.ReadAsStringAsync().Result)
        Assert.Equal("7777", Envia(c, "parceiros", {9, 9, 9}, "7777").Content.ReadAsStringAsync().Result)
        Assert.Equal({9, 9, 9}, File.ReadAllBytes(Path.Combine(Site.Pasta, "images", "parceiros", "7777.png")))
        ' A file name ending in .aspx is refused with 605, and nothing is stored under the given
        ' ID.
        Assert.Equal(605, CInt(Envia(c, "blog", {1}, "7778", "pagina.aspx").StatusCode))
        Assert.Empty(Directory.GetFiles(Path.Combine(Site.Pasta, "images", "blog"), "7778.*"))
    End Sub
End Class
