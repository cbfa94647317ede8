Imports System.Reflection
Imports MongoDB.Bson
Imports MongoDB.Driver

''' <summary>Each job of Form1, clicked on a shown form, against the MongoDB server stand-in.</summary>
Public Class Form1Tests
    Implements IDisposable

    Private Shared ReadOnly Criados As String() = {"Paulo Henrique", "Helena", "Ricardo", "Beatriz"}
    Private ReadOnly _form As New UsandoMongoDB.Form1()
    Private ReadOnly _pessoas As MongoCollection(Of BsonDocument) =
        New MongoClient("mongodb://localhost").GetServer().GetDatabase("TesteMongoDB").GetCollection("Pessoas")

    Shared Sub New()
        ' This runs once per class, so port 27017 is bound only once; binding it a second time
        ' would throw.
        MongoStandIn.Server.Start()
    End Sub

    Public Sub New()
        _pessoas.RemoveAll()
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
    End Sub

    ''' <summary>Clicks the button and returns the text of each message box it shows, closing them.</summary>
    Private Function Click(button As String) As List(Of String)
        Dim messages As New List(Of String)
        ' The timer ticks on the UI thread inside a message box's modal loop, which would
        ' otherwise keep PerformClick from returning.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                ' ToList copies the forms first, so closing one doesn't alter OpenForms while it
                ' is enumerated.
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot _form).ToList()
                    ' Mono's message box keeps its text in this field.
                    messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                    box.Close()
                Next
            End Sub
        timer.Start()
        DirectCast(_form.Controls(button), Button).PerformClick()
        timer.Dispose()
        Return messages
    End Function

    Private Function Listed() As String()
        Return DirectCast(_form.Controls("lstbPessoa"), ListBox).Items.Cast(Of String)().ToArray()
    End Function

    Private Function StoredNames() As String()
        Return _pessoas.FindAll().Select(Function(d) d("Nome").AsString).ToArray()
    End Function

    <Fact>
    Public Sub CriarStoresFourPeople()
        Assert.Equal({"Objeto criado e salvo no documento TesteMongoDB com sucesso ! "}, Click("btnCriar"))
        Assert.Equal(Criados, StoredNames())
    End Sub

    <Fact>
    Public Sub RecuperarListsTheLarissaItStored()
        Assert.Empty(Click("btnRecuperar"))
        Assert.Equal({"Larissa - 18"}, Listed())
        Assert.Equal({"Larissa"}, StoredNames())
    End Sub

    <Fact>
    Public Sub AlterarRenamesOnlyTheFirstLarissaInPlace()
        Click("btnRecuperar")
        Click("btnRecuperar")
        Assert.Empty(Click("btnAlterar"))
        Assert.Equal({"Larissa Fernanda", "Larissa"}, StoredNames())
    End Sub

    <Fact>
    Public Sub AlterarWithNoLarissaShowsTheErrorAndChangesNothing()
        Click("btnCriar")
        Assert.StartsWith("Erro ao alterar objeto : ", Click("btnAlterar").Single())
        Assert.Equal(Criados, StoredNames())
    End Sub

    <Fact>
    Public Sub RemoverRemovesEveryLarissaFernanda()
        Click("btnRecuperar")
        Click("btnAlterar")
        Click("btnRecuperar")
        Click("btnAlterar")
        Click("btnCriar")
        Assert.Empty(Click("btnRemover"))
        Assert.Equal(Criados, StoredNames())
    End Sub

    <Fact>
    Public Sub TodosListsEveryoneBySobrenomeDescending()
        Click("btnCriar")
        Assert.Empty(Click("btnTodos"))
        Assert.Equal({"Rocha - Helena", "Moreira - Ricardo", "Costa - Beatriz", "Andrade - Paulo Henrique"}, Listed())
    End Sub

    <Fact>
    Public Sub TodosStopsWithAnErrorAtADocumentWithoutSobrenome()
        Click("btnCriar")
        _pessoas.Insert(New BsonDocument("Nome", "Sem Sobrenome"))
        Assert.StartsWith("Erro ao listar objetos : ", Click("btnTodos").Single())
        Assert.Equal(4, Listed().Length)
    End Sub
End Class
