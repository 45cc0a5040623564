''' <summary>
''' A strongly typed list of Message objects built on CollectionBase's inner List, whose indexer
''' casts each stored item back to Message.
''' </summary>
Public Class Messages

    Inherits System.Collections.CollectionBase


    Default Public Property Item(ByVal Index As Integer) As Message

        Get
            Return CType(List.Item(Index), Message)
        End Get

        Set(ByVal Value As Message)
            List.Item(Index) = Value
        End Set

    End Property


    Public Function Add(ByVal Item As Message) As Integer
        Return List.Add(Item)
    End Function

    Public Sub Remove(ByVal Item As Message)
        ' Removes the first entry equal to Item, and CollectionBase throws ArgumentException when
        ' there is no such entry.
        List.Remove(Item)
    End Sub


End Class
