' MongoStandIn: a small in-memory stand-in for a MongoDB server, for running and testing the site
' here, where no MongoDB server can be had. It speaks the legacy wire protocol the way
' mongocsharpdriver 1.9.2 uses it: OP_QUERY/OP_REPLY (commands on "db.$cmd"),
' and OP_INSERT/OP_UPDATE/OP_DELETE followed by getlasterror. It reports itself
' as MongoDB 2.4 (no maxWireVersion), so the driver uses those legacy write messages rather than
' write commands. All BSON reading and writing is done by the driver's MongoDB.Bson assembly.
'
' Run: mono MongoStandIn.exe PORT [SEEDFILE]   (listens on 127.0.0.1:PORT only, until killed)
' SEEDFILE: extended JSON whose top-level fields are namespaces holding arrays of documents,
'   e.g. {"norrozo.counters": [{"_id": "IDBlog", "seq": 0}], "norrozo.tbModulos": [ ... ]}
' Set MONGOSTANDIN_LOG=1 to log every message received to stderr.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization

Module MongoStandIn
    ReadOnly StoreLock As New Object
    ReadOnly Store As New Dictionary(Of String, List(Of BsonDocument))   ' namespace -> documents
    Dim NextConnId, NextRequestId As Integer
    ReadOnly LogOn As Boolean = Environment.GetEnvironmentVariable("MONGOSTANDIN_LOG") = "1"

    Class Conn
        Public Id As Integer
        Public LastError As BsonDocument
    End Class

    Function Main(args() As String) As Integer
        If args.Length < 1 Then Console.Error.WriteLine("usage: mono MongoStandIn.exe PORT [SEEDFILE]") : Return 2
        Dim port = Integer.Parse(args(0))
        If args.Length > 1 Then SeedFrom(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("MongoStandIn listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(client)
        Loop
    End Function

    Sub SeedFrom(path As String)
        Dim root = BsonSerializer.Deserialize(Of BsonDocument)(File.ReadAllText(path))
        For Each el In root
            For Each d In el.Value.AsBsonArray
                Dim err = InsertOne(el.Name, d.AsBsonDocument)
                If err IsNot Nothing Then Throw New Exception("seed " & el.Name & ": " & err)
            Next
            Log("seeded " & el.Name & " with " & el.Value.AsBsonArray.Count & " documents")
        Next
    End Sub

    Sub Log(text As String)
        If LogOn Then Console.Error.WriteLine(text)
    End Sub

    Function Brief(d As BsonDocument) As String
        Dim s = If(d Is Nothing, "", d.ToJson())
        Return If(s.Length > 400, s.Substring(0, 400) & "...", s)
    End Function

    ' ---------- connection and message framing ----------

    Sub Serve(o As Object)
        Dim client = DirectCast(o, TcpClient)
        Dim c As New Conn With {.Id = Interlocked.Increment(NextConnId)}
        Log("conn " & c.Id & " opened")
        Try
            Using client
                Dim s = client.GetStream()
                Do
                    Dim head = ReadExact(s, 16)
                    If head Is Nothing Then Exit Do
                    Dim body = ReadExact(s, BitConverter.ToInt32(head, 0) - 16)
                    If body Is Nothing Then Exit Do
                    Dim reply = Handle(c, BitConverter.ToInt32(head, 4), BitConverter.ToInt32(head, 12), New Reader With {.B = body})
                    If reply IsNot Nothing Then s.Write(reply, 0, reply.Length)
                Loop
            End Using
        Catch ex As Exception
            Log("conn " & c.Id & " error: " & ex.Message)
        End Try
        Log("conn " & c.Id & " closed")
    End Sub

    Function ReadExact(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim r = s.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    Class Reader
        Public B As Byte()
        Public Pos As Integer
        Function Int32() As Integer
            Pos += 4 : Return BitConverter.ToInt32(B, Pos - 4)
        End Function
        Function Int64() As Long
            Pos += 8 : Return BitConverter.ToInt64(B, Pos - 8)
        End Function
        Function CString() As String
            Dim e = Array.IndexOf(B, CByte(0), Pos)
            Dim s = System.Text.Encoding.UTF8.GetString(B, Pos, e - Pos)
            Pos = e + 1 : Return s
        End Function
        Function More() As Boolean
            Return Pos < B.Length
        End Function
        Function Doc() As BsonDocument
            Dim n = BitConverter.ToInt32(B, Pos)
            Dim d = BsonSerializer.Deserialize(Of BsonDocument)(New MemoryStream(B, Pos, n))
            Pos += n : Return d
        End Function
    End Class

    Function Reply(responseTo As Integer, flags As Integer, cursorId As Long, from As Integer, docs As List(Of BsonDocument)) As Byte()
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            w.Write(0) : w.Write(Interlocked.Increment(NextRequestId)) : w.Write(responseTo) : w.Write(1)
            w.Write(flags) : w.Write(cursorId) : w.Write(from) : w.Write(docs.Count)
            docs.ForEach(Sub(d) w.Write(d.ToBson()))
            w.Flush()
            Dim b = ms.ToArray()
            BitConverter.GetBytes(b.Length).CopyTo(b, 0)
            Return b
        End Using
    End Function

    Function One(d As BsonDocument) As List(Of BsonDocument)
        Return New List(Of BsonDocument) From {d}
    End Function

    ' ---------- message handling ----------

    Function Handle(c As Conn, requestId As Integer, op As Integer, m As Reader) As Byte()
        Select Case op
            Case 2004 ' OP_QUERY
                ' Query flags such as slaveOk, tailable and exhaust are read and dropped, while
                ' MongoDB honors them.
                m.Int32() ' flags
                Dim ns = m.CString(), skip = m.Int32(), nret = m.Int32(), q = m.Doc()
                Dim fields = If(m.More(), m.Doc(), Nothing) ' field selector: ignored, all fields are returned
                Log("conn " & c.Id & " QUERY " & ns & " skip=" & skip & " n=" & nret & " " & Brief(q) & If(fields Is Nothing, "", " fields=" & Brief(fields)))
                SyncLock StoreLock
                    Try
                        If ns.EndsWith(".$cmd") Then
                            ' Only $query is kept from a wrapped query; $orderby and the other
                            ' modifiers are dropped, so documents come back in store order, while
                            ' MongoDB sorts them.
                            Dim cmd = If(q.Contains("$query"), q("$query").AsBsonDocument, q)
                            Dim res = Command(c, ns.Substring(0, ns.Length - 5), cmd)
                            Log("  -> " & Brief(res))
                            Return Reply(requestId, 0, 0, 0, One(res))
                        End If
                        Dim found = Find(ns, If(q.Contains("$query"), q("$query").AsBsonDocument, q)).Skip(Math.Max(skip, 0))
                        ' All in one batch with no cursor: 0 asks for all, 1 or -1 for one (FindOne).
                        Return Reply(requestId, 0, 0, 0, If(nret = 0, found, found.Take(Math.Abs(nret))).ToList())
                    Catch ex As Exception
                        Log("  -> error " & ex.Message) ' a failed command answers ok: 0, a failed query sets QueryFailure
                        If ns.EndsWith(".$cmd") Then Return Reply(requestId, 0, 0, 0, One(New BsonDocument From {{"ok", 0.0}, {"errmsg", ex.Message}}))
                        Return Reply(requestId, 2, 0, 0, One(New BsonDocument From {{"$err", ex.Message}, {"code", 2}}))
                    End Try
                End SyncLock
            Case 2002 ' OP_INSERT
                Dim flags = m.Int32(), ns = m.CString()
                Dim err As String = Nothing
                SyncLock StoreLock
                    While m.More() AndAlso (err Is Nothing OrElse (flags And 1) <> 0) ' ContinueOnError goes on past an error
                        Dim d = m.Doc()
                        Log("conn " & c.Id & " INSERT " & ns & " " & Brief(d))
                        err = If(InsertOne(ns, d), err)
                    End While
                End SyncLock
                c.LastError = If(err Is Nothing, New BsonDocument("n", 0), ErrorDoc(err))
            Case 2001 ' OP_UPDATE
                m.Int32()
                Dim ns = m.CString(), flags = m.Int32(), sel = m.Doc(), upd = m.Doc()
                Log("conn " & c.Id & " UPDATE " & ns & " flags=" & flags & " " & Brief(sel) & " " & Brief(upd))
                SyncLock StoreLock
                    c.LastError = Update(ns, sel, upd, (flags And 1) <> 0, (flags And 2) <> 0)
                End SyncLock
            Case 2006 ' OP_DELETE
                m.Int32()
                Dim ns = m.CString(), flags = m.Int32(), sel = m.Doc()
                Log("conn " & c.Id & " DELETE " & ns & " flags=" & flags & " " & Brief(sel))
                SyncLock StoreLock
                    c.LastError = Delete(ns, sel, (flags And 1) <> 0)
                End SyncLock
            ' OP_GET_MORE and OP_KILL_CURSORS land here and close the connection, unlike MongoDB;
            ' every reply carries cursor id 0, so no cursor is left open to continue.
            Case Else
                Log("conn " & c.Id & " unsupported opcode " & op & ", closing")
                Throw New NotSupportedException("opcode " & op)
        End Select
        Return Nothing
    End Function

    Function Command(c As Conn, db As String, cmd As BsonDocument) As BsonDocument
        Dim name = cmd.GetElement(0).Name
        Select Case name.ToLowerInvariant()
            Case "ismaster"
                Return New BsonDocument From {{"ismaster", True}, {"maxBsonObjectSize", 16777216}, {"maxMessageSizeBytes", 48000000},
                                              {"localTime", New BsonDateTime(DateTime.UtcNow)}, {"ok", 1.0}}
            Case "buildinfo"
                Return New BsonDocument From {{"version", "2.4.14"}, {"gitVersion", "mongostandin"}, {"sysInfo", "MongoStandIn (in-memory stand-in)"}, {"versionArray", New BsonArray From {2, 4, 14, 0}},
                                              {"bits", 64}, {"debug", False}, {"maxBsonObjectSize", 16777216}, {"ok", 1.0}}
            Case "ping"
                Return New BsonDocument("ok", 1.0)
            Case "getnonce"
                Return New BsonDocument From {{"nonce", Guid.NewGuid().ToString("N").Substring(0, 16)}, {"ok", 1.0}}
            Case "getlasterror"
                ' Write-concern options such as w, j and wtimeout are ignored and the connection's
                ' last result returns at once, while MongoDB waits for them.
                Dim r = If(c.LastError, New BsonDocument("n", 0)).DeepClone().AsBsonDocument
                If Not r.Contains("err") Then r.Add("err", BsonNull.Value)
                r.Add("connectionId", c.Id) : r.Add("ok", 1.0)
                Return r
            Case "count"
                Dim q = cmd.GetValue("query", BsonNull.Value)
                Dim n = Find(db & "." & cmd(0).AsString, If(q.IsBsonDocument, q.AsBsonDocument, New BsonDocument)).Count
                Dim skip = CInt(cmd.GetValue("skip", 0).ToDouble()), limit = Math.Abs(CInt(cmd.GetValue("limit", 0).ToDouble()))
                n = Math.Max(0, n - skip) : If limit > 0 Then n = Math.Min(n, limit)
                Return New BsonDocument From {{"n", CDbl(n)}, {"ok", 1.0}}
            ' The sort, upsert, remove and fields options are ignored, and a query with no match
            ' inserts nothing, unlike MongoDB when upsert is true.
            Case "findandmodify" ' only a $inc update of the first match, as MongoF.AutoIncremento sends it
                Dim d = Find(db & "." & cmd(0).AsString, cmd("query").AsBsonDocument).FirstOrDefault()
                Dim antes = If(d Is Nothing, Nothing, d.DeepClone())
                If d IsNot Nothing Then
                    For Each e In cmd("update")("$inc").AsBsonDocument
                        Dim v = d.GetValue(e.Name, 0)
                        d(e.Name) = If(v.IsInt32 AndAlso e.Value.IsInt32, CType(New BsonInt32(v.AsInt32 + e.Value.AsInt32), BsonValue), New BsonDouble(v.ToDouble() + e.Value.ToDouble()))
                    Next
                End If
                Return New BsonDocument From {{"value", If(If(cmd.GetValue("new", False).ToBoolean(), d, antes), BsonNull.Value)}, {"ok", 1.0}}
            Case Else
                Return New BsonDocument From {{"ok", 0.0}, {"errmsg", "no such cmd: " & name}, {"code", 59}}
        End Select
    End Function

    ' ---------- the store ----------

    Function Coll(ns As String) As List(Of BsonDocument)
        Dim l As List(Of BsonDocument) = Nothing
        If Not Store.TryGetValue(ns, l) Then l = New List(Of BsonDocument) : Store(ns) = l
        Return l
    End Function

    Function Find(ns As String, q As BsonDocument) As List(Of BsonDocument)
        Return Coll(ns).Where(Function(d) Matches(d, q)).ToList()
    End Function

    Function ErrorDoc(msg As String) As BsonDocument
        Dim code = If(msg.StartsWith("E11000"), 11000, If(msg.StartsWith("Mod on _id"), 10148, 9))
        Return New BsonDocument From {{"err", msg}, {"code", code}, {"n", 0}}
    End Function

    ' Stores a copy of d with _id first (an ObjectId is made if it has none); returns an error or Nothing.
    Function InsertOne(ns As String, d As BsonDocument) As String
        d = d.DeepClone().AsBsonDocument
        Dim id As BsonValue = Nothing
        If d.TryGetValue("_id", id) Then d.Remove("_id") Else id = ObjectId.GenerateNewId()
        d.InsertAt(0, New BsonElement("_id", id))
        Dim list = Coll(ns)
        ' Only _id is kept unique: a document inserted into a system.indexes namespace is stored
        ' as plain data and builds no index, while MongoDB 2.4 would create the index it
        ' describes.
        If list.Any(Function(x) ValuesEqual(x("_id"), id)) Then
            Return "E11000 duplicate key error index: " & ns & ".$_id_  dup key: { : " & id.ToJson() & " }"
        End If
        list.Add(d)
        Return Nothing
    End Function

    Function Update(ns As String, sel As BsonDocument, upd As BsonDocument, upsert As Boolean, multi As Boolean) As BsonDocument
        Dim list = Coll(ns), n = 0
        ' Only whole-document replacements are applied; MongoDB also applies $set, $inc and the
        ' other update operators.
        If upd.Names.Any(Function(x) x.StartsWith("$")) Then Return ErrorDoc("update operators are not supported by this stand-in")
        Try
            For i = 0 To list.Count - 1
                If Not Matches(list(i), sel) Then Continue For
                Dim nd = upd.DeepClone().AsBsonDocument
                nd.Remove("_id")
                nd.InsertAt(0, New BsonElement("_id", list(i)("_id")))
                If Not ValuesEqual(nd("_id"), list(i)("_id")) Then Return ErrorDoc("Mod on _id not allowed")
                list(i) = nd : n += 1
                If Not multi Then Exit For
            Next
            If n > 0 Then Return New BsonDocument From {{"updatedExisting", True}, {"n", n}}
            If Not upsert Then Return New BsonDocument From {{"updatedExisting", False}, {"n", 0}}
            Dim doc = upd.DeepClone().AsBsonDocument
            If Not doc.Contains("_id") AndAlso sel.Contains("_id") AndAlso Not sel("_id").IsBsonRegularExpression Then doc.InsertAt(0, New BsonElement("_id", sel("_id")))
            Dim err = InsertOne(ns, doc)
            If err IsNot Nothing Then Return ErrorDoc(err)
            Dim id = Coll(ns).Last()("_id")
            Return New BsonDocument From {{"updatedExisting", False}, {"n", 1}, {"upserted", id}}
        Catch ex As Exception
            Return ErrorDoc(ex.Message)
        End Try
    End Function

    Function Delete(ns As String, sel As BsonDocument, singleRemove As Boolean) As BsonDocument
        Dim list = Coll(ns), n = 0
        Try
            If singleRemove Then ' removes the first match only
                Dim i = list.FindIndex(Function(d) Matches(d, sel))
                If i >= 0 Then list.RemoveAt(i) : n = 1
            Else
                n = list.RemoveAll(Function(d) Matches(d, sel))
            End If
            Return New BsonDocument("n", n)
        Catch ex As Exception
            Return ErrorDoc(ex.Message)
        End Try
    End Function

    ' ---------- matching, as MongoDB does it ----------

    ' A query is field -> value (equality) or field -> regex, as Query.EQ and Query.Matches build it.
    Function Matches(d As BsonDocument, q As BsonDocument) As Boolean
        For Each e In q
            ' Top-level operators such as $or and $and, and field operators such as $gt or $in
            ' (checked below), throw and fail the request, while MongoDB evaluates them.
            If e.Name.StartsWith("$") Then Throw New Exception("bad query: unknown top level operator: " & e.Name)
            Dim v As BsonValue = Nothing
            Dim has = d.TryGetValue(e.Name, v)
            If e.Value.IsBsonRegularExpression Then
                If Not RegexMatch(has, v, e.Value.AsBsonRegularExpression) Then Return False
            ElseIf e.Value.IsBsonDocument AndAlso e.Value.AsBsonDocument.Names.Any(Function(n) n.StartsWith("$")) Then
                Throw New Exception("bad query: operators are not supported by this stand-in")
            ElseIf Not EqMatch(has, v, e.Value) Then
                Return False
            End If
        Next
        Return True
    End Function

    ' The value itself, plus its elements when it is an array (MongoDB matches either).
    Function Elements(v As BsonValue) As IEnumerable(Of BsonValue)
        If v.IsBsonArray Then Return {v}.Concat(v.AsBsonArray)
        Return {v}
    End Function

    Function EqMatch(has As Boolean, v As BsonValue, val As BsonValue) As Boolean
        If val.IsBsonNull AndAlso (Not has OrElse v.IsBsonNull) Then Return True
        Return has AndAlso Elements(v).Any(Function(x) ValuesEqual(x, val))
    End Function

    Function RegexMatch(has As Boolean, v As BsonValue, re As BsonRegularExpression) As Boolean
        If Not has Then Return False
        Dim r = re.ToRegex() ' options i, m, s, x become IgnoreCase, Multiline, Singleline, IgnorePatternWhitespace
        Return Elements(v).Any(Function(x) (x.IsString AndAlso r.IsMatch(x.AsString)) OrElse (x.IsBsonRegularExpression AndAlso x.Equals(re)))
    End Function

    Function ValuesEqual(a As BsonValue, b As BsonValue) As Boolean
        If a.IsNumeric AndAlso b.IsNumeric Then Return If(a.IsDouble OrElse b.IsDouble, a.ToDouble() = b.ToDouble(), a.ToInt64() = b.ToInt64())
        If a.BsonType <> b.BsonType Then Return False
        Select Case a.BsonType
            Case BsonType.String : Return String.Equals(a.AsString, b.AsString, StringComparison.Ordinal)
            Case BsonType.Document ' same names in the same order, values equal as above
                Dim x = a.AsBsonDocument, y = b.AsBsonDocument
                Return x.ElementCount = y.ElementCount AndAlso x.Zip(y, Function(p, q) p.Name = q.Name AndAlso ValuesEqual(p.Value, q.Value)).All(Function(t) t)
            Case BsonType.Array
                Dim x = a.AsBsonArray, y = b.AsBsonArray
                Return x.Count = y.Count AndAlso x.Zip(y, Function(p, q) ValuesEqual(p, q)).All(Function(t) t)
            Case Else : Return a.Equals(b)
        End Select
    End Function


End Module
