' Public read service over tbBlog for counting and paging published posts (Status True) and for
' fetching one post by Id or slug.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Collections.Generic
Imports MongoDB
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Builders
Imports DB

<JavascriptCallbackBehavior(UrlParameterName:="callback")> _
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)> _
Public Class svcBlog
    Implements IsvcBlog

    Public Function QtdeTextos() As Integer Implements IsvcBlog.QtdeTextos
        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        ' Counting runs in memory over every document FindAll returns.
        Dim L As Integer = TB.FindAll.Where(Function(I) I.Status = True).Count

        Return L
    End Function

    Public Function ListaTextos(Pagina As String, QTDE As String) As List(Of Blog) Implements IsvcBlog.ListaTextos

        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")

        If Not IsNumeric(Pagina) Then Pagina = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        ' Newest DHC comes first, and non-numeric paging defaults to page 0 of 10. Example: Pagina
        ' 1 with QTDE 5 returns published posts 6 to 10.
        Dim L As List(Of Blog) = TB.FindAll.Where(Function(O) O.Status = True).OrderByDescending(Function(C) CDate(C.DHC)).Skip(Pagina * QTDE).Take(QTDE).ToList
        Return L

    End Function
    Public Function DetalhesTexto(ID As String) As Blog Implements IsvcBlog.DetalhesTexto

        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")

        Dim QUERY As IMongoQuery
        ' Any ID that IsNumeric accepts is looked up by _id only, never as a slug.
        If IsNumeric(ID) Then
            QUERY = Builders.Query.EQ("_id", CInt(ID))
        Else
            ' Escape makes the slug literal text. The match ignores case and takes the whole slug.
            QUERY = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & System.Text.RegularExpressions.Regex.Escape(ID) & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
        End If
        Dim P As Blog = TB.FindOne(QUERY)
        If P IsNot Nothing Then
            ' DataHora is reformatted for display as day/month/year with 24-hour time. The change
            ' is not saved.
            P.DataHora = CDate(P.DataHora).ToString("dd/MM/yyyy HH:mm")
            Return P
        End If

        Return Nothing
    End Function
End Class
