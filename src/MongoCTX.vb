Imports MongoDB
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports MongoDB.Driver.Builders

Public Module MongoCTX
    ''' <summary>
    ''' Builds a new client on every call. All collections live in the "norrozo" database.
    ''' </summary>
    Public Function ConexaoMongoDB() As MongoDatabase
        Dim conStr As String = CYTARIA.Config.ConStr.MongoDB.ConnectionString
        Dim clt As MongoClient = New MongoClient(conStr)
        Dim MongoServer As MongoServer = clt.GetServer

        Dim banco As MongoDatabase = MongoServer.GetDatabase("norrozo")
        Return banco
    End Function
End Module

Public Class MongoF
    ''' <summary>
    ''' Increments and returns the counter named Obj, so a counter at 0 yields 1. Returns 0 without
    ''' creating anything when the counter document is missing.
    ''' </summary>
    Public Shared Function AutoIncremento(Obj As String) As Integer
        Dim coll = MongoCTX.ConexaoMongoDB.GetCollection(Of DB.counters)("counters")
        Dim consulta = Query.EQ("_id", Obj)
        ' Incremented by the server and read back in one step, so two callers never get the same number.
        Dim Contador = coll.FindAndModify(New FindAndModifyArgs With {.Query = consulta, .Update = Update.Inc("seq", 1), .VersionReturned = FindAndModifyDocumentVersion.Modified}).GetModifiedDocumentAs(Of DB.counters)()
        If Not Contador Is Nothing Then
            Return Contador.seq
        Else
            Return 0
        End If
    End Function
End Class
