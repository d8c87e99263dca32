' Declares the contracts between data objects and their lists. IObjectBase gives a data object its
' state, ID, validity, the Fill that reads it from a SqlDataReader, Save, Clear and Delete, and
' five events around them. IChild is the Fill for rows loaded under a parent. iSmartList and
' iFiltered give the events and the flag a list exposes, whatever its item type. Handlers for
' IObjectBase events take EventHandler(Of ...) arguments, while those of the list interfaces are
' declared with their own sender and e signature.
Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' What SmartList and the business objects need of a data object: its state, validity, loading,
''' saving, clearing and deleting, and the lifetime events. ObjectBase implements it.
''' </summary>
Public Interface IObjectBase
    ''' <summary>
    ''' Added, Modified, Unchanged and Deleted are the states ObjectBase sets; the other names are
    ''' the same four states under the names the business classes use.
    ''' </summary>
    Enum ObjectStateEnum
        ''' <summary>
        ''' The four real values are 0 to 3, and every name below equals one of them. A test against
        ''' Dirty is therefore a test against Modified, and ToString of a state may show any of the
        ''' names sharing its value.
        ''' </summary>
        Unchanged = 0
        Added = 1
        Modified = 2
        Deleted = 3
        ''' <summary>
        ''' Created through ObjectCreated all equal Added, 1.
        ''' </summary>
        Created = Added
        [Default] = Added
        Initial = Added
        Inserted = Added
        IsNew = Added
        [New] = Added
        NewCopy = Added
        NewOrChanged = Added
        ObjectCreated = Added
        ''' <summary>
        ''' DeletedNew equals Deleted, 3, and so cannot be told apart from it.
        ''' </summary>
        DeletedNew = Deleted
        ''' <summary>
        ''' From here to vsModified, all names equal Modified, 2, Saving included.
        ''' </summary>
        _modified = Modified
        Change = Modified
        Changed = Modified
        ChangedObject = Modified
        ChangedProperty = Modified
        ChangedState = Modified
        ChildChanged = Modified
        ChildHasChanged = Modified
        csChanged = Modified
        DataChanged = Modified
        Dirty = Modified
        DirtyMe = Modified
        Edit = Modified
        Endret = Modified
        HasChanged = Modified
        IsChanged = Modified
        IsDirty = Modified
        LoadedChanged = Modified
        ModifiedObject = Modified
        ObjectChanged = Modified
        objectIsModified = Modified
        ObjectModified = Modified
        OChanged = Modified
        oDirty = Modified
        osDirty = Modified
        Saving = Modified
        State_Changed = Modified
        stateChanged = Modified
        StateDirty = Modified
        Update = Modified
        Updated = Modified
        UpdatedAtChild = Modified
        UpdatedState = Modified
        UpdateMe = Modified
        vsModified = Modified
        ''' <summary>
        ''' From here to the end, all names equal Unchanged, 0, among them None, Undefined, NotSaved
        ''' and stateNotLoaded. An enum field that is never assigned also reads 0, so these names
        ''' can't mark an object as not loaded or not saved.
        ''' </summary>
        Active = Unchanged
        Alive = Unchanged
        AllreadyExits = Unchanged
        Clean = Unchanged
        csLoaded = Unchanged
        DataUnchanged = Unchanged
        Display = Unchanged
        EditedNotEdited = Unchanged
        exist = Unchanged
        Existing = Unchanged
        ExistingNotChangedObject = Unchanged
        ExistingObject = Unchanged
        ExistingState = Unchanged
        existNotFetched = Unchanged
        Exists = Unchanged
        exsist = Unchanged
        Fetched = Unchanged
        Found = Unchanged
        IdleSate = Unchanged
        IsClean = Unchanged
        IsFetched = Unchanged
        IsLoaded = Unchanged
        IsUnchanged = Unchanged
        IsUntouched = Unchanged
        lesObjekt = Unchanged
        LoadComplete = Unchanged
        Loaded = Unchanged
        LoadedState = Unchanged
        LoadingCompleted = Unchanged
        LoadingOrLoaded = Unchanged
        LoadingSucces = Unchanged
        NoChange = Unchanged
        None = Unchanged
        Normal = Unchanged
        NotChanged = Unchanged
        NotDirty = Unchanged
        [Nothing] = Unchanged
        NotNew = Unchanged
        NotSaved = Unchanged
        NoUpdate = Unchanged
        objectIsClean = Unchanged
        ObjectOK = Unchanged
        ObjectStable = Unchanged
        OK = Unchanged
        Old = Unchanged
        Original = Unchanged
        OSavedClean = Unchanged
        osClean = Unchanged
        osLoaded = Unchanged
        osPersistent = Unchanged
        osUnchanged = Unchanged
        oUnchanged = Unchanged
        [Partial] = Unchanged
        Persisted = Unchanged
        PersistentObject = Unchanged
        Read = Unchanged
        Saved = Unchanged
        SavedNotFetched = Unchanged
        Stable = Unchanged
        State_Exists = Unchanged
        State_Original = Unchanged
        State_Unchanged = Unchanged
        StateClean = Unchanged
        stateLoaded = Unchanged
        stateNotLoaded = Unchanged
        stateUnchanged = Unchanged
        Undefined = Unchanged
        UnPersistentObject = Unchanged
        Untouched = Unchanged
        Valid = Unchanged
        View = Unchanged
        vsUnchanged = Unchanged
    End Enum
    Event IsValidChanged As EventHandler(Of IsValidChangedEventArgs)
    Event Cleared As EventHandler(Of ClearedEventArgs)
    Event Clearing As EventHandler(Of ClearingEventArgs)
    Event Saved As EventHandler(Of SavedEventArgs)
    Event IdChanged As EventHandler(Of IdChangedEventArgs)
    ReadOnly Property IsValid As Boolean
    ReadOnly Property ObjectState As ObjectStateEnum
    Property ID As Integer
    Sub Save()
    Sub Clear()
    Sub Delete()
    ''' <summary>
    ''' The reader is passed ByRef, so an implementation may replace the caller's variable, not only
    ''' read from it.
    ''' </summary>
    Function Fill(ByRef reader As SqlDataReader, filter As String) As Boolean
    Function GetClassName() As String
End Interface

''' <summary>
''' A row object that is loaded for a parent object, one row per Fill call, as SmartList.Fill(Parent) does.
''' </summary>
Public Interface IChild
    ''' <summary>
    ''' The parent is typed as IObjectBase, so any data object can serve as the parent of a child
    ''' row.
    ''' </summary>
    Function Fill(ByRef reader As SqlDataReader, parent As IObjectBase) As Boolean
End Interface

''' <summary>
''' The change, validity and deletion events of a SmartList, whatever its item type.
''' </summary>
Public Interface iSmartList
    Event IsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
    Event IsChangedChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
    Event ItemDeleted(ByVal sender As Object, ByVal e As ItemDeletedEventArgs)
End Interface

''' <summary>
''' A list that can be narrowed by a filter.
''' </summary>
Public Interface iFiltered
    Event IsFilteredChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Paired with IsFilteredChanged, whose plain EventArgs carry no value, so a handler reads
    ''' IsFiltered itself.
    ''' </summary>
    ReadOnly Property IsFiltered As Boolean
End Interface
