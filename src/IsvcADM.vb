' Declares the WCF REST contract for the admin panel's session: login, logoff, the login check,
' password change, the logged-in user's data and the modules enabled for that user. WebGet or
' WebInvoke maps each operation to a relative URI, and each answers in JSON. Reads use GET, login
' uses POST and the password change uses PUT.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ComponentModel

''' <summary>
''' Serviço /adm/svcADM.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM
''' </remarks>
''' 
''' Última versão 27/02/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcADM

    <OperationContract(),
    Description("Retorna a lista de módulos habilitados para o usuário"),
    WebGet(UriTemplate:="Modulos", ResponseFormat:=WebMessageFormat.Json)>
    Function Modulos() As Dictionary(Of String, String)

    ''' <summary>
    ''' The POST body is deserialized into NsvcADM.Login, and the Boolean is the only outcome the
    ''' client receives.
    ''' </summary>
    <OperationContract(),
    Description("Faz login"),
    WebInvoke(Method:="POST", UriTemplate:="Login", ResponseFormat:=WebMessageFormat.Json)>
    Function Login(LOG As NsvcADM.Login) As Boolean

    <OperationContract(),
    Description("Faz logoff"),
    WebGet(UriTemplate:="Sair", ResponseFormat:=WebMessageFormat.Json)>
    Function Sair() As Boolean

    <OperationContract(),
    Description("Indica se foi feito login"),
    WebGet(UriTemplate:="EstouLogado", ResponseFormat:=WebMessageFormat.Json)>
    Function EstouLogado() As Boolean

    <OperationContract(),
    Description("Troca a senha do usuário logado"),
    WebInvoke(Method:="PUT", UriTemplate:="AlterarSenha", ResponseFormat:=WebMessageFormat.Json)>
    Function AlterarSenha(Senha As NsvcADM.AlterarSenha) As Boolean

    <OperationContract(),
    Description("Retorna os dados do usuário logado"),
    WebGet(UriTemplate:="DadosLogin", ResponseFormat:=WebMessageFormat.Json)>
    Function DadosLogin() As DB.Usuario

    ''' <summary>
    ''' Auth and ASPSESSID each return a plain string as JSON under their own URIs, and both are
    ''' described as internal session objects rather than panel features.
    ''' </summary>
    <OperationContract(),
    Description("Objeto interno para controle de sessão"),
     WebGet(UriTemplate:="auth", ResponseFormat:=WebMessageFormat.Json)>
    Function Auth() As String
    <OperationContract(),
    Description("Objeto interno para controle de sessão"),
     WebGet(UriTemplate:="ASPSESSID", ResponseFormat:=WebMessageFormat.Json)>
    Function ASPSESSID() As String

End Interface
