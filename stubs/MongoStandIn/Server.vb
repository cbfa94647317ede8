' Stand-in for a MongoDB server, which can't be had on this machine. It listens on localhost:27017
' and speaks the part of MongoDB's wire protocol that MongoDB.Driver 2.30 uses: the handshake on
' OP_QUERY, everything else on OP_MSG. It holds databases and collections in memory and does the
' work of hello, insert, find (equality on top-level fields, sort, limit), update (replacement,
' upsert) and delete. BSON is read and written with MongoDB.Bson.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization

Public Module Server
    Private Const OpReply As Integer = 1, OpQuery As Integer = 2004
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
            Do
                Dim length As Integer
                Try
                    length = reader.ReadInt32()
                Catch ex As EndOfStreamException
                    Return
                End Try
                Dim requestId = reader.ReadInt32()
                reader.ReadInt32()
                Dim opCode = reader.ReadInt32()
                Dim body = reader.ReadBytes(length - 16)
                Dim prefix As Byte()
                Dim command As BsonDocument
                If opCode = OpQuery Then
                    ' int32 flags, cstring collection name, int32 skip, int32 numberToReturn, the query
                    command = ReadDocument(body, Array.IndexOf(body, CByte(0), 4) + 9)
                    ' int32 flags, int64 cursor id, int32 starting from, int32 number returned = 1
                    prefix = New Byte(19) {}
                    prefix(16) = 1
                Else
                    command = ReadMessage(body)
                    ' uint32 flag bits, then one section of kind 0
                    prefix = New Byte(4) {}
                End If
                Dim reply = Execute(command).ToBson()
                Dim writer As New BinaryWriter(stream)
                writer.Write(16 + prefix.Length + reply.Length)
                writer.Write(0)
                writer.Write(requestId)
                writer.Write(If(opCode = OpQuery, OpReply, opCode))
                writer.Write(prefix)
                writer.Write(reply)
                writer.Flush()
            Loop
        End Using
    End Sub

    ''' <summary>The command of an OP_MSG, with the documents of its kind 1 sections as arrays in it.</summary>
    Private Function ReadMessage(body As Byte()) As BsonDocument
        Dim command As New BsonDocument()
        Dim payloads As New BsonDocument()
        Dim position = 4
        Dim ending = body.Length - If((body(0) And 1) = 1, 4, 0)
        While position < ending
            Dim kind = body(position)
            position += 1
            Dim size = BitConverter.ToInt32(body, position)
            If kind = 0 Then
                command = ReadDocument(body, position)
            Else
                Dim nameEnd = Array.IndexOf(body, CByte(0), position + 4)
                Dim documents As New BsonArray()
                Dim p = nameEnd + 1
                While p < position + size
                    documents.Add(ReadDocument(body, p))
                    p += BitConverter.ToInt32(body, p)
                End While
                payloads.Add(Text.Encoding.UTF8.GetString(body, position + 4, nameEnd - position - 4), documents)
            End If
            position += size
        End While
        Return command.Merge(payloads)
    End Function

    Private Function ReadDocument(bytes As Byte(), offset As Integer) As BsonDocument
        Return BsonSerializer.Deserialize(Of BsonDocument)(New MemoryStream(bytes, offset, BitConverter.ToInt32(bytes, offset)))
    End Function

    Private Function Execute(command As BsonDocument) As BsonDocument
        Dim name = command.GetElement(0).Name
        Dim ns = command.GetValue("$db", "admin").AsString & "." & command(0).ToString()
        SyncLock Collections
            Dim stored As List(Of BsonDocument) = Nothing
            If command(0).IsString AndAlso Not Collections.TryGetValue(ns, stored) Then
                stored = New List(Of BsonDocument)
                Collections(ns) = stored
            End If
            Dim n = 0
            Select Case name
                Case "hello", "isMaster", "ismaster"
                    Return New BsonDocument From {
                        {"isWritablePrimary", True}, {"ismaster", True}, {"helloOk", True},
                        {"maxBsonObjectSize", 16777216}, {"maxMessageSizeBytes", 48000000},
                        {"maxWriteBatchSize", 100000}, {"localTime", DateTime.UtcNow},
                        {"minWireVersion", 0}, {"maxWireVersion", 17}, {"ok", 1}}
                Case "insert"
                    For Each document In command("documents").AsBsonArray
                        stored.Add(document.AsBsonDocument)
                        n += 1
                    Next
                Case "find"
                    Dim found = Matching(stored, command.GetValue("filter", New BsonDocument()))
                    ' Sorting by the last key first lets the stable sorts leave the first key deciding.
                    For Each key In command.GetValue("sort", New BsonDocument()).AsBsonDocument.Reverse()
                        Dim field = Function(d As BsonDocument) d.GetValue(key.Name, BsonNull.Value)
                        found = If(key.Value.ToInt32() < 0, found.OrderByDescending(field), found.OrderBy(field))
                    Next
                    Dim limit = Math.Abs(command.GetValue("limit", 0).ToInt32())
                    If limit > 0 Then found = found.Take(limit)
                    Dim cursor As New BsonDocument From {{"firstBatch", New BsonArray(found)}, {"id", 0L}, {"ns", ns}}
                    Return New BsonDocument From {{"cursor", cursor}, {"ok", 1}}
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
                Case "endSessions", "killCursors"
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
