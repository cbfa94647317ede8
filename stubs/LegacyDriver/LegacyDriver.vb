' Stand-in for the legacy MongoDB driver API (MongoServer, MongoDatabase, MongoCollection(Of T),
' MongoCursor(Of T), IMongoQuery, Query, SortBy) that Form1 calls. It holds only the members that
' Form1 calls and hands the real work on to the served MongoDB.Driver 2.30.
Imports System.Runtime.CompilerServices
Imports MongoDB.Bson

Namespace MongoDB.Driver
    Public Module MongoClientExtensions
        <Extension()>
        Public Function GetServer(client As MongoClient) As MongoServer
            Return New MongoServer(client)
        End Function
    End Module

    Public Class MongoServer
        Private ReadOnly _client As IMongoClient

        Public Sub New(client As IMongoClient)
            _client = client
        End Sub

        Public Function GetDatabase(name As String) As MongoDatabase
            Return New MongoDatabase(_client.GetDatabase(name))
        End Function
    End Class

    Public Class MongoDatabase
        Private ReadOnly _database As IMongoDatabase

        Public Sub New(database As IMongoDatabase)
            _database = database
        End Sub

        Public Function GetCollection(Of T)(name As String) As MongoCollection(Of T)
            Return New MongoCollection(Of T)(_database.GetCollection(Of T)(name))
        End Function

        Public Function GetCollection(name As String) As MongoCollection(Of BsonDocument)
            Return GetCollection(Of BsonDocument)(name)
        End Function
    End Class

    Public Interface IMongoQuery
        ''' <summary>The BSON filter document that the query stands for.</summary>
        ReadOnly Property Filter As BsonDocument
    End Interface

    Public Class QueryDocument
        Implements IMongoQuery

        Public Sub New(name As String, value As BsonValue)
            Filter = New BsonDocument(name, value)
        End Sub

        Public ReadOnly Property Filter As BsonDocument Implements IMongoQuery.Filter
    End Class

    Public Class MongoCollection(Of T)
        Private ReadOnly _collection As IMongoCollection(Of T)

        Public Sub New(collection As IMongoCollection(Of T))
            _collection = collection
        End Sub

        ''' <summary>Stores the document; the driver gives it a new ObjectId first.</summary>
        Public Sub Insert(document As T)
            _collection.InsertOne(document)
        End Sub

        ''' <summary>The first match, or Nothing when none matches.</summary>
        Public Function FindOne(query As IMongoQuery) As T
            Return _collection.Find(query.Filter).FirstOrDefault()
        End Function

        ''' <summary>Replaces the stored document with the same Id, or inserts it when none has that Id.</summary>
        Public Sub Save(document As T)
            Dim filter As New BsonDocument("_id", document.ToBsonDocument()("_id"))
            _collection.ReplaceOne(filter, document, New ReplaceOptions With {.IsUpsert = True})
        End Sub

        ''' <summary>Deletes every match.</summary>
        Public Sub Remove(query As IMongoQuery)
            _collection.DeleteMany(query.Filter)
        End Sub

        Public Function FindAll() As MongoCursor(Of T)
            Return New MongoCursor(Of T)(_collection)
        End Function
    End Class

    ''' <summary>Every document of a collection, in the order set; the query runs when it is enumerated.</summary>
    Public Class MongoCursor(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly _collection As IMongoCollection(Of T)
        Private _sortOrder As New BsonDocument()

        Public Sub New(collection As IMongoCollection(Of T))
            _collection = collection
        End Sub

        Public Function SetSortOrder(sortOrder As BsonDocument) As MongoCursor(Of T)
            _sortOrder = sortOrder
            Return Me
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _collection.Find(New BsonDocument()).Sort(_sortOrder).ToEnumerable().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace

Namespace MongoDB.Driver.Builders
    Public Class Query
        Public Shared Function EQ(name As String, value As BsonValue) As IMongoQuery
            Return New QueryDocument(name, value)
        End Function
    End Class

    Public Class SortBy
        Public Shared Function Descending(name As String) As BsonDocument
            Return New BsonDocument(name, -1)
        End Function
    End Class
End Namespace
