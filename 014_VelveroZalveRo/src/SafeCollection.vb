' A list that several threads may change at once; For Each runs over a copy taken under the lock,
' so the loop body may Add or Remove.
Public Class SafeCollection
    Implements IEnumerable

    Private ReadOnly arrItems As New ArrayList

    Public Sub Add(ByVal oItem As Object)
        SyncLock arrItems
            arrItems.Add(oItem)
        End SyncLock
    End Sub

    Public Function Remove(ByVal oItem As Object) As Boolean
        SyncLock arrItems
            Dim iPos As Int32 = arrItems.IndexOf(oItem)
            If iPos < 0 Then Return False
            arrItems.RemoveAt(iPos) : Return True
        End SyncLock
    End Function

    Public ReadOnly Property Count() As Int32
        Get
            SyncLock arrItems
                Return arrItems.Count
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iIndex As Int32) As Object
        Get
            SyncLock arrItems
                Return arrItems(iIndex)
            End SyncLock
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        SyncLock arrItems
            Return arrItems.ToArray().GetEnumerator()
        End SyncLock
    End Function

End Class
