' Declares the WCF REST contract for user administration in the panel, and every operation answers
' in JSON. Usuario/{ID} takes GET to load a user for editing and DELETE to remove one.
' MudaStatus/{ID} with PUT toggles the active flag. Usuario without an ID takes POST to create and
' PUT to save an NsvcADMUsuarios.Usuario body, and Modulos lists the modules that access levels
' are built from.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ComponentModel

''' <summary>
''' Serviço /adm/svcADMUsuarios.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM para os usuários
''' </remarks>
''' 
''' Última versão 06/09/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcADMUsuarios

    <OperationContract(),
    Description("Total de usuários cadastrados"),
    WebGet(UriTemplate:="Usuarios", ResponseFormat:=WebMessageFormat.Json)>
    Function QtdeUsuarios() As Integer

    ''' <summary>
    ''' Pagina and QTDE are path segments and so arrive as strings; svcADMUsuarios falls back to
    ''' page 0 and 10 per page when they are not numeric.
    ''' </summary>
    <OperationContract(),
    WebGet(UriTemplate:="Usuarios/{Pagina}/{QTDE}", ResponseFormat:=WebMessageFormat.Json)>
    Function ListaUsuarios(Pagina As String, QTDE As String) As List(Of NsvcADMUsuarios.Usuario)

    <OperationContract(),
    Description("Apaga um usuário"),
    WebInvoke(UriTemplate:="Usuario/{ID}", Method:="DELETE", ResponseFormat:=WebMessageFormat.Json)>
    Function ExcluirUsuario(ID As String) As Boolean

    ''' <summary>
    ''' Status has its own MudaStatus prefix because PUT on Usuario/{ID} is not declared, and the
    ''' answer is the new status.
    ''' </summary>
    <OperationContract(),
    Description("Altera o status de um usário"),
    WebInvoke(UriTemplate:="MudaStatus/{ID}", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function MudaStatus(ID As String) As Boolean

    <OperationContract(),
    Description("Retorna os dados de um usuário para edição"),
    WebGet(UriTemplate:="Usuario/{ID}", ResponseFormat:=WebMessageFormat.Json)>
    Function Editar(ID As String) As NsvcADMUsuarios.Usuario

    <OperationContract(),
    Description("Salva um novo usuário"),
    WebInvoke(UriTemplate:="Usuario", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Cadastra(P As NsvcADMUsuarios.Usuario) As Boolean

    <OperationContract(),
    Description("Altera informações de um usuário"),
    WebInvoke(UriTemplate:="Usuario", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function Salva(P As NsvcADMUsuarios.Usuario) As Boolean



    <OperationContract(),
    Description("Retorna a lista de módulos disponíveis"),
    WebGet(UriTemplate:="Modulos", ResponseFormat:=WebMessageFormat.Json)>
    Function Modulos() As List(Of JsonClassesADM.DropDown)


End Interface
