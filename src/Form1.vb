Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Driver.Builders

Public Class Form1
    Dim _pessoa As Pessoa

    ''' <summary>
    ''' Inserts four separate documents. A failure partway leaves the earlier ones stored, and each
    ''' click adds four more copies.
    ''' </summary>
    Private Sub btnCriar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCriar.Click
        Try
            'criando um cliente que se conecta ao Mongo
            Dim conexaoString As String = "mongodb://localhost/"
            Dim cliente As New MongoClient(conexaoString)
            'usando o cliente e criando o seu servidor
            Dim server As MongoServer = cliente.GetServer()
            'pegando o server passado e criando a database TesteMongoDB
            Dim database As MongoDatabase = server.GetDatabase("TesteMongoDB")
            'recuperando a coleção Pessoas passando o tipo do nosso objeto que é a classe Pessoa
            Dim pessoas As MongoCollection(Of Pessoa) = database.GetCollection(Of Pessoa)("Pessoas")
            'criando o 1 obj pessoa  
            _pessoa = New Pessoa With {.Nome = "Paulo Henrique", .Sobrenome = "Andrade", .Idade = 45}
            'inserindo o objeto pessoa na nossa coleção
            pessoas.Insert(_pessoa)

            _pessoa = New Pessoa With {.Nome = "Helena", .Sobrenome = "Rocha", .Idade = 38}
            pessoas.Insert(_pessoa)

            _pessoa = New Pessoa With {.Nome = "Ricardo", .Sobrenome = "Moreira", .Idade = 20}
            pessoas.Insert(_pessoa)

            _pessoa = New Pessoa With {.Nome = "Beatriz", .Sobrenome = "Costa", .Idade = 18}
            pessoas.Insert(_pessoa)

            MsgBox("Objeto criado e salvo no documento TesteMongoDB com sucesso ! ")

        Catch ex As Exception
            MsgBox("Erro : " & ex.Message)
        End Try

    End Sub

    Private Sub btnRecuperar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecuperar.Click
        Try
            Dim conexaoString As String = "mongodb://localhost/"
            Dim cliente As New MongoClient(conexaoString)
            Dim server As MongoServer = cliente.GetServer()
            Dim database As MongoDatabase = server.GetDatabase("TesteMongoDB")
            Dim pessoas As MongoCollection(Of Pessoa) = database.GetCollection(Of Pessoa)("Pessoas")
            _pessoa = New Pessoa With {.Nome = "Larissa", .Sobrenome = "Moura", .Idade = 18}
            ' Insert must come before reading Id, because the driver gives the object a new
            ' ObjectId when it is inserted. Each click also adds another Larissa.
            pessoas.Insert(_pessoa)
            'recuperando o object id do documento
            Dim objId As ObjectId = _pessoa.Id
            'query retornada pelo objeto objId 
            Dim consulta As IMongoQuery = Query.EQ("_id", objId)
            _pessoa = pessoas.FindOne(consulta)
            lstbPessoa.Items.Clear()
            ' FindOne returns Nothing when no document matches, so this line would throw and the
            ' Catch below would report it.
            lstbPessoa.Items.Add(_pessoa.Nome & " - " & _pessoa.Idade)
        Catch ex As Exception
            MessageBox.Show("Erro ao recuperar objeto : " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Only the first document named Larissa is renamed, and extra copies keep the old name. If
    ''' none exists, setting Nome on Nothing throws into the Catch. Save replaces the document by
    ''' its Id.
    ''' </summary>
    Private Sub btnAlterar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAlterar.Click
        Try
            Dim conexaoString As String = "mongodb://localhost"
            Dim cliente As New MongoClient(conexaoString)
            Dim server As MongoServer = cliente.GetServer()
            Dim database As MongoDatabase = server.GetDatabase("TesteMongoDB")
            Dim pessoas As MongoCollection(Of Pessoa) = database.GetCollection(Of Pessoa)("Pessoas")
            ' definindo uma query que pesquisa qualquer pessoa com o nome  
            Dim consulta As IMongoQuery = Query.EQ("Nome", "Larissa")
            ' recuperando uma pessoa com base na nossa query definida
            _pessoa = pessoas.FindOne(consulta)
            'alterando os dados da pessoa
            _pessoa.Nome = "Larissa Fernanda"
            'salvando as alterações feitas no objeto pessoa
            pessoas.Save(_pessoa)
        Catch ex As Exception
            MessageBox.Show("Erro ao alterar objeto : " & ex.Message)
        End Try
    End Sub

    Private Sub btnRemover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemover.Click
        Try
            Dim conexaoString As String = "mongodb://localhost"
            Dim cliente As New MongoClient(conexaoString)
            Dim server As MongoServer = cliente.GetServer()
            Dim database As MongoDatabase = server.GetDatabase("TesteMongoDB")
            Dim pessoas As MongoCollection(Of Pessoa) = database.GetCollection(Of Pessoa)("Pessoas")
            ' definindo uma query que pesquisa qualquer pessoa com o nome  
            Dim consulta As IMongoQuery = Query.EQ("Nome", "Larissa Fernanda")
            ' recuperando uma pessoa com base na nossa query definida
            _pessoa = pessoas.FindOne(consulta)
            ' Deletes every document whose Nome matches, not just the one found above. A query
            ' with no match is not an error.
            pessoas.Remove(consulta)
        Catch ex As Exception
            MessageBox.Show("Erro ao remover objeto : " & ex.Message)
        End Try
    End Sub

    Private Sub btnTodos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTodos.Click
        Try
            Dim conexaoString As String = "mongodb://localhost"
            Dim cliente As New MongoClient(conexaoString)
            Dim server As MongoServer = cliente.GetServer()
            Dim database As MongoDatabase = server.GetDatabase("TesteMongoDB")
            ' A descending sort lists the sample surnames as Rocha, Moreira, Costa, Andrade. The
            ' query runs only when the loop enumerates the cursor.
            Dim pessoas As MongoCursor(Of BsonDocument) = database.GetCollection("Pessoas").FindAll().SetSortOrder(SortBy.Descending("Sobrenome"))
            lstbPessoa.Items.Clear()
            For Each p As BsonDocument In pessoas
                ' The indexer throws if a document lacks Sobrenome or Nome, and the list keeps
                ' only the rows added so far.
                lstbPessoa.Items.Add(p("Sobrenome").ToString() + " - " + p("Nome").ToString())

            Next
        Catch ex As Exception
            MessageBox.Show("Erro ao listar objetos : " & ex.Message)
        End Try
    End Sub
End Class
