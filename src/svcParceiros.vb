' Public read-only partner service over tbParceiros that only shows records whose Status is True.
' Both methods load the whole collection and filter in memory.
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web

<JavascriptCallbackBehavior(UrlParameterName:="callback")>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)>
Public Class svcParceiros
    Implements IsvcParceiros
    Public Function QtdeParceiros() As Integer Implements IsvcParceiros.QtdeParceiros
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        Dim Qtde As Integer = coll.FindAll.Where(Function(p) p.Status = True).Count()
        Return Qtde
    End Function

    ''' <summary>
    ''' Newest first, with the same zero-based paging and 0/10 fallbacks as the admin list. Records
    ''' come back as stored, with Token and the raw DHC, unlike the admin list.
    ''' </summary>
    Public Function ListaParceiros(Pagina As String, QTDE As String) As List(Of DB.Parceiro) Implements IsvcParceiros.ListaParceiros
        Dim coll As MongoDB.Driver.MongoCollection(Of DB.Parceiro) = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.Parceiro)("tbParceiros")
        If Not IsNumeric(Pagina) Then Pagina = 0
        If Not IsNumeric(QTDE) Then QTDE = 10

        Dim Lista As List(Of DB.Parceiro) = coll _
            .FindAll _
            .Where(Function(p) p.Status = True) _
            .OrderByDescending(Function(p) CDate(p.DHC)) _
            .Skip(Pagina * QTDE) _
            .Take(QTDE) _
            .ToList

        Return Lista
    End Function

End Class
