Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /adm/svcADMBlog.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM para os textos do blog
''' </remarks>
''' 
''' Última versão 06/09/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcADMBlog


    ''' <summary>
    ''' Quantidade total de textos
    ''' </summary>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="Textos", ResponseFormat:=WebMessageFormat.Json)>
    Function QtdeTextos() As Integer


    ''' <summary>
    ''' Lista de textos no blog
    ''' </summary>
    ''' <param name="PAGINA"></param>
    ''' <param name="QTDE"></param>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="Textos/{PAGINA}/{QTDE}", ResponseFormat:=WebMessageFormat.Json)>
    Function ListaTextos(PAGINA As String, QTDE As String) As List(Of DB.Blog)

    ''' <summary>
    ''' Edita um texto no blog
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="Texto/{ID}", ResponseFormat:=WebMessageFormat.Json)>
    Function EditarTexto(ID As String) As DB.Blog

    ''' <summary>
    ''' Muda o status de um texto no blog
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="Texto/{ID}", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function StatusTexto(ID As String) As Boolean

    ''' <summary>
    ''' Deleta um texto no blog
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="Texto/{ID}", Method:="DELETE", ResponseFormat:=WebMessageFormat.Json)>
    Function DeletaTexto(ID As String) As Boolean


    ''' <summary>
    ''' Cadastra um novo texto no blog
    ''' </summary>
    ''' <param name="P"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="Texto", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function CadastraTexto(P As DB.Blog) As Boolean

    ''' <summary>
    ''' Salva as informações de um texto do blog
    ''' </summary>
    ''' <param name="P"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="Texto", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function SalvaTexto(P As DB.Blog) As Boolean

End Interface
