' A bindable list of business objects that loads itself from the database, tracks whether its
' items are changed and valid, and can be sorted on several columns, searched and filtered without
' reloading. Loading uses a public Shared GetList on T when the constructor finds one by
' reflection. Otherwise it creates new items and calls their Fill until that returns False.
' InsertItem hooks each item's IsChangedChanged and IsValidChanged events, and RemoveItem and
' ClearItems unhook them, so the list's own flags follow its items; removed items wait in
' DeletedItems until AcceptChanges saves the others and deletes them. While filtered, mOriginal
' holds every item and Items holds only the visible ones, so tracking, saving and deleting also
' reach filtered-out items. Long operations start a System.Timers.Timer that opens a status dialog
' on another thread and reads progress from shared counter fields.
Imports System
Imports System.Reflection
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports PELLANOR.ALTALIO.ClassAnalyzer
Imports System.Timers

''' <summary>
''' Only New is enforced on T. The loading, tracking and saving code converts items to IObjectBase,
''' IChild, IChangeTracking or ObjectBase at run time, and child lists also need T to have a
''' constructor that takes the parent.
''' </summary>
Public Class SmartList(Of T As New)
    Inherits ALTALIO.BindingList(Of T)
    Implements iSmartList
    Implements IBindingListView
    Implements ITypedList
    Implements IChangeTracking
    Implements iFiltered

#Region " New "
    ''' <summary>
    ''' Loads with the filter first and only then stores it in Filt, so a load that throws leaves
    ''' Filt unset.
    ''' </summary>
    Public Sub New(ByVal Filter As String)
        Me.New()
        Fill(Filter)
        Filt = Filter
    End Sub
    ''' <summary>
    ''' Stores the parent before loading so that items created later by AddNewCore get the same
    ''' parent as their constructor argument. The assignment converts the Object to IObjectBase at
    ''' run time and throws if it is not one.
    ''' </summary>
    Public Sub New(ByVal Parent As Object)
        Me.New()
        mParent = Parent
        Fill(Parent)
    End Sub
    ''' <summary>
    ''' Lets a child list know its parent without touching the database; a later call to
    ''' Fill(Parent) loads it.
    ''' </summary>
    Public Sub New(ByVal Parent As Object, ByVal Fill As Boolean)
        Me.New()
        mParent = Parent
        If Fill Then Me.Fill(Parent)
    End Sub
    Public Sub New(ByVal Populate As Boolean)
        Me.New()
        If Populate Then Me.Fill()
    End Sub
    ''' <summary>
    ''' Binds the optional static loaders on T. GetMethod with an exact parameter array only matches
    ''' a public Shared GetList that takes exactly a String or exactly an ObjectBase; any other
    ''' signature leaves the delegate Nothing, and the Fill overloads then fall back to filling
    ''' items one at a time. The delegates are Shared fields, so each construction rebinds them for
    ''' every list of the same T.
    ''' </summary>
    Public Sub New()
        Dim m As MethodInfo = GetType(T).GetMethod("GetList", BindingFlags.Static Or BindingFlags.Public, Nothing, New Type() {GetType(String)}, Nothing)
        If Not m Is Nothing Then
            mGetListMethod = DirectCast([Delegate].CreateDelegate(GetType(GetList), Nothing, m), GetList)
        End If
        m = GetType(T).GetMethod("GetList", BindingFlags.Static Or BindingFlags.Public, Nothing, New Type() {GetType(ObjectBase)}, Nothing)
        If Not m Is Nothing Then
            mGetListParentMethod = DirectCast([Delegate].CreateDelegate(GetType(GetListParent), Nothing, m), GetListParent)
        End If
    End Sub
#End Region
#Region " Timer "
    ''' <summary>
    ''' Starts the status timer used around long operations, first tearing down any earlier timer
    ''' and dialog so a list has only one. The dialog appears only if the operation is still running
    ''' after Delay milliseconds. With ShowOnce the timer fires once and shows fixed text; otherwise
    ''' it repeats and UpdateStatus refreshes a mCounter / mTotal progress line. Callers pair it
    ''' with DisposeTimer on both the success path and the exception path.
    ''' </summary>
    Private Sub InitTimer(ByVal Delay As Double, ByVal ShowOnce As Boolean)
        If Not mTimer Is Nothing Then
            mTimer.Stop()
            mTimer.Dispose()
            mTimer = Nothing
        End If
        If Not mStatus Is Nothing Then
            mStatus.unload()
            mStatus = Nothing
        End If
        mTimer = New Timers.Timer()
        mTimer.Interval = Delay
        mTimer.AutoReset = Not ShowOnce
        If ShowOnce Then
            AddHandler mTimer.Elapsed, AddressOf UpdateStatusOnce
        Else
            AddHandler mTimer.Elapsed, AddressOf UpdateStatus
        End If
        mTimer.Start()
    End Sub
    ''' <summary>
    ''' Stops the timer before closing the dialog, and takes mStatusSyncLock for the unload so it
    ''' does not interleave with an Elapsed callback that is creating or updating mStatus on a pool
    ''' thread.
    ''' </summary>
    Private Sub DisposeTimer()
        If Not mTimer Is Nothing Then
            mTimer.Stop()
            mTimer.Dispose()
            mTimer = Nothing
        End If
        SyncLock mStatusSyncLock
            If Not mStatus Is Nothing Then
                mStatus.unload()
                mStatus = Nothing
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread, because no SynchronizingObject is set on the timer. The first
    ''' tick creates the dialog and shortens the interval to 500 ms for later refreshes; if no
    ''' dialog can be obtained, the timer is stopped. The text reads mCounter and mTotal as the
    ''' running loop updates them: saving the thirteenth of 40 items shows the status text followed
    ''' by 12 / 40.
    ''' </summary>
    Private Sub UpdateStatus(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        If Not mTimer Is Nothing Then
            SyncLock mStatusSyncLock
                If mStatus Is Nothing Then
                    mStatus = StatusDialog.GetStatusDialog(mStatusText & mCounter & " / " & mTotal, Nothing)
                    If mStatus Is Nothing Then
                        DirectCast(sender, System.Timers.Timer).Stop()
                        Return
                    End If
                    DirectCast(sender, System.Timers.Timer).Interval = 500
                End If
                mStatus.DisplayText(mStatusText & mCounter & " / " & mTotal)
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Single-shot variant: opens the dialog with the fixed mStatusText and never refreshes it;
    ''' DisposeTimer closes it when the operation ends.
    ''' </summary>
    Private Sub UpdateStatusOnce(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        If Not mTimer Is Nothing Then
            SyncLock mStatusSyncLock
                If mStatus Is Nothing Then
                    mStatus = StatusDialog.GetStatusDialog(mStatusText, Nothing)
                    If mStatus Is Nothing Then
                        DirectCast(sender, System.Timers.Timer).Stop()
                        Return
                    End If
                End If
            End SyncLock
        End If
    End Sub
#End Region
#Region " Fill "
    ''' <summary>
    ''' Reloads the whole list. Change events are off while loading, so bound controls see one
    ''' Reset, or the re-sort, at the end instead of one event per item. Clear runs ClearItems,
    ''' which also drops mOriginal and pending deletes. Afterwards CurrentFilters are applied to the
    ''' fresh items, any remembered sort is redone, and the changed and valid flags are recomputed
    ''' from the new items.
    ''' </summary>
    Public Overloads Sub Fill()
        InitTimer(500, True)
        Dim OldRaiseEvents As Boolean = Me.RaiseListChangedEvents
        Try
            mStatusText = "Henter " & GetPluralClassName() & "..."
            Me.RaiseListChangedEvents = False
            Me.Clear()
            ' Prefers the static GetList(String) on T, called with Nothing as the filter.
            If Not mGetListMethod Is Nothing Then
                For Each Obj As T In mGetListMethod.Invoke(Nothing)
                    Me.Add(Obj)
                Next
            Else
                ' Without a static loader, each new T fills itself, and the same Reader variable
                ' is passed to every call. Fill returning False ends the loop, and the last object
                ' created is not added.
                Dim Obj As IObjectBase
                Dim Reader As SqlDataReader = Nothing
                Obj = New T
                While Obj.Fill(Reader, String.Empty)
                    Me.Add(Obj)
                    Obj = New T
                End While
            End If
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
        DisposeTimer()
        Me.RaiseListChangedEvents = OldRaiseEvents
        SetIsChanged(Me, New IsChangedChangedEventArgs(False))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
        ' Clear dropped mOriginal, so SetFilterInternal first records the freshly loaded items as
        ' the new full set and then narrows them.
        If Me.CurrentFilters.Count > 0 Then
            SetFilterInternal(Me.CurrentFilters.ToArray)
        End If
        ' ApplySortCore raises its own Reset, so only the unsorted path fires one here.
        If Not Me.mSortedColumn Is Nothing Then
            Me.ApplySortCore(Me.mSortedColumn, Me.mSortDirection)
        Else
            MyBase.FireListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as Fill(), but for child lists. Items come from the static GetList(ObjectBase), or
    ''' are created with Parent as constructor argument and filled as IChild against that parent.
    ''' mParent is not set here; the constructors set it.
    ''' </summary>
    Public Overloads Sub Fill(ByVal Parent As IObjectBase)
        InitTimer(500, True)
        Dim OldRaiseEvents As Boolean = Me.RaiseListChangedEvents
        Try
            mStatusText = "Henter " & GetPluralClassName() & "..."
            Me.RaiseListChangedEvents = False
            Me.Clear()
            If Not mGetListParentMethod Is Nothing Then
                For Each Obj As T In mGetListParentMethod.Invoke(Parent)
                    Me.Add(Obj)
                Next
            Else
                Dim Obj As IChild
                Dim Reader As SqlDataReader = Nothing
                ' T needs a public constructor that accepts the parent; otherwise
                ' Activator.CreateInstance throws MissingMethodException.
                Obj = Activator.CreateInstance(GetType(T), Parent)
                While Obj.fill(Reader, Parent)
                    Me.Add(Obj)
                    Obj = Activator.CreateInstance(GetType(T), Parent)
                End While
            End If
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
        DisposeTimer()
        Me.RaiseListChangedEvents = OldRaiseEvents
        SetIsChanged(Me, New IsChangedChangedEventArgs(False))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
        If Me.CurrentFilters.Count > 0 Then
            SetFilterInternal(Me.CurrentFilters.ToArray)
        End If
        If Not Me.mSortedColumn Is Nothing Then
            Me.ApplySortCore(Me.mSortedColumn, Me.mSortDirection)
        Else
            MyBase.FireListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End If
    End Sub
    ''' <summary>
    ''' Loads the rows that the filter text selects. Filter must not be Nothing, because ToLower is
    ''' called on it.
    ''' </summary>
    Public Overloads Sub Fill(ByVal Filter As String)
        InitTimer(500, True)
        Dim OldRaiseEvents As Boolean = Me.RaiseListChangedEvents
        Try
            mStatusText = "Henter " & GetPluralClassName() & "..."
            Me.RaiseListChangedEvents = False
            Me.Clear()
            ' The static GetList(String) is skipped whenever the filter contains order by in any
            ' letter case. For example, a filter ending in ORDER BY Name takes the per-item Fill
            ' path, which receives the filter unchanged.
            If Not mGetListMethod Is Nothing AndAlso Not Filter.ToLower.Contains("order by") Then
                For Each Obj As T In mGetListMethod.Invoke(Filter)
                    Me.Add(Obj)
                Next
            Else
                Dim Obj As IObjectBase
                Dim Reader As SqlDataReader = Nothing
                Obj = New T
                While Obj.Fill(Reader, Filter)
                    Me.Add(Obj)
                    Obj = New T
                End While
            End If
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
        DisposeTimer()
        Me.RaiseListChangedEvents = OldRaiseEvents
        SetIsChanged(Me, New IsChangedChangedEventArgs(False))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
        If Me.CurrentFilters.Count > 0 Then
            SetFilterInternal(Me.CurrentFilters.ToArray)
        End If
        If Not Me.mSortedColumn Is Nothing Then
            Me.ApplySortCore(Me.mSortedColumn, Me.mSortDirection)
        Else
            MyBase.FireListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End If
    End Sub
    Public Function GetPluralClassName() As String
        ' Cached after the first call. Falls back to the type name when T has no
        ' ALTALIOClassAttribute or its LocalizedClassName is Nothing.
        If mPluralClassName Is Nothing Then
            Dim Atts As AttributeCollection = TypeDescriptor.GetAttributes(GetType(T))
            Dim Att As ALTALIOClassAttribute = Atts(GetType(ALTALIOClassAttribute))
            If Att Is Nothing OrElse Att.LocalizedClassName Is Nothing Then
                mPluralClassName = GetType(T).Name
            Else
                mPluralClassName = Att.LocalizedPluralClassName
            End If
        End If
        Return mPluralClassName
    End Function
#End Region
    Private mPluralClassName As String
    Private mTimer As System.Timers.Timer
    Private mStatusSyncLock As New Object
    ''' <summary>
    ''' The status dialog is touched from the timer thread as well as the list's own thread, and
    ''' mStatusSyncLock guards it.
    ''' </summary>
    Private mStatus As StatusDialog
    Private mParent As IObjectBase
    ''' <summary>
    ''' Progress shared with the timer: long loops use mCounter as their loop variable and set
    ''' mTotal, and UpdateStatus reads both.
    ''' </summary>
    Private mCounter As Integer
    Private mTotal As Integer
    Private mStatusText As String
    Private Filt As String
    ''' <summary>
    ''' Non-Nothing exactly while the list is filtered. It then holds every item, visible or not,
    ''' while Items holds only those that pass CurrentFilters. The first SetFilterInternal creates
    ''' it, RemoveFilter() and ClearItems set it back to Nothing, and InsertItem and RemoveItem keep
    ''' it in step.
    ''' </summary>
    Private mOriginal As List(Of T)


    ''' <summary>
    ''' Raised by InsertItem with the new item as e, and only while RaiseListChangedEvents is True,
    ''' so bulk loads do not raise it.
    ''' </summary>
    Public Event NewAdded(ByVal sender As Object, ByVal e As Object)
    Public Event IsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs) Implements iSmartList.IsValidChanged
    Public Event IsChangedChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs) Implements iSmartList.IsChangedChanged
    ''' <summary>
    ''' Raised by both RemoveItem and DeleteItem with the removed item as sender; the args carry the
    ''' DoNotLog flag, which is always False from RemoveItem.
    ''' </summary>
    Public Event ItemDeleted(ByVal sender As Object, ByVal e As ItemDeletedEventArgs) Implements iSmartList.ItemDeleted
    Public Event IsFilteredChanged(ByVal sender As Object, ByVal e As EventArgs) Implements iFiltered.IsFilteredChanged

    Private mDeletedItems As BindingList(Of T)
    Public ReadOnly Property Parent() As IObjectBase
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' Items removed through RemoveItem wait here until AcceptChanges deletes them from the
    ''' database. The list is created on first access.
    ''' </summary>
    Public ReadOnly Property DeletedItems() As BindingList(Of T)
        Get
            If mDeletedItems Is Nothing Then
                mDeletedItems = New BindingList(Of T)
            End If
            Return mDeletedItems
        End Get
    End Property
    Protected Overrides ReadOnly Property SupportsSearchingCore() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' When the searched property is the current sort column, the search is binary and returns the
    ''' first of several equal values. Otherwise a linear scan returns the first item whose value
    ''' Equals key. Min carries the sort direction's sign (1 ascending, -1 descending): a comparison
    ''' result of -Min moves the probe left and Min moves it right. Shift halves on each pass, and
    ''' Mod1 adds back the bit the shift dropped. With 10 items, Max is 9 and Tmp starts at 4 + 1 =
    ''' 5.
    ''' </summary>
    Protected Overrides Function FindCore(ByVal prop As System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer
        If Not mSortedColumn Is Nothing AndAlso prop.Name = mSortedColumn.Name Then
            'Find first binary
            Dim Max As Integer = Me.Count - 1
            Dim Min As Integer = 1
            Dim Shift As Integer
            If mSortDirection = ListSortDirection.Descending Then Min = -1
            Dim Tmp As Integer = CInt(Math.Floor(CDec(Max / 2)) + (Max Mod 2))
            Dim Comp As Object
            Dim Mod1 As Integer
            Shift = Tmp
            Do While Shift + Mod1 > 0 AndAlso Tmp <= Max
                Mod1 = Shift And 1
                Shift >>= 1
                Comp = key.CompareTo(prop.GetValue(Me(Tmp)))
                If Comp = 0 Then
                    ' An equal value with an equal neighbour on its left means earlier matches
                    ' exist, so the search keeps moving left.
                    If Tmp > 0 AndAlso key.CompareTo(prop.GetValue(Me(Tmp - 1))) = 0 Then
                        Tmp -= (Shift + Mod1)
                    Else
                        Return Tmp
                    End If
                ElseIf Comp = -Min Then
                    Tmp -= (Shift + Mod1)
                ElseIf Comp = Min Then
                    Tmp += (Shift + Mod1)
                End If
            Loop
            Return -1
        End If
        ' In the linear path, an item whose value is Nothing makes the Equals call throw.
        Dim X As Integer
        For X = 0 To Me.Count - 1
            If prop.GetValue(Me(X)).Equals(key) Then Return X
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Prefix search on the current sort column. It returns True with NearestIndex at the first
    ''' match, or False with NearestIndex at the last probed position. An empty key matches at 0 at
    ''' once. A sort must already be applied, since mSortedColumn is dereferenced. String columns
    ''' compare by case-insensitive prefix; other types convert key with the column's TypeConverter
    ''' and compare whole values.
    ''' </summary>
    Public Function FindSortedProperty(ByVal key As String, ByRef NearestIndex As Integer) As Boolean
        If key = String.Empty Then
            NearestIndex = 0
            Return True
        End If
        If mSortedColumn.PropertyType Is GetType(String) Then
            Return FindSortedStringProperty(key, NearestIndex)
        Else
            Return FindSortedNumericProperty(key, NearestIndex)
        End If
    End Function
    ''' <summary>
    ''' Binary search over the open range (Lo, Hi), starting at (-1, Count). Tmp is half the range
    ''' width, converted to Integer with rounding to even, and the loop ends once the width is 1,
    ''' because Tmp then rounds to 0. With 4 items the width is 5, Tmp = 2.5 rounds to 2 and the
    ''' first probe is Mid = 1. With an empty list the loop never runs and NearestIndex is 0.
    ''' </summary>
    Private Function FindSortedStringProperty(ByVal key As String, ByRef NearestIndex As Integer) As Boolean
        Dim Min As Integer = 1
        If mSortDirection = ListSortDirection.Descending Then Min = -1
        Dim Lo As Integer = -1
        Dim Mid As Integer
        Dim Hi As Integer = Me.Count
        Dim Tmp As Integer = ((Hi - Lo) / 2)
        Dim Comp As Integer
        While Tmp > 0
            Mid = Lo + Tmp
            ' Only the first key.Length characters of each value are compared, both upper-cased,
            ' so the key ab matches AbC and ABD alike.
            Comp = UCase(key).CompareTo(Left(UCase(mSortedColumn.GetValue(Me(Mid)).ToString), key.Length))
            If Comp = 0 Then
                If Mid > 0 AndAlso UCase(key).CompareTo(Left(UCase(mSortedColumn.GetValue(Me(Mid - 1)).ToString), key.Length)) = 0 Then
                    Hi = Mid
                Else
                    NearestIndex = Mid
                    Return True
                End If
            ElseIf Comp = -Min Then
                Hi = Mid
            ElseIf Comp = Min Then
                Lo = Mid
            End If
            Tmp = ((Hi - Lo) / 2)
        End While
        NearestIndex = Mid
        Return False
    End Function
    ''' <summary>
    ''' Same range search as the string variant, but on whole values: key is converted through the
    ''' column's TypeConverter and compared late-bound with CompareTo. Text that the converter
    ''' rejects gives False with NearestIndex 0.
    ''' </summary>
    Private Function FindSortedNumericProperty(ByVal key As String, ByRef NearestIndex As Integer) As Boolean
        Dim o As Object
        Try
            o = mSortedColumn.Converter.ConvertFromString(key)
        Catch ex As Exception
            NearestIndex = 0
            Return False
        End Try
        Dim Min As Integer = 1
        If mSortDirection = ListSortDirection.Descending Then Min = -1
        Dim Lo As Integer = -1
        Dim Mid As Integer
        Dim Hi As Integer = Me.Count
        Dim Tmp As Integer = ((Hi - Lo) / 2)
        Dim Comp As Object
        While Tmp > 0
            Mid = Lo + Tmp
            Comp = o.CompareTo(mSortedColumn.GetValue(Me(Mid)))
            If Comp = 0 Then
                If Mid > 0 AndAlso o.CompareTo(mSortedColumn.GetValue(Me(Mid - 1))) = 0 Then
                    Hi = Mid
                Else
                    NearestIndex = Mid
                    Return True
                End If
            ElseIf Comp = -Min Then
                Hi = Mid
            ElseIf Comp = Min Then
                Lo = Mid
            End If
            Tmp = ((Hi - Lo) / 2)
        End While
        NearestIndex = Mid
        Return False
    End Function

#Region "Sort"
    ''' <summary>
    ''' Single-property comparer for IComparable values. Ascending, Nothing sorts first. Descending,
    ''' the operands are swapped and a Nothing y returns -1, so Nothing values go last, following
    ''' the usual rule that a value compares greater than Nothing.
    ''' </summary>
    Private Class Comparer
        Implements IComparer(Of T)
        Private _prop As PropertyDescriptor
        Private _direction As ListSortDirection
        Public Sub New(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
            _prop = prop
            _direction = direction
        End Sub
        Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
            Dim xValue As IComparable = CType(_prop.GetValue(x), IComparable)
            Dim yValue As IComparable = CType(_prop.GetValue(y), IComparable)
            If _direction = ListSortDirection.Ascending Then
                If xValue Is Nothing Then
                    If yValue Is Nothing Then
                        Return 0
                    Else
                        Return -1
                    End If
                Else
                    Return xValue.CompareTo(yValue)
                End If
            Else
                If yValue Is Nothing Then
                    If xValue Is Nothing Then
                        Return 0
                    Else
                        Return -1
                    End If
                Else
                    Return yValue.CompareTo(xValue)
                End If
            End If
        End Function
    End Class
    ''' <summary>
    ''' Multi-key comparer: keys are tried in collection order and the first non-zero result
    ''' decides, so later keys only break ties. Nothing is handled per key as in Comparer. With keys
    ''' City ascending and Name descending, two items in the same city fall through to Name, which
    ''' is compared y against x.
    ''' </summary>
    Private Class Comparer2
        Implements IComparer(Of T)
        Private mProps As ListSortDescriptionCollection
        Public Sub New(ByVal sorts As ListSortDescriptionCollection)
            mProps = sorts
        End Sub

        Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements System.Collections.Generic.IComparer(Of T).Compare
            Dim i As Integer
            Dim xValue As IComparable
            Dim yValue As IComparable
            Dim Result As Integer
            For i = 0 To mProps.Count - 1
                xValue = CType(mProps(i).PropertyDescriptor.GetValue(x), IComparable)
                yValue = CType(mProps(i).PropertyDescriptor.GetValue(y), IComparable)
                If mProps(i).SortDirection = ListSortDirection.Ascending Then
                    If xValue Is Nothing Then
                        If yValue Is Nothing Then
                            Result = 0
                        Else
                            Result = -1
                        End If
                    Else
                        Result = xValue.CompareTo(yValue)
                    End If
                    ' An Integer used in If converts to Boolean, so any non-zero result counts as
                    ' True and is returned.
                    If Result Then
                        Return Result
                    End If
                Else
                    If yValue Is Nothing Then
                        If xValue Is Nothing Then
                            Result = 0
                        Else
                            Result = -1
                        End If
                    Else
                        Result = yValue.CompareTo(xValue)
                    End If
                    If Result Then
                        Return Result
                    End If
                End If
            Next
            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Fallback for property types that are not IComparable. Only presence is ordered: Nothing
    ''' comes before values when ascending and after them when descending, and all non-Nothing
    ''' values compare equal. List.Sort is not stable, so the relative order of those values
    ''' afterwards is not guaranteed.
    ''' </summary>
    Private Class ComparerNothing
        Implements IComparer(Of T)
        Private _prop As PropertyDescriptor
        Private _direction As ListSortDirection
        Public Sub New(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
            _prop = prop
            _direction = direction
        End Sub
        Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
            Dim xValue As Object = _prop.GetValue(x)
            Dim yValue As Object = _prop.GetValue(y)
            If _direction = ListSortDirection.Ascending Then
                If xValue Is Nothing Then
                    If yValue Is Nothing Then
                        Return 0
                    Else
                        Return -1
                    End If
                Else
                    If yValue Is Nothing Then
                        Return 1
                    Else
                        Return 0
                    End If
                End If
            Else
                If yValue Is Nothing Then
                    If xValue Is Nothing Then
                        Return 0
                    Else
                        Return -1
                    End If
                Else
                    If xValue Is Nothing Then
                        Return 1
                    Else
                        Return 0
                    End If
                End If
            End If
        End Function
    End Class

    ''' <summary>
    ''' Once mSorts is set, every single-column request becomes a multi-key sort. Requesting the
    ''' same first column only changes its direction. A new column goes first, with the earlier keys
    ''' after it, duplicates skipped and at most three keys kept. With keys A, B, C, requesting B
    ''' gives B, A, C and requesting D gives D, A, B.
    ''' </summary>
    Protected Overrides Sub ApplySortCore(ByVal prop As System.ComponentModel.PropertyDescriptor, ByVal direction As System.ComponentModel.ListSortDirection)
        If Not mSorts Is Nothing Then
            If mSorts(0).PropertyDescriptor.Equals(prop) Then
                ' Changes the direction on the stored ListSortDescription itself, then reruns the
                ' whole collection.
                mSorts(0).SortDirection = direction
                ApplySort(mSorts)
            Else
                Dim l As New List(Of ListSortDescription)
                l.Add(New ListSortDescription(prop, direction))
                For Each c As ListSortDescription In mSorts
                    For Each m As ListSortDescription In l
                        If c.PropertyDescriptor.Equals(m.PropertyDescriptor) Then
                            GoTo nextprop
                        End If
                    Next
                    l.Add(c)
nextprop:
                    If l.Count = 3 Then Exit For
                Next
                ApplySort(New ListSortDescriptionCollection(l.ToArray))
            End If
        Else
            ' First sort on this list: one key, sorting Items in place. Items must be a List(Of
            ' T), or the cast throws.
            InitTimer(500, True)
            Try
                mStatusText = "Sorterer " & Me.Count & " " & GetPluralClassName() & "..."
                ' AndAlso binds tighter than OrElse. The typed Comparer is used for a Nullable
                ' whose argument is IComparable, or for any IComparable type; every other type
                ' gets ComparerNothing.
                If prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition Is GetType(Nullable(Of )) AndAlso GetType(IComparable).IsAssignableFrom(prop.PropertyType.GetGenericArguments(0)) OrElse GetType(System.IComparable).IsAssignableFrom(prop.PropertyType) Then
                    DirectCast(Me.Items, System.Collections.Generic.List(Of T)).Sort(New Comparer(prop, direction))
                Else
                    DirectCast(Me.Items, System.Collections.Generic.List(Of T)).Sort(New ComparerNothing(prop, direction))
                End If
            Catch ex As Exception
                DisposeTimer()
                Throw
            End Try
            DisposeTimer()
            mIsSorted = True
            mSortedColumn = prop
            mSortDirection = direction
            ' Recording the sort in mSorts makes every later ApplySortCore call take the multi-key
            ' branch above, which is the branch Fill and RemoveFilter use to re-sort.
            mSorts = New ListSortDescriptionCollection(New ListSortDescription() {New ListSortDescription(mSortedColumn, mSortDirection)})
            MyBase.FireListChanged(System.ComponentModel.ListChangedType.Reset, -1)
        End If
    End Sub

    Private mIsSorted As Boolean
    Private mSortedProperty As PropertyDescriptor
    Private mSortedColumn As PropertyDescriptor
    Private mSortDirection As ListSortDirection
    Private mSorts As ListSortDescriptionCollection

    Protected Overrides ReadOnly Property SortPropertyCore() As System.ComponentModel.PropertyDescriptor
        Get
            Return mSortedColumn
        End Get
    End Property
    Protected Overrides ReadOnly Property SortDirectionCore() As System.ComponentModel.ListSortDirection
        Get
            Return mSortDirection
        End Get
    End Property
    Protected Overrides Sub RemoveSortCore()
        MyBase.RemoveSortCore()
    End Sub
    Protected Overrides ReadOnly Property IsSortedCore() As Boolean
        Get
            Return mIsSorted
        End Get
    End Property
    Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Moves a queued item back into the list. Add goes through InsertItem, which rehooks the
    ''' item's events and marks the list changed. Index is a position in DeletedItems, which must
    ''' already exist, since mDeletedItems is used directly.
    ''' </summary>
    Public Sub UndeleteItem(ByVal Index As Integer)
        Dim X As T = mDeletedItems.Item(Index)
        mDeletedItems.RemoveAt(Index)
        Me.Add(X)
    End Sub
    ''' <summary>
    ''' Raises ItemDeleted before the removal, passing the caller's DoNotLog flag. It then calls the
    ''' base RemoveItem directly, so the override below does not run: there is no protection check,
    ''' no DeletedItems entry and no mOriginal update, and the item's handlers stay attached.
    ''' </summary>
    Public Overloads Sub DeleteItem(ByVal index As Integer, Optional ByVal DoNotLog As Boolean = False)
        RaiseEvent ItemDeleted(Me(index), New ItemDeletedEventArgs(DoNotLog))
        MyBase.RemoveItem(index)
        SetIsChanged(Me, New IsChangedChangedEventArgs(True))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
    End Sub
    ''' <summary>
    ''' A protected ObjectBase stops the removal with a WarningException before anything changes.
    ''' Otherwise the item's events are unhooked, it is queued for deletion, removed from both Items
    ''' and mOriginal, and the list is marked changed. Validity is rechecked, since the removed item
    ''' may have been the only invalid one.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim Item As T = Me(index)
        Dim SLO As ObjectBase = TryCast(CObj(Item), ObjectBase)
        If Not SLO Is Nothing Then
            If SLO.Protected Then
                Throw New System.ComponentModel.WarningException("Kan ikke slette beskyttet " & SLO.GetClassName)
            Else
                RemoveHandler SLO.IsChangedChanged, AddressOf SetIsChanged
                RemoveHandler SLO.IsValidChanged, AddressOf SetIsValid
            End If
        End If
        ' An item at mAddNewPos, when that is zero or more, is removed without being queued for
        ' deletion.
        If mAddNewPos < 0 OrElse mAddNewPos <> index Then DeletedItems.Add(Item)
        MyBase.RemoveItem(index)
        If Not mOriginal Is Nothing Then
            mOriginal.Remove(Item)
        End If
        RaiseEvent ItemDeleted(Item, New ItemDeletedEventArgs(False))
        SetIsChanged(Me, New IsChangedChangedEventArgs(True))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
    End Sub

    Public ReadOnly Property [SortDescriptions]() As ListSortDescriptionCollection Implements IBindingListView.SortDescriptions
        Get
            Return mSorts
        End Get
    End Property
    Public ReadOnly Property [SupportsAdvancedSorting]() As Boolean Implements IBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property [SupportsFiltering]() As Boolean Implements IBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Child lists create the new item with mParent as constructor argument and add it themselves;
    ''' lists without a parent use the base implementation.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim o As Object
        If mParent Is Nothing Then
            o = MyBase.AddNewCore()
        Else
            o = Activator.CreateInstance(GetType(T), mParent)
            Me.Add(CType(o, T))
        End If
        Return o
    End Function
    ''' <summary>
    ''' Adds through the list pass here; SetFilterInternal writes to Items directly and does not.
    ''' Each ObjectBase item's IsChangedChanged and IsValidChanged are forwarded to SetIsChanged and
    ''' SetIsValid. While the list is filtered, the item is also appended to mOriginal so it
    ''' survives RemoveFilter. Validity is updated from the item's current state, and the list is
    ''' marked changed.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        MyBase.InsertItem(index, item)
        If Not mOriginal Is Nothing Then mOriginal.Add(item)
        Dim O As ObjectBase = TryCast(CObj(item), ObjectBase)
        If Not O Is Nothing Then
            AddHandler O.IsChangedChanged, AddressOf SetIsChanged
            AddHandler O.IsValidChanged, AddressOf SetIsValid
            SetIsValid(Me, New IsValidChangedEventArgs(O.IsValid))
        End If
        SetIsChanged(Me, New IsChangedChangedEventArgs(True))
        If Me.RaiseListChangedEvents Then RaiseEvent NewAdded(Me, item)
    End Sub

    ''' <summary>
    ''' Deletes every item, filtered-out and queued ones too, from the database in one transaction
    ''' that the items' own deletes join (SqlManager): all rows go, or none. The list is not changed.
    ''' </summary>
    Public Sub DeleteAllOrNoneFromDb()
        Using Sql As New SqlManager(True)
            Dim All As IList = If(mOriginal, CType(Me.Items, IList))
            For Each Item As Object In All
                DirectCast(Item, ObjectBase).DeleteFromDb()
            Next
            For Each Item As Object In DeletedItems
                DirectCast(Item, ObjectBase).DeleteFromDb()
            Next
            ' Commit runs only after every delete has returned; an exception leaves the Using
            ' block, which disposes the SqlManager without committing.
            Sql.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Saves in three passes while the status dialog shows progress. Every changed item,
    ''' filtered-out ones included, accepts its own changes. Then each queued item is deleted, and
    ''' deletions that failed are put back into the list. An invalid list throws before anything is
    ''' written, and an unchanged list does nothing. Failed deletions do not stop the loop; their
    ''' messages are collected and thrown together as an ExceptionList after the list state is
    ''' restored.
    ''' </summary>
    Public Sub AcceptChanges() Implements IChangeTracking.AcceptChanges
        If Not IsValid Then
            Throw New System.ComponentModel.WarningException("Listen er ikke OK")
        Else
            If mIsChanged Then
                Dim Orginals As IList
                If Not mOriginal Is Nothing Then
                    Orginals = mOriginal
                Else
                    Orginals = Me.Items
                End If
                ' Cleared first, so the IsChangedChanged(False) that items raise while saving
                ' themselves returns early in SetIsChanged instead of rescanning the list for each
                ' item.
                mIsChanged = False
                Dim OldRaiseEvent As Boolean = Me.RaiseListChangedEvents
                Dim ErrList As New List(Of String)
                Me.RaiseListChangedEvents = False
                InitTimer(2000, False)
                Try
                    mStatusText = "Lagrer nr. "
                    mTotal = Orginals.Count
                    For mCounter = 0 To Orginals.Count - 1
                        If DirectCast(Orginals(mCounter), IChangeTracking).IsChanged Then
                            DirectCast(Orginals(mCounter), IChangeTracking).AcceptChanges()
                        End If
                    Next
                    mStatusText = "Sletter nr. "
                    mTotal = Me.DeletedItems.Count
                    Dim ListToUndelete As New List(Of Integer)
                    For mCounter = 0 To Me.DeletedItems.Count - 1
                        Try
                            DirectCast(Me.DeletedItems(mCounter), IObjectBase).Delete()
                        Catch ex As Exception
                            ErrList.Add(ex.Message)
                            ListToUndelete.Add(mCounter)
                        End Try
                    Next
                    mStatusText = "Gjenoppretter nr. "
                    mTotal = ListToUndelete.Count
                    ' Undone in descending index order, so removing one entry from DeletedItems
                    ' does not shift the lower indexes still to be processed. Failures at 1 and 3
                    ' restore 3 first, then 1.
                    ListToUndelete.Reverse()
                    For mCounter = 0 To ListToUndelete.Count - 1
                        UndeleteItem(ListToUndelete.Item(mCounter))
                    Next
                Catch ex As Exception
                    ' A failed save marks the list changed again, since some items may be unsaved.
                    mIsChanged = True
                    DisposeTimer()
                    Throw
                End Try
                DisposeTimer()
                ' Anything still queued was deleted successfully; restored items already left the
                ' queue in UndeleteItem.
                DeletedItems.Clear()
                Me.RaiseListChangedEvents = OldRaiseEvent
                ' Forcing True makes SetIsChanged(False) run CheckChanged, which recomputes the
                ' flag from the items and raises IsChangedChanged(False) only if no item is still
                ' changed.
                mIsChanged = True
                SetIsChanged(Me, New IsChangedChangedEventArgs(False))
                ResetBindings()
                If ErrList.Count > 0 Then
                    Throw New ExceptionList("Feil ved sletting", ErrList)
                End If
            End If
        End If
    End Sub
    Private mIsChanged As Boolean
    Private mIsValid As Boolean = True
    Public ReadOnly Property IsChanged() As Boolean Implements IChangeTracking.IsChanged
        Get
            Return mIsChanged
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return mIsValid
        End Get
    End Property
    ''' <summary>
    ''' Recomputes mIsChanged. Any queued deletion counts as a change; otherwise the scan covers the
    ''' full set (mOriginal when filtered) and stops at the first changed item. Items must implement
    ''' IChangeTracking, since each is converted to it.
    ''' </summary>
    Protected Sub CheckChanged()
        mIsChanged = False
        If DeletedItems.Count > 0 Then
            mIsChanged = True
            Return
        End If
        Dim I As Integer
        Dim O As System.ComponentModel.IChangeTracking
        Dim V As IList
        If Not mOriginal Is Nothing Then
            V = mOriginal
        Else
            V = Me.Items
        End If
        For I = 0 To V.Count - 1
            O = V(I)
            If O.IsChanged Then
                mIsChanged = True
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Recomputes mIsValid over the full set, filtered-out items included, and stops at the first
    ''' invalid item; an empty list is valid.
    ''' </summary>
    Protected Sub CheckValid()
        mIsValid = True
        Dim I As Integer
        Dim O As IObjectBase
        Dim V As IList
        If Not mOriginal Is Nothing Then
            V = mOriginal
        Else
            V = Me.Items
        End If
        For I = 0 To V.Count - 1
            O = V(I)
            If Not O.IsValid Then
                mIsValid = False
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Handles items' IsChangedChanged and is also called internally. Becoming changed is cheap,
    ''' since one changed item makes the list changed. Becoming unchanged needs a rescan, because
    ''' other items or queued deletions may still be changed. The list event fires only on a real
    ''' transition: with two changed items, the first one reporting unchanged causes a rescan that
    ''' finds the second, and nothing is raised.
    ''' </summary>
    Protected Sub SetIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        If e.NewState Then
            If Not mIsChanged Then
                mIsChanged = True
                RaiseEvent IsChangedChanged(Me, New IsChangedChangedEventArgs(True))
            End If
        Else
            If Not mIsChanged Then Return
            CheckChanged()
            If Not mIsChanged Then
                RaiseEvent IsChangedChanged(Me, New IsChangedChangedEventArgs(False))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirror of SetIsChanged for validity: one invalid item makes the list invalid at once, while
    ''' a report of valid rescans all items and raises IsValidChanged(True) only if none is invalid
    ''' any longer.
    ''' </summary>
    Protected Sub SetIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        If Not e.NewState Then
            If Not mIsValid Then Return
            mIsValid = False
            RaiseEvent IsValidChanged(Me, New IsValidChangedEventArgs(False))
        Else
            If mIsValid Then Return
            CheckValid()
            If mIsValid Then
                RaiseEvent IsValidChanged(Me, New IsValidChangedEventArgs(True))
            End If
        End If
    End Sub
    ''' <summary>
    ''' The IBindingListView string filter is not used: reading it gives an empty string and
    ''' assigned text is ignored. Filtering goes through SetFilter and RemoveFilter with
    ''' FilterExpression objects.
    ''' </summary>
    Public Property [Filter]() As String Implements IBindingListView.Filter
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    Private mCurrentFilters As List(Of FilterExpression)
    ''' <summary>
    ''' Every expression applied since the last full RemoveFilter, in order; Fill applies them again
    ''' after each load.
    ''' </summary>
    Public ReadOnly Property CurrentFilters() As List(Of FilterExpression)
        Get
            If mCurrentFilters Is Nothing Then
                mCurrentFilters = New List(Of FilterExpression)
            End If
            Return mCurrentFilters
        End Get
    End Property
    ''' <summary>
    ''' Appends the expressions to CurrentFilters and filters the currently visible items with only
    ''' the new ones, so each call narrows the list further. An empty array changes nothing and
    ''' raises no event.
    ''' </summary>
    Public Sub SetFilter(ByVal Expression As FilterExpression())
        If Expression.Length = 0 Then Return
        Me.CurrentFilters.AddRange(Expression)
        SetFilterInternal(Expression)
        RaiseEvent IsFilteredChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds Items from the visible items that pass the rules. It writes to Items directly, so
    ''' no InsertItem or RemoveItem logic runs and nothing is queued for deletion. On the first
    ''' filter, the visible items are first copied into mOriginal as the full set. Rules combine
    ''' strictly left to right with no precedence, each using its own Operation from the second rule
    ''' on: rules A, B with Or and C with And give (A Or B) And C.
    ''' </summary>
    Private Sub SetFilterInternal(ByVal filters As FilterExpression())
        If filters.Length = 0 Then Return
        InitTimer(1000, False)
        Try
            mStatusText = "Filtrerer nr. "
            Dim FilterRules As New List(Of FilterRule(Of T))
            For Each Filter As FilterExpression In filters
                FilterRules.Add(New FilterRule(Of T)(Filter))
            Next
            Dim TmpList As New List(Of T)(Me.Items)
            If mOriginal Is Nothing Then mOriginal = New List(Of T)(Me.Items)
            Dim OldRaiseEvents As Boolean = Me.RaiseListChangedEvents
            Dim Valid As Boolean
            Dim J As Integer
            Me.RaiseListChangedEvents = False
            Me.Items.Clear()
            mTotal = TmpList.Count
            For mCounter = 0 To TmpList.Count - 1
                Valid = FilterRules(0).Valid(TmpList(mCounter))
                For J = 1 To FilterRules.Count - 1
                    If FilterRules(J).Operation = FilterOperation.Or Then
                        Valid = Valid Or FilterRules(J).Valid(TmpList(mCounter))
                    Else
                        Valid = Valid And FilterRules(J).Valid(TmpList(mCounter))
                    End If
                Next
                If Valid Then Me.Items.Add(TmpList(mCounter))
            Next
            DisposeTimer()
            Me.RaiseListChangedEvents = OldRaiseEvents
            Me.ResetBindings()
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Drops the given expressions, and becomes a full RemoveFilter when none remain. Otherwise
    ''' Items is refilled from mOriginal, the remaining filters are applied again from scratch, and
    ''' the sort is redone. The re-sort is needed because mOriginal keeps the order from when
    ''' filtering began, with later additions appended. Nothing happens when the list is not
    ''' filtered, and IsFilteredChanged is raised only if the list stops being filtered.
    ''' </summary>
    Public Sub RemoveFilter(ByVal Filters As FilterExpression())
        Dim OldRaiseEvents As Boolean
        If Not mOriginal Is Nothing Then
            For Each Filter As FilterExpression In Filters
                If CurrentFilters.Contains(Filter) Then
                    CurrentFilters.Remove(Filter)
                End If
            Next
            If CurrentFilters.Count = 0 Then
                RemoveFilter()
                Return
            End If
            OldRaiseEvents = Me.RaiseListChangedEvents
            Me.RaiseListChangedEvents = False
            Me.Items.Clear()
            DirectCast(Me.Items, System.Collections.Generic.List(Of T)).AddRange(mOriginal)
            ' mOriginal is already set, so SetFilterInternal keeps it as the full set instead of
            ' copying the refilled Items.
            SetFilterInternal(Me.CurrentFilters.ToArray)
            Me.RaiseListChangedEvents = OldRaiseEvents
            If Not Me.mSortedColumn Is Nothing Then
                Me.ApplySortCore(Me.mSortedColumn, Me.mSortDirection)
            Else
                ResetBindings()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Restores every item from mOriginal, ends filtering and forgets all CurrentFilters, then
    ''' re-sorts or resets the bindings. Does nothing when the list is not filtered.
    ''' </summary>
    Public Sub RemoveFilter() Implements IBindingListView.RemoveFilter
        Dim OldRaiseEvents As Boolean
        If Not mOriginal Is Nothing Then
            OldRaiseEvents = Me.RaiseListChangedEvents
            Me.RaiseListChangedEvents = False
            Me.Items.Clear()
            DirectCast(Me.Items, System.Collections.Generic.List(Of T)).AddRange(mOriginal)
            mOriginal = Nothing
            Me.CurrentFilters.Clear()
            RaiseEvent IsFilteredChanged(Me, New EventArgs)
            Me.RaiseListChangedEvents = OldRaiseEvents
            If Not Me.mSortedColumn Is Nothing Then
                Me.ApplySortCore(Me.mSortedColumn, Me.mSortDirection)
            Else
                ResetBindings()
            End If
        End If
    End Sub
    Public ReadOnly Property IsFiltered() As Boolean Implements iFiltered.IsFiltered
        Get
            If mOriginal Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Overloads Sub ApplySort(ByVal prop As ComponentModel.PropertyDescriptor, ByVal direction As ComponentModel.ListSortDirection)
        ApplySortCore(prop, direction)
    End Sub
    Protected Overrides ReadOnly Property SupportsChangeNotificationCore() As Boolean
        Get
            Return MyBase.SupportsChangeNotificationCore
        End Get
    End Property

    ''' <summary>
    ''' Sorts the visible Items by the given keys in order and records them. sorts(0) becomes
    ''' SortProperty and SortDirection, so the collection must hold at least one entry. mOriginal is
    ''' not reordered; RemoveFilter re-sorts after restoring it.
    ''' </summary>
    Public Overloads Sub ApplySort(ByVal sorts As ListSortDescriptionCollection) Implements IBindingListView.ApplySort
        InitTimer(500, True)
        Try
            mStatusText = "Sorterer " & Me.Count & " " & GetPluralClassName() & "..."
            DirectCast(Me.Items, System.Collections.Generic.List(Of T)).Sort(New Comparer2(sorts))
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
        DisposeTimer()
        mIsSorted = True
        mSorts = sorts
        mSortedColumn = sorts(0).PropertyDescriptor
        mSortDirection = sorts(0).SortDirection
        MyBase.FireListChanged(System.ComponentModel.ListChangedType.Reset, -1)
    End Sub

    ''' <summary>
    ''' A sort key given by property name, which GetSortedList later looks up in the list's item
    ''' properties.
    ''' </summary>
    Public Class SmartListSortDescriptor
        Public Sub New(ByVal prop As String, ByVal SortDirection As ComponentModel.ListSortDirection)
            mProp = prop
            mSortDirection = SortDirection
        End Sub
        Private mProp As String
        Public Property Prop() As String
            Get
                Return mProp
            End Get
            Set(ByVal value As String)
                mProp = value
            End Set
        End Property
        Private mSortDirection As ComponentModel.ListSortDirection
        Public Property SortDirection() As ComponentModel.ListSortDirection
            Get
                Return mSortDirection
            End Get
            Set(ByVal value As ComponentModel.ListSortDirection)
                mSortDirection = value
            End Set
        End Property
    End Class
    Public Class SmartListFilterDescriptor

    End Class
    ''' <summary>
    ''' Returns a sorted copy without touching the list's own order. Passing Nothing returns the
    ''' internal List(Of T) itself rather than a copy. Names are looked up case-insensitively in
    ''' GetItemProperties, so dotted names from SpecificItemProperties work when it is set; names
    ''' not found are skipped.
    ''' </summary>
    Public Function GetSortedList(ByVal ParamArray sorts As SmartListSortDescriptor()) As List(Of T)
        Dim Tmp As List(Of T) = DirectCast(Me.Items, System.Collections.Generic.List(Of T))
        If sorts Is Nothing Then Return Tmp
        Tmp = Tmp.GetRange(0, Tmp.Count)
        InitTimer(500, True)
        Try
            mStatusText = "Sorterer " & Me.Count & " " & GetPluralClassName() & "..."
            Dim P As PropertyDescriptor
            Dim PL As New List(Of ListSortDescription)
            For Each S As SmartListSortDescriptor In sorts
                P = GetItemProperties(Nothing).Find(S.Prop, True)
                If Not P Is Nothing Then PL.Add(New ListSortDescription(P, S.SortDirection))
            Next
            Tmp.Sort(New Comparer2(New ListSortDescriptionCollection(PL.ToArray)))
        Catch ex As Exception
            DisposeTimer()
            Throw
        End Try
        DisposeTimer()
        Return Tmp
    End Function

    ''' <summary>
    ''' Unhooks item events from the full set, filtered-out items included, before the base clear.
    ''' Dropping mOriginal ends filtering, but CurrentFilters are kept, which is what lets Fill
    ''' apply them again. Queued deletions are discarded and both flags recomputed, so an emptied
    ''' list is unchanged and valid.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        Dim Orginals As IList
        Dim O As ObjectBase
        If Not mOriginal Is Nothing Then
            Orginals = mOriginal
        Else
            Orginals = Me.Items
        End If
        Dim I As Integer
        For I = 0 To Orginals.Count - 1
            O = TryCast(Orginals(I), ObjectBase)
            If Not O Is Nothing Then
                RemoveHandler O.IsChangedChanged, AddressOf SetIsChanged
                RemoveHandler O.IsValidChanged, AddressOf SetIsValid
            End If
        Next
        MyBase.ClearItems()
        mOriginal = Nothing
        If Not mDeletedItems Is Nothing Then
            mDeletedItems.Clear()
        End If
        SetIsChanged(Me, New IsChangedChangedEventArgs(False))
        SetIsValid(Me, New IsValidChangedEventArgs(True))
    End Sub
    ''' <summary>
    ''' Queues every visible item for deletion at the next AcceptChanges. EndNew is called for the
    ''' row at mAddNewPos first, ahead of RemoveItem, which checks mAddNewPos when deciding whether
    ''' to queue an item. Removal runs from the end so the remaining indexes stay valid. A protected
    ''' item throws partway through, and the items after it have already been removed.
    ''' </summary>
    Public Sub MarkItemsDeleted()
        EndNew(mAddNewPos)
        For I As Integer = Me.Count - 1 To 0 Step -1
            RemoveAt(I)
        Next
    End Sub
    Private mSpecificPropertyDescriptorCollection As PropertyDescriptorCollection
    Private mSpecificItemProperties As String
    ''' <summary>
    ''' Comma-separated property paths, with dots for nested properties, such as Customer.Name,Date;
    ''' when set, they replace the full property list in GetItemProperties. Setting the paths drops
    ''' the cached descriptors, so they are rebuilt on next use.
    ''' </summary>
    Public Property SpecificItemProperties() As String
        Get
            Return mSpecificItemProperties
        End Get
        Set(ByVal value As String)
            mSpecificItemProperties = value
            mSpecificPropertyDescriptorCollection = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Builds one descriptor per path, in the order given. For Customer.Name, Customer is found on
    ''' T and Name on Customer's property type, and Name is wrapped in a MyPropertyDescriptor with
    ''' Customer as its parent; longer paths repeat this for each segment. Names match
    ''' case-insensitively, and within one build the property lists of intermediate types are cached
    ''' by property name.
    ''' </summary>
    Private Function GetSpecificItemProperties() As PropertyDescriptorCollection
        If Not mSpecificPropertyDescriptorCollection Is Nothing Then Return mSpecificPropertyDescriptorCollection
        mSpecificPropertyDescriptorCollection = New PropertyDescriptorCollection(Nothing)
        Dim Subs As New Dictionary(Of String, PropertyDescriptorCollection)
        Dim TypeProps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim P As PropertyDescriptor
        Dim Prop As String
        Dim Chain() As String
        Dim I As Integer
        For Each Prop In mSpecificItemProperties.Split(","c)
            Chain = Prop.Split("."c)
            P = TypeProps.Find(Chain(0), True)
            For I = 1 To Chain.Length - 1
                If Not Subs.ContainsKey(P.Name) Then
                    Subs.Add(P.Name, TypeDescriptor.GetProperties(P.PropertyType))
                End If
                P = New MyPropertyDescriptor(Subs(P.Name).Find(Chain(I), True), P, False)
            Next
            mSpecificPropertyDescriptorCollection.Add(P)
        Next
        Return mSpecificPropertyDescriptorCollection
    End Function
    ''' <summary>
    ''' Without accessors, returns the SpecificItemProperties descriptors when set, or else the
    ''' properties of T. With accessors, returns the properties of the item type of the last
    ''' accessor's list. Results are cached per type in a Shared dictionary under a lock, so every
    ''' SmartList of the same T shares them and each type is built once.
    ''' </summary>
    Public Function GetItemProperties(ByVal listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
        Dim Type As Type
        If listAccessors Is Nothing OrElse listAccessors.Length = 0 Then
            If Not String.IsNullOrEmpty(mSpecificItemProperties) Then
                Return GetSpecificItemProperties()
            End If
            Type = GetType(T)
        Else
            Type = listAccessors(listAccessors.Length - 1).PropertyType
            Type = ListBindingHelper.GetListItemType(Type)
        End If
        SyncLock mPropertiesLock
            If mItemTypeProperties2.ContainsKey(Type) Then
                Return mItemTypeProperties2(Type)
            Else
                Dim Tmp As New PropertyDescriptorCollection(Nothing)
                Dim Att As ALTALIOAttribute
                Dim PAtt As ALTALIOAttribute
                For Each PD As PropertyDescriptor In TypeDescriptor.GetProperties(Type)
                    Att = PD.Attributes(GetType(ALTALIOAttribute))
                    ' Properties marked ALTALIOObject are listed themselves and also flattened
                    ' into their child properties.
                    If Not Att Is Nothing AndAlso Att.PropertyType = PropertyType.ALTALIOObject Then
                        Tmp.Add(PD)
                        For Each SubPD As PropertyDescriptor In PD.GetChildProperties
                            PAtt = SubPD.Attributes(GetType(ALTALIOAttribute))
                            If Not PAtt Is Nothing Then
                                ' Child Identity properties get False as the last argument unless
                                ' the parent attribute is Readonly; all other children get True.
                                If PAtt.PropertyType = PropertyType.Identity AndAlso Not Att.Readonly Then
                                    Tmp.Add(New MyPropertyDescriptor(SubPD, PD, False))
                                Else
                                    Tmp.Add(New MyPropertyDescriptor(SubPD, PD, True))
                                End If
                                ' Nested ALTALIOObject children are expanded further, except when
                                ' the child's type is T itself.
                                If PAtt.PropertyType = PropertyType.ALTALIOObject AndAlso SubPD.PropertyType IsNot GetType(T) Then
                                    AddItemProperties(Tmp, New MyPropertyDescriptor(SubPD, PD, True))
                                End If
                            Else
                                Tmp.Add(New MyPropertyDescriptor(SubPD, PD, True))
                            End If
                        Next
                    Else
                        Tmp.Add(PD)
                    End If
                Next
                mItemTypeProperties2.Add(Type, Tmp)
                Return Tmp
            End If
        End SyncLock

    End Function

    ''' <summary>
    ''' The item properties of the list itself (no accessors), as callers that sort by a property name ask for them.
    ''' </summary>
    Public Function GetItemProperties() As PropertyDescriptorCollection
        Return GetItemProperties(Nothing)
    End Function

    ''' <summary>
    ''' The ids of the items, comma separated, for a filter such as "ID in (...)".
    ''' </summary>
    Public Function GetIdString() As String
        ' Items with ID 3 and 17 give 3,17. ID is read late-bound, so each item needs an ID member
        ' that converts to Integer.
        Return String.Join(",", Me.Select(Function(item) CType(CObj(item).ID, Integer).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Recursively adds the children of Component, each wrapped with Component as parent. Add
    ''' returns the new index, which is used to fetch the wrapper just added as the parent for the
    ''' next level. Recursion skips children whose type equals Component.ComponentType.
    ''' </summary>
    Private Sub AddItemProperties(ByVal PropertyCollection As PropertyDescriptorCollection, ByVal Component As PropertyDescriptor)
        Dim Att As ALTALIOAttribute
        For Each SubPD As PropertyDescriptor In Component.GetChildProperties
            Att = SubPD.Attributes(GetType(ALTALIOAttribute))
            If Not Att Is Nothing AndAlso Att.PropertyType = PropertyType.ALTALIOObject AndAlso SubPD.PropertyType IsNot Component.ComponentType Then
                AddItemProperties(PropertyCollection, PropertyCollection(PropertyCollection.Add(New MyPropertyDescriptor(SubPD, Component, True))))
            Else
                PropertyCollection.Add(New MyPropertyDescriptor(SubPD, Component, True))
            End If
        Next
    End Sub
    Public Function GetListName(ByVal listAccessors() As System.ComponentModel.PropertyDescriptor) As String Implements System.ComponentModel.ITypedList.GetListName
        Return String.Empty
    End Function

    Private mALTALIOClassAttribute As ALTALIOClassAttribute
    Public Function GetDefaultProperties() As String
        ' Without the attribute, an empty ALTALIOClassAttribute is cached, so the lookup runs only
        ' once. GetDefaultSort shares this cache.
        If mALTALIOClassAttribute Is Nothing Then
            Dim Atts() As ALTALIOClassAttribute = GetType(T).GetCustomAttributes(GetType(ALTALIOClassAttribute), False)
            If Atts.Length > 0 Then
                mALTALIOClassAttribute = Atts(0)
            Else
                mALTALIOClassAttribute = New ALTALIOClassAttribute("", "")
            End If
        End If
        Return mALTALIOClassAttribute.DefaultColumns
    End Function
    Public Function GetDefaultSort() As String
        If mALTALIOClassAttribute Is Nothing Then
            Dim Atts() As ALTALIOClassAttribute = GetType(T).GetCustomAttributes(GetType(ALTALIOClassAttribute), False)
            If Atts.Length > 0 Then
                mALTALIOClassAttribute = Atts(0)
            Else
                mALTALIOClassAttribute = New ALTALIOClassAttribute("", "")
            End If
        End If
        Return mALTALIOClassAttribute.DefaultSort
    End Function

    Private mEditableLists As Dictionary(Of String, Integer)
    Public Property EditableLists() As Dictionary(Of String, Integer)
        Get
            Return mEditableLists
        End Get
        Set(ByVal value As Dictionary(Of String, Integer))
            mEditableLists = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the visible items' text with a comma and a space: items whose text is a, b and c give
    ''' a, b, c. An empty list gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.Count = 0 Then Return String.Empty
        Dim Result As String
        Result = Me.Items(0).ToString()
        For I As Integer = 1 To Me.Count - 1
            Result &= ", " & Me.Items(I).ToString()
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Shared per closed generic type, so the descriptor cache and its lock serve all lists of the
    ''' same T; the lock serialises building and reading the cache.
    ''' </summary>
    Private Shared mPropertiesLock As New Object
    Private Shared mItemTypeProperties2 As New Dictionary(Of Type, PropertyDescriptorCollection)
#Region " GetList "
    ''' <summary>
    ''' Static loaders found on T by the constructor. They are Nothing when T has no matching
    ''' GetList, in which case Fill creates and fills items one at a time.
    ''' </summary>
    Private Shared mGetListMethod As GetList
    Private Shared mGetListParentMethod As GetListParent
    ''' <summary>
    ''' Signatures that a public Shared GetList on T must match for CreateDelegate to bind it.
    ''' </summary>
    Private Delegate Function GetList(ByVal Filter As String) As List(Of T)
    Private Delegate Function GetListParent(ByVal Parent As ObjectBase) As List(Of T)
#End Region
End Class
