' Implements the user-administration contract over the MongoDB collections tbUsuarios and
' tbModulos. Every contract operation first calls ADM.ADMFactory.NivelPermitido(1); when that
' refuses, it returns Nothing, which the return type turns into 0, False or a null result. A
' user's access level is one integer that sums module values. UserModulos and FModulos split that
' integer back into module names or values, while Cadastra and Salva store the NivelAcesso integer
' as sent. Emails must be unique across users without regard to letter case.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports CYTARIA.Criptografia
Imports System.ServiceModel.Activation

''' <summary>
''' Serviço /adm/svcADMUsuarios.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM para os usuários
''' </remarks>
''' 
''' Última versão 06/09/2015
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed),
System.ServiceModel.Web.JavascriptCallbackBehavior(UrlParameterName:="callback")>
Public Class svcADMUsuarios
    Implements IsvcADMUsuarios

    ''' <summary>
    ''' Total de usuários cadastrados
    ''' </summary>
    ''' <returns></returns>
    Public Function QtdeUsuarios() As Integer Implements IsvcADMUsuarios.QtdeUsuarios
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        Return MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios").Count
    End Function

#Region "Módulos"

    ''' <summary>
    ''' Retorna os módulos de uma nivel de acesso de usuáruio
    ''' </summary>
    ''' <param name="Nivel"></param>
    ''' <returns></returns>
    Public Function UserModulos(ByVal Nivel As Integer) As String

        Dim colM As MongoDB.Driver.MongoCollection(Of DB.Modulo) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Modulo)("tbModulos")

        ' P starts at 524288 (2^19) and is halved on each pass, so twenty powers of two are
        ' tested, largest first, down to 1; higher values are never tested.
        Dim P As Double = 524288

        Dim t As New System.Text.StringBuilder("")

        Dim N As String = ""

        While P >= 1
            ' A power is taken only when it fits in what remains of Nivel and some module has that
            ' ValorNivel, and it is then subtracted. With modules valued 4 and 1 and Nivel 5, P=4
            ' appends the first module and leaves 1, P=2 is skipped, and P=1 appends the second.
            If P <= Nivel Then
                If colM.FindAll.Where(Function(i) i.ValorNivel = P).Count > 0 Then
                    ' SingleOrDefault throws if two modules share a ValorNivel, so those values
                    ' must be unique in tbModulos.
                    N = colM.FindAll.Where(Function(i) i.ValorNivel = P).SingleOrDefault.Modulo
                    t.Append(N & ",")
                    Nivel = Nivel - P
                End If
            End If
            P = P / 2
        End While

        ' The result keeps a trailing comma and is empty for Nivel 0, and ListaUsuarios turns the
        ' commas into <br>.
        Return t.ToString

    End Function

    ''' <summary>
    ''' Retorna as potências que compõe um nível de usuário
    ''' </summary>
    ''' <returns></returns>
    Public Function FModulos(ByVal Nivel As Integer) As List(Of Integer)

        Dim colM As MongoDB.Driver.MongoCollection(Of DB.Modulo) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Modulo)("tbModulos")

        Dim P As Double = 524288
        Dim l As New List(Of Integer)
        Dim N As Integer = 0
        ' This is the same walk as UserModulos, but it collects each matched ValorNivel instead of
        ' the name, so Nivel 5 with modules 4 and 1 yields 4 then 1.
        While P >= 1
            If P <= Nivel Then
                If colM.FindAll.Where(Function(i) i.ValorNivel = P).Count > 0 Then
                    N = colM.FindAll.Where(Function(i) i.ValorNivel = P).SingleOrDefault.ValorNivel
                    l.Add(N)
                    Nivel = Nivel - P
                End If
            End If
            P = P / 2
        End While

        Return l

    End Function

#End Region

    ''' <summary>
    ''' Lista todos os usuários
    ''' </summary>
    ''' <returns></returns>
    Public Function ListaUsuarios(ByVal Pagina As String, ByVal QTDE As String) As System.Collections.Generic.List(Of NsvcADMUsuarios.Usuario) Implements IsvcADMUsuarios.ListaUsuarios
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        ' A non-numeric Pagina falls back to 0 and a non-numeric QTDE to 10, and the strings are
        ' converted implicitly where they are multiplied and taken.
        If Not IsNumeric(Pagina) Then Pagina = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        Dim u As New List(Of NsvcADMUsuarios.Usuario)
        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        Dim N As String = ""

        ' Users are sorted by Nome after FindAll and then paged from zero, so Pagina 2 with QTDE
        ' 10 skips 20 users and returns the next 10.
        For Each i As DB.Usuario In c.FindAll.OrderBy(Function(m) m.Nome).Skip(Pagina * QTDE).Take(QTDE)
            N = UserModulos(i.Nivel).Replace(",", "<br>")
            ' DHC holds the round-trip ISO 8601 text written by Cadastra; CDate parses it and it
            ' is shown again as dd/MM/yyyy HH:mm, while Modulos carries the names separated by
            ' <br>.
            u.Add(New NsvcADMUsuarios.Usuario With {
                       .ID = i.Id,
                       .Nome = i.Nome,
                       .Email = i.Email,
                       .Status = i.Status,
                       .Modulos = N,
                       .DHC = CDate(i.DHC).ToString("dd/MM/yyyy HH:mm")
                  })
        Next

        Return u

    End Function

    ''' <summary>
    ''' Exclui um usuário do banco
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExcluirUsuario(ByVal ID As String) As Boolean Implements IsvcADMUsuarios.ExcluirUsuario
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        ' A non-numeric ID, or one with no matching user, returns Nothing, which a Boolean result
        ' turns into False.
        If Not IsNumeric(ID) Then Return Nothing

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.EQ("_id", CInt(ID))

        Dim u As DB.Usuario = c.FindOne(q)

        If u Is Nothing Then Return Nothing

        c.Remove(q)

        Return True

    End Function

    ''' <summary>
    ''' Muda o status de um usuário
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Function MudaStatus(ByVal ID As String) As Boolean Implements IsvcADMUsuarios.MudaStatus
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        If Not IsNumeric(ID) Then Return Nothing

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.EQ("_id", CInt(ID))

        Dim u As DB.Usuario = c.FindOne(q)

        Dim opc As Boolean

        ' The flag is flipped, saved and returned, but a missing user leaves opc at False, the
        ' same answer as a user who was just deactivated.
        If Not u Is Nothing Then
            u.Status = Not u.Status
            c.Save(u)
            opc = u.Status
        End If

        Return opc

    End Function

    ''' <summary>
    ''' Edita um usuário
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Function Editar(ByVal ID As String) As NsvcADMUsuarios.Usuario Implements IsvcADMUsuarios.Editar
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing
        If Not IsNumeric(ID) Then Return Nothing

        Dim U As New NsvcADMUsuarios.Usuario

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.EQ("_id", CInt(ID))

        Dim t As DB.Usuario = c.FindOne(q)

        If t Is Nothing Then Return Nothing

        With t
            U.ID = t.Id.ToString
            U.Nome = t.Nome
            U.Email = t.Email
            U.Status = t.Status
            ' Nivel comes back split into module values by FModulos, while Cadastra and Salva read
            ' the combined integer from NivelAcesso.
            U.Nivel = FModulos(t.Nivel)
        End With

        Return U

    End Function

    ''' <summary>
    ''' Cadastra um usuário
    ''' </summary>
    ''' <param name="P"></param>
    ''' <returns></returns>
    Public Function Cadastra(P As NsvcADMUsuarios.Usuario) As Boolean Implements IsvcADMUsuarios.Cadastra
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        ' Escaping the email and anchoring it with ^ and $ makes the case-insensitive match cover
        ' the whole address, so dots in it are literal and a longer address that contains it does
        ' not match.
        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.Matches("Email",
                                                                                    New MongoDB.Bson.BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & System.Text.RegularExpressions.Regex.Escape(P.Email) & "$",
                                                                                                                           System.Text.RegularExpressions.RegexOptions.IgnoreCase)))

        ' An address already present, in any letter case, makes creation return False without
        ' inserting anything.
        If c.Find(q).Count > 0 Then Return False


        Dim t As New DB.Usuario()
        With t
            ' The _id comes from MongoF.AutoIncremento under the key IDUsuario. New users start
            ' active, the password passes through CRIPTO.Cifrar as in Salva, and DHC is stored as
            ' round-trip ISO 8601 text.
            .Id = MongoF.AutoIncremento("IDUsuario")
            .Nome = P.Nome
            .Email = P.Email
            .Senha = CRIPTO.Cifrar(P.Senha)
            .Status = True
            .DHC = DataHora.Now.ToString("o")
            .Nivel = P.NivelAcesso
        End With

        c.Insert(t)

        Return True

    End Function

    ''' <summary>
    ''' Salva um usuário
    ''' </summary>
    ''' <param name="P"></param>
    ''' <returns></returns>
    Public Function Salva(P As NsvcADMUsuarios.Usuario) As Boolean Implements IsvcADMUsuarios.Salva
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Usuario) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Usuario)("tbUsuarios")

        ' Val turns a non-numeric ID into 0, and that value is then looked up as _id 0.
        Dim q As MongoDB.Driver.IMongoQuery = MongoDB.Driver.Builders.Query.EQ("_id", CInt(Val(P.ID)))

        Dim u As DB.Usuario = c.FindOne(q)

        If u Is Nothing Then Return False

        ' A null, empty or whitespace-only password keeps the stored one.
        If Not String.IsNullOrEmpty(P.Senha) AndAlso P.Senha.Trim <> "" Then u.Senha = CRIPTO.Cifrar(P.Senha)

        u.Nome = P.Nome

        q = MongoDB.Driver.Builders.Query.Matches("Email",
                                                    New MongoDB.Bson.BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & System.Text.RegularExpressions.Regex.Escape(P.Email) & "$",
                                                                                                           System.Text.RegularExpressions.RegexOptions.IgnoreCase)))

        Dim Donos As List(Of DB.Usuario) = c.Find(q).ToList
        ' An email that another user has, in any letter case, rejects the change with False, as in Cadastra.
        If Donos.Where(Function(i) i.Id <> u.Id).Count > 0 Then Return False

        ' By this point Donos holds at most this user. The email is written only when no user has
        ' it yet, so an address that differs from the stored one only in letter case is left
        ' unchanged.
        If Donos.Where(Function(i) i.Id = P.ID).Count = 0 Then u.Email = P.Email

        u.Nivel = P.NivelAcesso

        c.Save(u)

        Return True

    End Function

    ''' <summary>
    ''' Lista os módulos habilitados
    ''' </summary>
    ''' <returns></returns>
    Public Function Modulos() As System.Collections.Generic.List(Of JsonClassesADM.DropDown) Implements IsvcADMUsuarios.Modulos
        If Not ADM.ADMFactory.NivelPermitido(1) Then Return Nothing

        Dim c As MongoDB.Driver.MongoCollection(Of DB.Modulo) =
            MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Modulo)("tbModulos")
        Dim L As New List(Of JsonClassesADM.DropDown)

        ' Each module becomes one dropdown entry, sorted by name, with its name as the text and
        ' its ValorNivel as the value; UserModulos and FModulos match against these same values.
        For Each m As DB.Modulo In c.FindAll.OrderBy(Function(f) f.Modulo)
            L.Add(New JsonClassesADM.DropDown With {.Texto = m.Modulo, .Valor = m.ValorNivel})
        Next

        Return L

    End Function

End Class
