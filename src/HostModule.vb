Imports System.Web.Hosting.HostingEnvironment

Public Module HostModule

    Public ReadOnly Property CaminhoW() As String
        Get
            Return ApplicationPhysicalPath
        End Get
    End Property
    ''' <summary>
    ''' Joins the application root and CaminhoDados by plain concatenation, with no separator
    ''' inserted.
    ''' </summary>
    Public ReadOnly Property CaminhoD() As String
        Get
            Return ApplicationPhysicalPath & CYTARIA.Config.Settings.CaminhoDados
        End Get
    End Property
End Module
