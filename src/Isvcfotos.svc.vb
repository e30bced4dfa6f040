Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /fotos/svcFotos.svc
''' <remarks>
''' Serviço WCF responável pelas chamdas ao serviço de fotos
''' </remarks>
''' 
''' Última versão 06/11/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcFotos

    ''' <summary>
    ''' Quantidade de galerias do site
    ''' </summary>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="Galerias", ResponseFormat:=WebMessageFormat.Json),
    System.ServiceModel.Web.AspNetCacheProfile("C60segundos")>
    Function QtdeGalerias() As Integer

    ''' <summary>
    ''' AspNetCacheProfile needs ASP.NET compatibility mode and a "C60segundos" profile in the
    ''' output cache settings. Responses are reused for that profile's duration.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Galerias/{Pagina}/{QTDE}", ResponseFormat:=WebMessageFormat.Json),
    System.ServiceModel.Web.AspNetCacheProfile("C60segundos")>
    Function Galerias(Pagina As String, QTDE As String) As List(Of NsvcFotos.Galeria)

    ''' <summary>
    ''' Not cached, unlike the listing. One path segment selects this template and two select the
    ''' paged listing.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Galerias/{ID}", ResponseFormat:=WebMessageFormat.Json)>
    Function Fotos(ID As String) As NsvcFotos.GaleriaFotos


End Interface
