' Typed list of INotifyMessage listeners built on CollectionBase, which Notificator walks in index
' order. Add, Insert, Remove and the indexer go through List, so CollectionBase's validation hooks
' run, while LastIndexOf and the Sort overloads work on InnerList directly.
Namespace MessageManager
Public Class Notifications
    Inherits CollectionBase


    Public Sub Add(ByVal il As INotifyMessage)
        List.Add(il)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal il As INotifyMessage)
        List.Insert(index, il)
    End Sub

    Public Sub Remove(ByVal il As INotifyMessage)
        List.Remove(il)
    End Sub

    Default Public Property Item(ByVal index As Integer) As INotifyMessage
        Get
            Return CType(List.Item(index), INotifyMessage)
        End Get
        Set(ByVal Value As INotifyMessage)

            List.Item(index) = Value
        End Set
    End Property

    Public Function Contains(ByVal il As INotifyMessage) As Boolean
        Return List.Contains(il)
    End Function

    Public Function IndexOf(ByVal il As INotifyMessage) As Integer
        Return List.IndexOf(il)
    End Function

    ''' <summary>
    ''' Searches from the end, so for a listener added twice it returns the later position where
    ''' IndexOf returns the earlier.
    ''' </summary>
    Public Function LastIndexOf(ByVal il As INotifyMessage) As Integer
        Return InnerList.LastIndexOf(il)
    End Function

    ''' <summary>
    ''' Sorting without a comparer needs every listener to implement IComparable, otherwise
    ''' InnerList.Sort throws.
    ''' </summary>
    Public Shadows Sub Sort()
        InnerList.Sort()
    End Sub

    Public Shadows Sub Sort(ByVal cmp As System.Collections.IComparer)
        InnerList.Sort(cmp)
    End Sub

    Public Shadows Sub Sort(ByVal index As Integer, ByVal count As Integer, ByVal cmp As System.Collections.IComparer)
        InnerList.Sort(index, count, cmp)
    End Sub

End Class
End Namespace
