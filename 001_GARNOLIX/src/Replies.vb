''' <summary>
''' A typed list of Reply objects over CollectionBase, built the same way as Messages, where Add
''' returns the new item's zero-based index.
''' </summary>
Public Class Replies

    Inherits System.Collections.CollectionBase


    Default Public Property Item(ByVal Index As Integer) As Reply

        Get
            ' CType fails only if a non-Reply was stored through the untyped IList interface.
            Return CType(List.Item(Index), Reply)
        End Get

        Set(ByVal Value As Reply)
            List.Item(Index) = Value
        End Set

    End Property


    Public Function Add(ByVal Item As Reply) As Integer
        Return List.Add(Item)
    End Function

    Public Sub Remove(ByVal Item As Reply)
        List.Remove(Item)
    End Sub


End Class
