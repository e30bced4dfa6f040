' Declares the WCF REST contract for managing partners in the admin panel, and every operation
' answers in JSON. Parceiro/{ID} takes three verbs: GET loads a partner, PUT toggles its status
' and DELETE removes it. Parceiro without an ID takes POST to create and PUT to save a full
' DB.Parceiro body.
Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /adm/svcADMParceiros.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM para os parceiros
''' </remarks>
''' 
''' Última versão 06/09/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcADMParceiros

    <OperationContract,
    WebGet(UriTemplate:="Parceiros", ResponseFormat:=WebMessageFormat.Json)>
    Function QtdeParceiros() As Integer

    ''' <summary>
    ''' PAGINA and QTDE are strings because UriTemplate path segments bind only to strings, so the
    ''' implementation has to convert them.
    ''' </summary>
    <OperationContract,
    WebGet(UriTemplate:="Parceiros/{PAGINA}/{QTDE}", ResponseFormat:=WebMessageFormat.Json)>
    Function ListaParceiros(PAGINA As String, QTDE As String) As List(Of DB.Parceiro)
    <OperationContract,
    WebGet(UriTemplate:="Parceiro/{ID}", ResponseFormat:=WebMessageFormat.Json)>
    Function EditarParceiro(ID As String) As DB.Parceiro

    <OperationContract,
    WebInvoke(UriTemplate:="Parceiro/{ID}", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function StatusParceiro(ID As String) As Boolean

    <OperationContract,
    WebInvoke(UriTemplate:="Parceiro/{ID}", Method:="DELETE", ResponseFormat:=WebMessageFormat.Json)>
    Function DeletaParceiro(ID As String) As Boolean


    <OperationContract,
    WebInvoke(UriTemplate:="Parceiro", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function CadastraParceiro(P As DB.Parceiro) As Boolean

    <OperationContract,
    WebInvoke(UriTemplate:="Parceiro", Method:="PUT", ResponseFormat:=WebMessageFormat.Json)>
    Function SalvaParceiro(P As DB.Parceiro) As Boolean

End Interface
