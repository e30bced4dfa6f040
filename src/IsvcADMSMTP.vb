Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' Serviço /adm/svcADMSMTP.svc
''' <remarks>
''' Serviço WCF responável por métodos exclusivos do Painel ADM para dados SMTP
''' </remarks>
''' 
''' Última versão 06/09/2015
''' </summary>
<ServiceContract()>
Public Interface IsvcADMSMTP

    ''' <summary>
    ''' Dados do SMTP
    ''' </summary>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="SMTP", ResponseFormat:=WebMessageFormat.Json)>
    Function SMTP() As NsvcADMSMTP.cSMTP

    ''' <summary>
    ''' Salva os dados do SMTP no config
    ''' </summary>
    ''' <param name="smtp"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="SMTP", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SalvaSMTP(smtp As NsvcADMSMTP.cSMTP) As Boolean

    ''' <summary>
    ''' Retorna informações dos e-mails
    ''' </summary>
    ''' <returns></returns>
    <OperationContract,
    WebGet(UriTemplate:="Emails", ResponseFormat:=WebMessageFormat.Json)>
    Function Emails() As NsvcADMSMTP.cEmails

    ''' <summary>
    ''' Salva configurações dos e-mails
    ''' </summary>
    ''' <param name="email"></param>
    ''' <returns></returns>
    <OperationContract,
    WebInvoke(UriTemplate:="Emails", Method:="POST", ResponseFormat:=WebMessageFormat.Json)>
    Function SalvaEmails(email As NsvcADMSMTP.cEmails) As Boolean


End Interface
