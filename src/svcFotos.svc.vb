Imports System.IO
Imports System.Xml.Linq
Imports System.ServiceModel.Activation

''' <summary>
''' Serviço /fotos/svcFotos.svc: each gallery is a folder images\fotos\{ID} named by its number,
''' holding photos named by number and, optionally, legenda.xml with their captions.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed),
System.ServiceModel.Web.JavascriptCallbackBehavior(UrlParameterName:="callback")>
Public Class svcFotos
    Implements IsvcFotos

    Public Function QtdeGalerias() As Integer Implements IsvcFotos.QtdeGalerias
        Return ListaGalerias.Count
    End Function

    Public Function Galerias(Pagina As String, QTDE As String) As List(Of NsvcFotos.Galeria) Implements IsvcFotos.Galerias
        If Not IsNumeric(Pagina) Then Pagina = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        Return ListaGalerias.Skip(Pagina * QTDE).Take(QTDE).Select(Function(G) New NsvcFotos.Galeria With {.ID = G, .Capa = clsFotos.Foto(G)}).ToList
    End Function

    ''' <summary>
    ''' Nothing for a non-numeric ID or a gallery that does not exist. A photo without a caption in
    ''' legenda.xml gets "".
    ''' </summary>
    Public Function Fotos(ID As String) As NsvcFotos.GaleriaFotos Implements IsvcFotos.Fotos
        If Not IsNumeric(ID) Then Return Nothing
        Dim Pasta As String = CaminhoW & "images\fotos\" & CInt(ID)
        If Not Directory.Exists(Pasta) Then Return Nothing

        Dim Legendas As New Dictionary(Of String, String)
        If File.Exists(Pasta & "\legenda.xml") Then
            For Each L As XElement In XDocument.Load(Pasta & "\legenda.xml").Root.Elements("legenda")
                Legendas(L.Attribute("ID").Value) = L.Value
            Next
        End If

        Dim G As New NsvcFotos.GaleriaFotos With {.ID = CInt(ID), .Fotos = New Dictionary(Of String, String)}
        For Each Foto As String In Directory.GetFiles(Pasta).Select(Function(f) Path.GetFileNameWithoutExtension(f)).Where(Function(f) IsNumeric(f)).OrderBy(Function(f) CInt(f))
            G.Fotos(Foto) = If(Legendas.ContainsKey(Foto), Legendas(Foto), "")
        Next
        Return G
    End Function

    ''' <summary>
    ''' The gallery numbers, in order.
    ''' </summary>
    Private Function ListaGalerias() As List(Of Integer)
        If Not Directory.Exists(CaminhoW & "images\fotos") Then Return New List(Of Integer)
        Return Directory.GetDirectories(CaminhoW & "images\fotos").Select(Function(d) Path.GetFileName(d)).Where(Function(d) IsNumeric(d)).Select(Function(d) CInt(d)).OrderBy(Function(d) d).ToList
    End Function
End Class
