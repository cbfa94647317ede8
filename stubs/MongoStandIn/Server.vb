' Stand-in for a MongoDB server, which can't be had on this machine. It listens on localhost:27017
' and speaks the part of MongoDB's wire protocol that the legacy driver (mongocsharpdriver 1.9) uses:
' OP_QUERY, answered with OP_REPLY, for commands and queries alike. It holds databases and
' collections in memory and does the work of ping, ismaster, buildinfo, queries (equality on
' top-level fields, sort, limit), insert, update (replacement, upsert) and delete. BSON is read and
' written with the driver's MongoDB.Bson.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization

Public Module Server
    Private Const OpReply As Integer = 1
    ''' <summary>The stored documents of each collection, by "database.collection".</summary>
    Private ReadOnly Collections As New Dictionary(Of String, List(Of BsonDocument))

    Sub Main()
        Start()
        Console.WriteLine("MongoDB stand-in listening on localhost:27017")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Listens on localhost:27017 and serves each connection on a thread of its own.</summary>
    Public Sub Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 27017)
        listener.Start()
        Dim accepting As New Thread(
            Sub()
                Do
                    Dim client = listener.AcceptTcpClient()
                    Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                    serving.Start()
                Loop
            End Sub) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New BinaryReader(stream)
            Dim writer As New BinaryWriter(stream)
            Do
                Dim length As Integer
                Try
                    length = reader.ReadInt32()
                Catch ex As EndOfStreamException
                    Return
                End Try
                Dim requestId = reader.ReadInt32()
                ' responseTo, then opCode: always OP_QUERY from the legacy driver
                reader.ReadInt64()
                Dim body = reader.ReadBytes(length - 16)
                ' int32 flags, cstring full collection name, int32 skip, int32 numberToReturn, the query
                Dim nameEnd = Array.IndexOf(body, CByte(0), 4)
                Dim ns = Text.Encoding.UTF8.GetString(body, 4, nameEnd - 4)
                Dim query = ReadDocument(body, nameEnd + 9)
                Dim documents = If(ns.EndsWith(".$cmd"), {Execute(ns.Remove(ns.Length - 5), query)}, Find(ns, query, BitConverter.ToInt32(body, nameEnd + 5)))
                Dim replies = documents.Select(Function(d) d.ToBson()).ToList()
                writer.Write(36 + replies.Sum(Function(d) d.Length))
                writer.Write(0)
                writer.Write(requestId)
                writer.Write(OpReply)
                ' int32 flags, int64 cursor id 0, int32 starting from, int32 number returned
                writer.Write(New Byte(15) {})
                writer.Write(replies.Count)
                For Each reply In replies
                    writer.Write(reply)
                Next
                writer.Flush()
            Loop
        End Using
    End Sub

    Private Function ReadDocument(bytes As Byte(), offset As Integer) As BsonDocument
        Return BsonSerializer.Deserialize(Of BsonDocument)(New MemoryStream(bytes, offset, BitConverter.ToInt32(bytes, offset)))
    End Function

    ''' <summary>The stored documents of a collection, by "database.collection".</summary>
    Private Function Stored(ns As String) As List(Of BsonDocument)
        If Not Collections.ContainsKey(ns) Then Collections(ns) = New List(Of BsonDocument)
        Return Collections(ns)
    End Function

    ''' <summary>The answer to a query on a collection: a plain filter, or {$query, $orderby}; a negative number to return is a limit.</summary>
    Private Function Find(ns As String, query As BsonDocument, numberToReturn As Integer) As BsonDocument()
        SyncLock Collections
            Dim found = Matching(Stored(ns), query.GetValue("$query", query))
            ' Sorting by the last key first lets the stable sorts leave the first key deciding.
            For Each key In query.GetValue("$orderby", New BsonDocument()).AsBsonDocument.Reverse()
                Dim field = Function(d As BsonDocument) d.GetValue(key.Name, BsonNull.Value)
                found = If(key.Value.ToInt32() < 0, found.OrderByDescending(field), found.OrderBy(field))
            Next
            If numberToReturn < 0 Then found = found.Take(-numberToReturn)
            Return found.ToArray()
        End SyncLock
    End Function

    Private Function Execute(database As String, command As BsonDocument) As BsonDocument
        Dim name = command.GetElement(0).Name
        SyncLock Collections
            Dim stored = If(command(0).IsString, Server.Stored(database & "." & command(0).AsString), Nothing)
            Dim n = 0
            Select Case name
                Case "ismaster"
                    Return New BsonDocument From {
                        {"ismaster", True}, {"maxBsonObjectSize", 16777216}, {"maxMessageSizeBytes", 48000000},
                        {"maxWriteBatchSize", 1000}, {"localTime", DateTime.UtcNow},
                        {"minWireVersion", 0}, {"maxWireVersion", 2}, {"ok", 1}}
                Case "ping"
                Case "buildinfo"
                    Return New BsonDocument From {{"version", "2.6.0"}, {"bits", 64}, {"gitVersion", ""}, {"sysInfo", ""}, {"ok", 1}}
                Case "insert"
                    For Each document In command("documents").AsBsonArray
                        stored.Add(document.AsBsonDocument)
                        n += 1
                    Next
                Case "update"
                    Dim upserted As New BsonArray()
                    Dim updates = command("updates").AsBsonArray
                    For i = 0 To updates.Count - 1
                        Dim replacement = updates(i)("u").AsBsonDocument
                        Dim match = Matching(stored, updates(i)("q")).FirstOrDefault()
                        If match IsNot Nothing Then
                            replacement("_id") = match("_id")
                            stored(stored.IndexOf(match)) = replacement
                        ElseIf updates(i).AsBsonDocument.GetValue("upsert", False).ToBoolean() Then
                            If Not replacement.Contains("_id") Then replacement.InsertAt(0, New BsonElement("_id", ObjectId.GenerateNewId()))
                            stored.Add(replacement)
                            upserted.Add(New BsonDocument From {{"index", i}, {"_id", replacement("_id")}})
                        Else
                            Continue For
                        End If
                        n += 1
                    Next
                    Dim result As New BsonDocument From {{"n", n}, {"nModified", n - upserted.Count}, {"ok", 1}}
                    If upserted.Count > 0 Then result("upserted") = upserted
                    Return result
                Case "delete"
                    For Each delete In command("deletes").AsBsonArray
                        Dim matches = Matching(stored, delete("q"))
                        If delete("limit").ToInt32() = 1 Then matches = matches.Take(1)
                        For Each match In matches.ToList()
                            stored.Remove(match)
                            n += 1
                        Next
                    Next
                Case Else
                    Return New BsonDocument From {{"ok", 0}, {"errmsg", "no such command: '" & name & "'"}, {"code", 59}}
            End Select
            Return New BsonDocument From {{"n", n}, {"ok", 1}}
        End SyncLock
    End Function

    ''' <summary>The stored documents whose top-level fields equal each field of the filter.</summary>
    Private Function Matching(stored As List(Of BsonDocument), filter As BsonValue) As IEnumerable(Of BsonDocument)
        Return stored.Where(Function(d) filter.AsBsonDocument.All(Function(e) d.Contains(e.Name) AndAlso d(e.Name).Equals(e.Value)))
    End Function
End Module
