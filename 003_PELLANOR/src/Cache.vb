''' <summary>
''' Objects of one kind kept in memory by their ID (filled from a list, e.g. a SmartList), so that
''' looking one up by ID doesn't read the database again. An ID not in the cache is fetched.
''' </summary>
Public Class Cache(Of T As {ObjectBase, New})
    Private Shared mItems As Dictionary(Of Integer, T)

    Public Shared Sub FillCache(ByVal items As IEnumerable(Of T))
        Dim filled As New Dictionary(Of Integer, T)
        For Each item As T In items
            filled(item.ID) = item
        Next
        mItems = filled
    End Sub

    Public Shared Sub ClearCache()
        mItems = Nothing
    End Sub

    Public Shared Function IsDefined() As Boolean
        Return mItems IsNot Nothing
    End Function

    Public Shared Function GetID(ByVal id As Integer) As T
        Dim items As Dictionary(Of Integer, T) = mItems
        Dim item As T = Nothing
        If items IsNot Nothing AndAlso items.TryGetValue(id, item) Then Return item
        item = New T
        item.ID = id
        Return item
    End Function

    Public Shared Function GetItems() As List(Of T)
        If mItems Is Nothing Then Return New List(Of T)
        Return New List(Of T)(mItems.Values)
    End Function
End Class
