Imports System.Web
Imports System.Web.Security
Imports System.ServiceModel.Activation

''' <summary>
''' Serviço /adm/svcADM.svc: the admin panel's session. The logged-in user is the DB.Usuario kept
''' in Session("LoginADM"), which ADM.ADMFactory reads.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed),
System.ServiceModel.Web.JavascriptCallbackBehavior(UrlParameterName:="callback")>
Public Class svcADM
    Implements IsvcADM

    ''' <summary>
    ''' Maps each module name to its URL, only for active modules the user's level allows; a visitor
    ''' who is not logged in gets an empty dictionary rather than an error.
    ''' </summary>
    Public Function Modulos() As Dictionary(Of String, String) Implements IsvcADM.Modulos
        Dim L As New Dictionary(Of String, String)
        If Not ADM.ADMFactory.EstaLogado Then Return L

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Modulo) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Modulo)("tbModulos")
        ' FindAll loads all of tbModulos and the filter runs in memory; when two modules share a
        ' name, the later one's URL replaces the earlier one.
        For Each m As DB.Modulo In c.FindAll.Where(Function(i) i.Status AndAlso ADM.ADMFactory.NivelPermitido(i.ValorNivel))
            L(m.Modulo) = m.URL
        Next
        Return L
    End Function

    ''' <summary>
    ''' The e-mail is matched whole and ignoring case, as svcADMUsuarios.Cadastra matches it; only an
    ''' active user whose stored Senha equals the typed one ciphered logs in.
    ''' </summary>
    Public Function Login(LOG As NsvcADM.Login) As Boolean Implements IsvcADM.Login
        ' Only a Senha of Nothing is refused here; an empty Senha is still ciphered and compared.
        If LOG Is Nothing OrElse String.IsNullOrEmpty(LOG.Email) OrElse LOG.Senha Is Nothing Then Return False

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")
        ' Regex.Escape keeps characters such as "." literal and the anchors forbid a partial
        ' match, so a pattern built from a.b cannot also match aXb.
        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.Matches("Email",
                                                    New MongoDB.Bson.BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & System.Text.RegularExpressions.Regex.Escape(LOG.Email) & "$",
                                                                                           System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
        ' Ciphering the typed password gives the same text as the stored Senha when the two
        ' passwords are equal.
        Dim Senha As String = CRIPTO.Cifrar(LOG.Senha)
        ' Several accounts whose address differs only in case can match; the first active one with
        ' this password wins.
        Dim u As DB.Usuario = c.Find(q).FirstOrDefault(Function(i) i.Status AndAlso i.Senha = Senha)
        If u Is Nothing Then Return False

        ' The session keeps the whole DB.Usuario, its ciphered Senha included.
        HttpContext.Current.Session("LoginADM") = u
        Return True
    End Function

    Public Function Sair() As Boolean Implements IsvcADM.Sair
        ' Removing an absent key does nothing, so Sair returns True even when nobody was logged
        ' in.
        HttpContext.Current.Session.Remove("LoginADM")
        Return True
    End Function

    Public Function EstouLogado() As Boolean Implements IsvcADM.EstouLogado
        Return ADM.ADMFactory.EstaLogado
    End Function

    Public Function AlterarSenha(Senha As NsvcADM.AlterarSenha) As Boolean Implements IsvcADM.AlterarSenha
        If Not ADM.ADMFactory.EstaLogado Then Return False
        If Senha Is Nothing OrElse String.IsNullOrEmpty(Senha.Senha) Then Return False

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")
        Dim Logado As DB.Usuario = ADM.ADMFactory.DadosLogin
        ' The user is reloaded by Id, so the save writes the database record rather than the copy
        ' held in the session.
        Dim u As DB.Usuario = c.FindOne(MongoDB.Driver.Builders.Query.EQ("_id", Logado.Id))
        If u Is Nothing Then Return False

        u.Senha = CRIPTO.Cifrar(Senha.Senha)
        c.Save(u)
        ' The session copy is updated too, so DadosLogin reflects the new password without a new
        ' login.
        Logado.Senha = u.Senha
        Return True
    End Function

    Public Function DadosLogin() As DB.Usuario Implements IsvcADM.DadosLogin
        Return ADM.ADMFactory.DadosLogin
    End Function

    ''' <summary>
    ''' The forms-authentication cookie's value for this request, or "" when the request carries
    ''' none.
    ''' </summary>
    Public Function Auth() As String Implements IsvcADM.Auth
        Dim Cookie As HttpCookie = HttpContext.Current.Request.Cookies(FormsAuthentication.FormsCookieName)
        If Cookie Is Nothing Then Return ""
        Return Cookie.Value
    End Function

    ''' <summary>
    ''' HttpContext.Current and its Session exist here only when the host runs WCF in the ASP.NET
    ''' compatibility mode that the class attribute allows.
    ''' </summary>
    Public Function ASPSESSID() As String Implements IsvcADM.ASPSESSID
        Return HttpContext.Current.Session.SessionID
    End Function
End Class
