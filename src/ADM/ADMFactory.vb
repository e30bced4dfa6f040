' Checks an admin session and its permission level for the admin services. The login state is the
' DB.Usuario object kept in session under LoginADM, and each method here reads that same entry,
' treating anything else stored there as not logged in. NivelPermitido tests one power-of-two flag
' inside the user's Nivel. The flag is either passed in or read from the Nivel attribute of the
' first modulo element in a modulo.config file beside the requested page.
Imports System.Xml.Linq
Imports System.IO
Imports System.Web

Namespace ADM
Public Class ADMFactory
    Public Shared Function VerificaLogin() As Boolean
        If Not HttpContext.Current.Session("LoginADM") Is Nothing AndAlso HttpContext.Current.Session("LoginADM").GetType Is GetType(DB.Usuario) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Never returns Nothing: without a valid session the result is a new, empty Usuario.
    ''' </summary>
    Public Shared Function DadosLogin() As DB.Usuario
        Dim User As New DB.Usuario
        If Not HttpContext.Current.Session("LoginADM") Is Nothing AndAlso HttpContext.Current.Session("LoginADM").GetType Is GetType(DB.Usuario) Then
            User = HttpContext.Current.Session("LoginADM")
        End If
        Return User
    End Function
    Public Shared Function EstaLogado() As Boolean
        If Not HttpContext.Current.Session("LoginADM") Is Nothing AndAlso HttpContext.Current.Session("LoginADM").GetType Is GetType(DB.Usuario) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Treats Nivel as a sum of powers of two and reports whether value is one of them, walking
    ''' from 262144 down to 1 and subtracting each power that still fits. Example: Nivel 6 with
    ''' value 2 subtracts 4 (x becomes 2), then subtracts 2, which equals value, so the result is
    ''' True. Nivel 5 with value 2 leaves x at 1 after 4, so 2 never fits and the result is False. A
    ''' value that is not such a power never matches.
    ''' </summary>
    Public Shared Function NivelPermitido(value As Integer) As Boolean
        Dim User As New DB.Usuario
        If Not HttpContext.Current.Session("LoginADM") Is Nothing AndAlso HttpContext.Current.Session("LoginADM").GetType Is GetType(DB.Usuario) Then
            User = HttpContext.Current.Session("LoginADM")
        Else
            Return False
        End If
        'Nível
        Dim Passou As Boolean = False
        Dim Verifica As Long = 262144
        Dim x As Integer = User.Nivel
        If x >= value Then
            While True
                If Verifica < 1 Then Exit While
                If x >= Verifica Then
                    x = x - Verifica
                    If Verifica = value Then
                        Passou = True
                        Exit While
                    End If
                End If
                Verifica = Verifica / 2
            End While
        End If
        Return Passou
    End Function

    ''' <summary>
    ''' Throws if the file is missing or has no modulo element. The attribute becomes an Integer, is
    ''' returned as a String, and the caller converts it back.
    ''' </summary>
    Public Shared Function VerModulo() As String
        Dim nivelnumero As Integer = 0

        Dim doc As XDocument = XDocument.Load(Path.GetDirectoryName(HttpContext.Current.Request.PhysicalPath) & "\modulo.config")
        Dim lstemp = From N In doc.Root.Elements("modulo") _
                    Select N

        nivelnumero = lstemp.First.Attribute("Nivel").Value
        Return nivelnumero
    End Function

    ''' <summary>
    ''' Same flag test as the overload above, with value taken from the modulo.config in the current
    ''' page's folder.
    ''' </summary>
    Public Shared Function NivelPermitido() As Boolean
        Dim value As Integer = VerModulo()

        Dim User As New DB.Usuario
        If Not HttpContext.Current.Session("LoginADM") Is Nothing AndAlso HttpContext.Current.Session("LoginADM").GetType Is GetType(DB.Usuario) Then
            User = HttpContext.Current.Session("LoginADM")
        Else
            Return False
        End If
        'Nível
        Dim Passou As Boolean = False
        Dim Verifica As Long = 262144
        Dim x As Integer = User.Nivel
        If x >= value Then
            While True
                If Verifica < 1 Then Exit While
                If x >= Verifica Then
                    x = x - Verifica
                    If Verifica = value Then
                        Passou = True
                        Exit While
                    End If
                End If
                Verifica = Verifica / 2
            End While
        End If
        Return Passou
    End Function
End Class
End Namespace
