Imports System.Configuration

Namespace CYTARIA.Config
''' <summary>
''' The site's appSettings in Web.config.
''' </summary>
Public Class Settings
    ''' <summary>
    ''' Gives Nothing when appSettings has no CaminhoDados key; no default is supplied.
    ''' </summary>
    Public Shared ReadOnly Property CaminhoDados As String
        Get
            Return ConfigurationManager.AppSettings("CaminhoDados")
        End Get
    End Property
    Public Shared ReadOnly Property EmailSMTP As String
        Get
            ' EmailSMTP is the key that svcADMSMTP.SalvaSMTP overwrites with the SMTP user name.
            Return ConfigurationManager.AppSettings("EmailSMTP")
        End Get
    End Property
End Class

''' <summary>
''' The site's connectionStrings in Web.config.
''' </summary>
Public Class ConStr
    Public Shared ReadOnly Property MongoDB As ConnectionStringSettings
        Get
            ' Nothing when no connection string named MongoDB is configured.
            Return ConfigurationManager.ConnectionStrings("MongoDB")
        End Get
    End Property
End Class
End Namespace
