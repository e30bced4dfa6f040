Imports System.Configuration
Imports System.ServiceModel.Activation
Imports System.Net.Configuration
Imports System.Web.Configuration

''' <summary>
''' Reads and writes the site's SMTP settings and contact addresses directly in Web.config. Each
''' method first requires ADM.ADMFactory.NivelPermitido(8) and otherwise answers 403.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)> _
<System.ServiceModel.Web.JavascriptCallbackBehavior(UrlParameterName:="callback")> _
Public Class svcADMSMTP
    Implements IsvcADMSMTP

    Public Function SMTP() As NsvcADMSMTP.cSMTP Implements IsvcADMSMTP.SMTP
        ' A failed level check sets status 403 and returns Nothing, so the client gets that status
        ' with no data.
        If ADM.ADMFactory.NivelPermitido(8) = False Then
            System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
            Return Nothing
        End If

        Dim mySmtp As New NsvcADMSMTP.cSMTP()
        ' "~" opens the configuration of the application's root Web.config.
        Dim objConfig As Configuration = WebConfigurationManager.OpenWebConfiguration("~")
        Dim mailSettings As SmtpSection = DirectCast(objConfig.GetSection("system.net/mailSettings/smtp"), SmtpSection)

        mySmtp.User = mailSettings.Network.UserName
        mySmtp.Password = mailSettings.Network.Password
        mySmtp.Host = mailSettings.Network.Host
        mySmtp.Port = mailSettings.Network.Port
        mySmtp.SSL = mailSettings.Network.EnableSsl

        Return mySmtp
    End Function
    Public Function SalvaSMTP(ByVal smtp As NsvcADMSMTP.cSMTP) As Boolean Implements IsvcADMSMTP.SalvaSMTP
        If ADM.ADMFactory.NivelPermitido(8) = False Then
            System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
            ' Return Nothing in a Boolean function gives False.
            Return Nothing
        End If

        Dim objConfig As Configuration = WebConfigurationManager.OpenWebConfiguration("~")
        Dim mailSettings As SmtpSection = DirectCast(objConfig.GetSection("system.net/mailSettings/smtp"), SmtpSection)

        ' Every field replaces the stored one as given, so an empty Password or Host is written as
        ' empty.
        mailSettings.Network.UserName = smtp.User
        mailSettings.Network.Password = smtp.Password
        mailSettings.Network.Host = smtp.Host
        mailSettings.Network.Port = smtp.Port
        mailSettings.Network.EnableSsl = smtp.SSL

        ' EmailSMTP follows the user name, so Settings.EmailSMTP gives the login account after
        ' this save.
        objConfig.AppSettings.Settings("EmailSMTP").Value = smtp.User
        ' Full: Mono hands out one cached Configuration, and a later save in the default mode drops
        ' the sections read but not changed since the last save (the SMTP settings, the addresses).
        objConfig.Save(ConfigurationSaveMode.Full)

        ' True once the file is saved; a save that fails throws instead of returning False.
        Return True
    End Function


    Public Function Emails() As NsvcADMSMTP.cEmails Implements IsvcADMSMTP.Emails
        If ADM.ADMFactory.NivelPermitido(8) = False Then
            System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
            Return Nothing
        End If

        Dim email As New NsvcADMSMTP.cEmails()
        Dim objConfig As Configuration = WebConfigurationManager.OpenWebConfiguration("~")
        ' These are the same appSettings keys that svcContato.Envia looks up to address each form.
        email.EmailContato = objConfig.AppSettings.Settings("EmailContato").Value
        email.EmailProposta = objConfig.AppSettings.Settings("EmailProposta").Value

        Return email
    End Function
    Public Function SalvaEmails(ByVal email As NsvcADMSMTP.cEmails) As Boolean Implements IsvcADMSMTP.SalvaEmails
        If ADM.ADMFactory.NivelPermitido(8) = False Then
            System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
            Return Nothing
        End If

        Dim objConfig As Configuration = WebConfigurationManager.OpenWebConfiguration("~")
        ' Both keys must already exist in appSettings, because Settings(key) only finds a key and
        ' never adds it.
        objConfig.AppSettings.Settings("EmailContato").Value = email.EmailContato
        objConfig.AppSettings.Settings("EmailProposta").Value = email.EmailProposta

        ' Saved in Full mode for the reason given at SalvaSMTP's save.
        objConfig.Save(ConfigurationSaveMode.Full)

        Return True
    End Function
End Class
