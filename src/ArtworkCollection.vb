Imports System.Drawing

''' <summary>
''' Typed list of Image objects, one for each picture that ReadDataAtomImage decodes from a covr
''' item; the indexer casts each stored Object back to Image.
''' </summary>
Public Class ArtworkCollection
Inherits System.Collections.CollectionBase
    Public Function Add(ByVal item As Image) As Integer
        Return MyBase.List.Add(item)
    End Function
    Default Public Property Item(ByVal index As Integer) As Image
        Get
            Return MyBase.List.Item(index)
        End Get
        Set(ByVal value As Image)
            MyBase.List.Item(index) = value
        End Set
    End Property 'Item
End Class
