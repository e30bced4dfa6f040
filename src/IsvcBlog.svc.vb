Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /blog/svcBlog.svc
''' <remarks>
''' Serviço WCF responável pelas chamdas aos textos do blog
''' </remarks>
''' 
''' Última versão 27/02/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcBlog
    ''' <summary>
    ''' Read-only counterpart of the blog admin service, with no write operations.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Textos", ResponseFormat:=WebMessageFormat.Json)>
    Function QtdeTextos() As Integer

    ''' <summary>
    ''' Paging values are strings because path segments bind only to strings.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Textos/{Pagina}/{QTDE}", ResponseFormat:=WebMessageFormat.Json)>
    Function ListaTextos(Pagina As String, QTDE As String) As List(Of DB.Blog)

    <OperationContract,
    WebGet(UriTemplate:="Texto/{ID}", ResponseFormat:=WebMessageFormat.Json)>
    Function DetalhesTexto(ID As String) As DB.Blog


End Interface
