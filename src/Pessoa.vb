' Holds one person's name, surname and age as a MongoDB document.
Imports MongoDB.Bson

Public Class Pessoa
    ''' <summary>
    ''' Mapped to _id and filled in by Insert when left empty.
    ''' </summary>
    Public Property Id As ObjectId
    Public Property Nome As String
    Public Property Sobrenome As String
    Public Property Idade As Integer
End Class
