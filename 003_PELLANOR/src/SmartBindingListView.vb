' Generic collection of T adding nothing to Collection(Of T).
Imports System.Collections.ObjectModel

Public Class SmartBindingListView(Of T)
    Inherits Collection(Of T)

End Class
