' Admin service for partner records in tbParceiros. Each operation first requires permission flag
' 2 and otherwise returns 0, Nothing or False. A partner's picture lives in images\parceiros under
' CaminhoW, named by Id with any extension. When a partner is created, a file uploaded under its
' Token name is renamed to that Id. CadastraParceiro serves both create and save, choosing by the
' HTTP method.
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.IO
Imports MongoDB

<JavascriptCallbackBehavior(UrlParameterName:="callback")>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)>
Public Class svcADMParceiros
    Implements IsvcADMParceiros

    ''' <summary>
    ''' Counts every partner, active or not.
    ''' </summary>
    Public Function QtdeParceiros() As Integer Implements IsvcADMParceiros.QtdeParceiros
        'Verifica Permissão
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return 0

        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Qtde As Integer = coll.Count
        coll = Nothing
        Return Qtde
    End Function

    Public Function ListaParceiros(PAGINA As String, QTDE As String) As List(Of DB.Parceiro) Implements IsvcADMParceiros.ListaParceiros
        'Verifica Permissão
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return Nothing

        ' Non-numeric input falls back to page 0 and 10 per page. Pages start at zero: page 2 of
        ' 10 skips 20 and takes 10.
        If Not IsNumeric(PAGINA) Then PAGINA = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Lista As New List(Of DB.Parceiro)
        ' Ordered by the creation date.
        For Each i As DB.Parceiro In coll.FindAll.OrderBy(Function(p) CDate(p.DHC)).Skip(PAGINA * QTDE).Take(QTDE)
            ' The copies leave Token out and show DHC reformatted by FormatDateTime, not in its
            ' stored form.
            Lista.Add(New DB.Parceiro With {.Id = i.Id, .Titulo = i.Titulo, .Status = i.Status, .Link = i.Link, .DHC = FormatDateTime(i.DHC)})
        Next
        coll = Nothing
        Return Lista
    End Function

    ''' <summary>
    ''' Returns the stored record, Token included, with DHC reformatted for display.
    ''' </summary>
    Public Function EditarParceiro(ID As String) As DB.Parceiro Implements IsvcADMParceiros.EditarParceiro
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return Nothing
        If Not IsNumeric(ID) Then Return Nothing

        Dim query As Driver.IMongoQuery = Driver.Builders.Query.EQ("_id", CInt(ID))
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Parceiro As DB.Parceiro = coll.FindOne(query)
        coll = Nothing
        If Not Parceiro Is Nothing Then
            Parceiro.DHC = FormatDateTime(Parceiro.DHC)
            Return Parceiro
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Flips Status and saves the whole document, returning the new value. False also means not
    ''' found or not allowed, so the caller cannot tell these apart.
    ''' </summary>
    Public Function StatusParceiro(ID As String) As Boolean Implements IsvcADMParceiros.StatusParceiro
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return False
        If Not IsNumeric(ID) Then Return False

        Dim query As Driver.IMongoQuery = Driver.Builders.Query.EQ("_id", CInt(ID))
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Parceiro As DB.Parceiro = coll.FindOne(query)
        If Not Parceiro Is Nothing Then
            Parceiro.Status = Not Parceiro.Status
            coll.Save(Parceiro)
            coll = Nothing
            Return Parceiro.Status
        Else
            Return False
        End If
    End Function

    Public Function DeletaParceiro(ID As String) As Boolean Implements IsvcADMParceiros.DeletaParceiro
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return False
        If Not IsNumeric(ID) Then Return False

        Dim query As Driver.IMongoQuery = Driver.Builders.Query.EQ("_id", CInt(ID))
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Parceiro As DB.Parceiro = coll.FindOne(query)
        If Not Parceiro Is Nothing Then
            ' The document is removed before the picture, and only the first file matching Id.* is
            ' deleted.
            coll.Remove(query)
            coll = Nothing
            If Directory.Exists(CaminhoW & "images\parceiros") Then
                'Remove as Fotos
                For Each f As String In Directory.GetFiles(CaminhoW & "images\parceiros", ID & ".*")
                    File.Delete(f)
                    Exit For
                Next
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A POST creates a new partner, and any other method updates the record whose Id matches P.Id.
    ''' </summary>
    Public Function CadastraParceiro(P As DB.Parceiro) As Boolean Implements IsvcADMParceiros.CadastraParceiro, IsvcADMParceiros.SalvaParceiro
        If Not ADM.ADMFactory.NivelPermitido(2) Then Return False
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        If WebOperationContext.Current.IncomingRequest.Method.ToLower = "post" Then
            ' New Ids come from the IDParceiro counter, and DHC gets the current time in
            ' round-trip format.
            P.Id = MongoF.AutoIncremento("IDParceiro")
            P.DHC = DataHora.Now.ToString("o")
            ' Status ends up True for every new partner.
            If P.Status = False Then P.Status = True
            ' Token becomes a file name pattern, so names with invalid characters or ".." are
            ' skipped. Then no picture is moved, but the record is still inserted.
            If Not P.Token Is Nothing AndAlso P.Token.Trim <> "" AndAlso P.Token.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso Not P.Token.Contains("..") Then
                If Directory.Exists(CaminhoW & "images\parceiros") Then
                    'Coloca a URL definitiva
                    For Each f As String In Directory.GetFiles(CaminhoW & "images\parceiros\", P.Token & ".*")
                        File.Move(f, CaminhoW & "images\parceiros\" & P.Id & Path.GetExtension(f))
                        Exit For
                    Next
                End If
            End If
            coll.Insert(P)
            coll = Nothing
            Return True
        Else
            Dim query As Driver.IMongoQuery = Driver.Builders.Query.EQ("_id", P.Id)
            Dim Parceiro As DB.Parceiro = coll.Find(query).SingleOrDefault
            If Not Parceiro Is Nothing Then
                ' Keeps the stored creation time, whatever the client sent, and Save replaces
                ' every other field with the incoming values.
                P.DHC = Parceiro.DHC
                coll.Save(P)
                Return True
            Else
                Return False
            End If
        End If
    End Function
End Class
