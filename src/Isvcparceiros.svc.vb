Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /parceiros/svcParceiros.svc
''' <remarks>
''' Serviço WCF responável pelas chamdas aos parceiros do site
''' </remarks>
''' 
''' Última versão 01/03/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcParceiros
    ''' <summary>
    ''' Public, read-only subset of IsvcADMParceiros.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Parceiros", ResponseFormat:=WebMessageFormat.Json)>
    Function QtdeParceiros() As Integer

    ''' <summary>
    ''' Paging values are strings because path segments bind only to strings.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Parceiros/{Pagina}/{QTDE}", ResponseFormat:=WebMessageFormat.Json)>
    Function ListaParceiros(Pagina As String, QTDE As String) As List(Of DB.Parceiro)

End Interface
