' Admin service over the MongoDB collection tbBlog for counting, paging, reading, toggling,
' deleting and saving posts. Every operation first calls ADM.ADMFactory.NivelPermitido(4) and
' returns 0, Nothing or False when it refuses. Dates are stored as ISO 8601 round-trip strings and
' formatted for display on the way out. Post images live in images\blog under the post Id, which
' ties the rename in CadastraTexto to the cleanup in DeletaTexto.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Collections.Generic
Imports MongoDB
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Builders
Imports System.IO
Imports DB

<JavascriptCallbackBehavior(UrlParameterName:="callback")> _
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)> _
Public Class svcADMBlog
    Implements IsvcADMBlog

    Public Function QtdeTextos() As Integer Implements IsvcADMBlog.QtdeTextos
        If Not ADM.ADMFactory.NivelPermitido(4) Then Return 0
        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        Dim L As Integer = TB.Count
        TB = Nothing
        Return L

    End Function
    Public Function ListaTextos(PAGINA As String, QTDE As String) As System.Collections.Generic.List(Of Blog) Implements IsvcADMBlog.ListaTextos

        If Not ADM.ADMFactory.NivelPermitido(4) Then Return Nothing

        ' Non-numeric paging falls back to page 0 of 10. The strings convert implicitly in Skip
        ' and Take.
        If Not IsNumeric(PAGINA) Then PAGINA = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        Dim L As New List(Of Blog)
        ' Sorting and paging run in memory over every document FindAll returns, oldest DHC first.
        ' Example: PAGINA 2 and QTDE 10 skip 20 and return items 21 to 30.
        For Each Item In TB.FindAll.OrderBy(Function(O) CDate(O.DHC)).Skip(PAGINA * QTDE).Take(QTDE)
            ' Only the list fields are copied, with both dates reformatted for display.
            L.Add(New Blog With {.Id = Item.Id, .Titulo = Item.Titulo, .Status = Item.Status, .DataHora = FormatDateTime(Item.DataHora, DateFormat.GeneralDate), .DHC = FormatDateTime(Item.DHC, DateFormat.GeneralDate)})
        Next
        TB = Nothing

        Return L
    End Function
    Public Function EditarTexto(ID As String) As Blog Implements IsvcADMBlog.EditarTexto
        If Not ADM.ADMFactory.NivelPermitido(4) Then Return Nothing
        If Not IsNumeric(ID) Then Return Nothing

        Dim QUERY As IMongoQuery = Builders.Query.EQ("_id", CInt(ID))

        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        Dim P As Blog = TB.FindOne(QUERY)
        TB = Nothing

        If Not P Is Nothing Then
            ' Only the returned copy is reformatted; nothing is written back.
            P.DHC = FormatDateTime(P.DHC, DateFormat.GeneralDate)
            Return P
        End If

        Return Nothing
    End Function
    Public Function StatusTexto(ID As String) As Boolean Implements IsvcADMBlog.StatusTexto
        If Not ADM.ADMFactory.NivelPermitido(4) Then Return False
        If Not IsNumeric(ID) Then Return False

        Dim QUERY As IMongoQuery = Builders.Query.EQ("_id", CInt(ID))

        Dim TB = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        Dim P As Blog = TB.FindOne(QUERY)

        If Not P Is Nothing Then
            P.Status = Not P.Status
            TB.Save(P)
            TB = Nothing
            ' The new status is returned, so False means either switched off or not found.
            Return P.Status
        End If
        Return False
    End Function
    Public Function DeletaTexto(ID As String) As Boolean Implements IsvcADMBlog.DeletaTexto
        If Not ADM.ADMFactory.NivelPermitido(4) Then Return False
        If Not IsNumeric(ID) Then Return False

        Dim QUERY As IMongoQuery = Builders.Query.EQ("_id", CInt(ID))

        Dim TB As MongoCollection(Of Blog) = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")
        Dim P As Blog = TB.FindOne(QUERY)
        ' Looking the post up first makes a missing ID return False instead of removing nothing.
        If Not P Is Nothing Then
            TB.Remove(QUERY)
            TB = Nothing

            If Directory.Exists(CaminhoW & "images\blog") Then
                ' Only the first file named ID with any extension is deleted, which is the single
                ' file CadastraTexto renames.
                For Each arquivo As String In Directory.GetFiles(CaminhoW & "images\blog", ID & ".*")
                    File.Delete(arquivo)
                    Exit For
                Next
            End If
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Serves both CadastraTexto and SalvaTexto. A POST request inserts a new post, and any other
    ''' method updates the stored post with P.Id.
    ''' </summary>
    Public Function CadastraTexto(P As Blog) As Boolean Implements IsvcADMBlog.CadastraTexto, IsvcADMBlog.SalvaTexto
        If Not ADM.ADMFactory.NivelPermitido(4) Then Return False

        Dim TB As MongoCollection(Of Blog) = MongoCTX.ConexaoMongoDB.GetCollection(Of Blog)("tbBlog")

        If WebOperationContext.Current.IncomingRequest.Method.ToLower = "post" Then
            ' The Id comes from MongoF.AutoIncremento. DHC records the creation time, and DataHora
            ' is reparsed into the same round-trip format.
            P.Id = MongoF.AutoIncremento("IDBlog")
            P.DHC = Now.ToString("o")
            P.DataHora = CDate(P.DataHora).ToString("o")
            If P.Status = Nothing Then P.Status = True

            If P.Token IsNot Nothing AndAlso P.Token.Trim <> "" AndAlso Directory.Exists(CaminhoW & "images\blog") Then
                ' An image uploaded under the Token is renamed to the new Id and keeps its
                ' extension: token abc with abc.jpg and Id 42 becomes 42.jpg. Only the first match
                ' moves.
                For Each arquivo As String In Directory.GetFiles(CaminhoW & "images\blog\", P.Token & ".*")
                    File.Move(arquivo, CaminhoW & "images\blog\" & P.Id & Path.GetExtension(arquivo))
                    Exit For
                Next
            End If

            Dim DataSlug As String = StringExtender.ToSlug2(P.Titulo, 130)
            ' This pattern is not anchored, so any stored slug that contains DataSlug counts as
            ' taken.
            Dim QUERY As IMongoQuery = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex(DataSlug, System.Text.RegularExpressions.RegexOptions.IgnoreCase)))

            If TB.Find(QUERY).Count = 0 Then
                P.Slug = DataSlug
            Else
                ' Suffixes are tried from 1 upward: if meu-post and meu-post1 are taken, the slug
                ' becomes meu-post2.
                Dim c As Integer = 1
                QUERY = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex(DataSlug & c, System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
                Do While TB.Find(QUERY).Count > 0
                    c += 1
                    QUERY = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex(DataSlug & c, System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
                Loop
                P.Slug = DataSlug & c
            End If

            TB.Insert(P)
            TB = Nothing

            Return True
        End If

        ' Any method other than POST must name an existing Id; otherwise nothing is saved and
        ' False is returned.
        Dim QUERYB As IMongoQuery = Builders.Query.EQ("_id", P.Id)
        Dim VL As Blog = TB.Find(QUERYB).SingleOrDefault()

        If VL IsNot Nothing Then

            ' The creation time is kept from the stored record, so the display-formatted DHC that
            ' EditarTexto hands out does not replace it.
            P.DHC = VL.DHC

            Dim DataSlug As String = StringExtender.ToSlug2(P.Titulo, 130)
            QUERYB = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & DataSlug & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
            ' Matched whole (unlike the insert above), and the post's own record is left out, so saving
            ' it again keeps its slug even when another post's slug contains it.
            If TB.Find(QUERYB).Where(Function(i) i.Id <> P.Id).Count = 0 Then
                P.Slug = DataSlug
            Else
                Dim c As Integer = 1
                QUERYB = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & DataSlug & c & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
                Do While TB.Find(QUERYB).Where(Function(i) i.Id <> P.Id).Count > 0
                    c += 1
                    QUERYB = Builders.Query.Matches("Slug", New BsonRegularExpression(New System.Text.RegularExpressions.Regex("^" & DataSlug & c & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)))
                Loop
                P.Slug = DataSlug & c
            End If

            ' Save replaces the stored document with P as received, plus the kept DHC and the
            ' chosen slug.
            TB.Save(P)

            Return True
        End If

        Return False
    End Function

End Class
