Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /contato/svcContato.svc
''' <remarks>
''' Serviço WCF responável pelas chamdas ao formulário de contato
''' </remarks>
''' 
''' Última versão 27/02/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcContato

    ''' <summary>
    ''' Each form has its own POST endpoint and body type. Both report only success or failure.
    ''' </summary>
    <OperationContract,
    WebInvoke(UriTemplate:="Geral", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Geral(P As NsvcContato.ContatoGeral) As Boolean

    <OperationContract,
    WebInvoke(UriTemplate:="Proposta", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function Proposta(P As NsvcContato.Proposta) As Boolean

End Interface
