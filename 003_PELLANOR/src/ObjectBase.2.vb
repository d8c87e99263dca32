Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' Abstract data object base, implementing some common data object functions
''' Also implements the IObjectBase interface.
''' </summary>
''' <remarks>
''' ObjectBase is the abstract base for all Data logic objects in this framework. It implements a lot of common
''' functions and fields, and enforces a fairly libeal pattern for all deriving classes. It implements event based
''' lifetime notifications, property change event notifications, and also implements IChangeTracking, enabling
''' manual control of change logic. If you want to inherit from BusinessBase, you will need to implement 
''' a metric tonne of functions.<br />
''' <b>Data fetching through stored procedures</b> is highly encouraged, and very litle effort should be spent on
''' <code>Insert</code> and <code>Delete</code> overrides. Preferable <code>Save</code> implementations will call
''' stored procedures. Stored procedures must be cleared to not overwrite fields than are not touched by the class
''' code (ie, set to null if no value is present).
''' </remarks>
''' <since>1.0</since>
Public MustInherit Class ObjectBase
    Implements IObjectBase, INotifyPropertyChanged, IChangeTracking
    ''' <exclude/>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event IsValidChanged As EventHandler(Of IsValidChangedEventArgs)
    Public Event Cleared As EventHandler(Of ClearedEventArgs)
    Public Event Clearing As EventHandler(Of ClearingEventArgs)
    Public Event Saved As EventHandler(Of SavedEventArgs)
    Public Event IdChanged As EventHandler(Of IdChangedEventArgs)
    Public Event IsChangedChanged As EventHandler(Of IsChangedChangedEventArgs)

    Private mIsChanged As Boolean
    Protected mIsValid As Boolean
    Private mIsClearing As Boolean

    Protected mRowVersion As Object
    Protected mID As Integer
    Protected mSqlId As String

    Private mRaiseOnPropertyChanged As Boolean = True
    Private mDenyCreate As Boolean

    Private mProtected As Boolean
    Protected mObjectState As IObjectBase.ObjectStateEnum

    Private mSqlConnection As New SqlClient.SqlConnection(Database.CurrentDatabase)
    Private Shared mTransaction As SqlClient.SqlTransaction
    Private mClassName As String

    ''' <summary>
    ''' Initializes fields and enumerations, and make them ready to run.
    ''' </summary>
    ''' <remarks>
    ''' Overrideable method called by <code>Init</code> when a object is created.
    ''' This is the place where all fields should be initialized. Constant and last
    ''' modified values should be initialized, and in old code, this method is named Create().
    ''' </remarks>
    ''' <see cref="Init"/>
    ''' <seealso cref="ClearMe"/>
    ''' <since>1.0</since>
    Protected MustOverride Sub InitMe()
    ''' <summary>
    ''' Clear any fields, frees semi-persitant resources.
    ''' </summary>
    ''' <remarks>
    ''' Overrideable method, called after an object have been deleted in the system, or it
    ''' have been attempted fetched without finding the Specified ID or filter expresion.
    ''' This method should NOT return en row versionhash, neither remove registered observers,
    ''' Dead should continue being Dead unless something in this class brings it back to life.
    ''' This is the only record besides the constructor that is allowed to return to the state
    ''' of Unverified.
    ''' </remarks>
    ''' <seealso cref="InitMe"/>
    ''' <since>1.0</since>
    Protected MustOverride Sub ClearMe()

    Protected MustOverride Sub DeleteMe()
    Protected MustOverride Sub SaveMe()
    Protected MustOverride Function FetchMe( _
        ByRef SqlReader As SqlClient.SqlDataReader, _
        ByVal filter As String, _
        ByVal closeReader As Boolean) _
        As Boolean

    Protected Sub New()
    End Sub

    <ALTALIOAttribute(PropertyType.Identity, "", 50, "(ID)")> _
    Public Property ID() As Integer Implements IObjectBase.ID
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            If value <> mID Then
                If mSqlId Is Nothing Then
                    InitMe()
                End If

                If Not Fetch(mSqlId & "=" & value) Then
                    Clear()
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Native, "", 100, "(Nekt ny)")> _
    Public ReadOnly Property DenyCreate() As Boolean Implements IObjectBase.DenyCreate
        Get
            Return mDenyCreate
        End Get
    End Property

    Public Sub SetDenyCreate(ByVal Value As Boolean)
        mDenyCreate = Value
    End Sub

    <ALTALIOAttribute(PropertyType.Native, "", 100, "(Låst)")> _
    Public ReadOnly Property [Protected]() As Boolean
        Get
            Return mProtected
        End Get
    End Property

    Public Sub SetProtected(ByVal value As Boolean)
        mProtected = value
    End Sub

#Region "IChangeTrackingImpl"

    ''' <summary>
    ''' (Implements IChangeTracking.IsChanged)
    ''' Boolean property indicating that the object have pending changes,
    ''' and as such should be checked before disposing.
    ''' </summary>
    ''' <remarks>
    ''' <code>IChangeTracking</code> is a normal interface implementation, used to
    ''' poll if an object has been changes. Other similar interfaces exist in the
    ''' <code>IEditableObject</code> series and <code>IBindingList</code>.
    ''' </remarks>
    ''' <see cref="System.ComponentModel.IChangeTracking"/>
    ''' <seealso cref="IsValid">IsValid</seealso>
    ''' <since>1.0</since>
    Public ReadOnly Property IsChanged() As Boolean _
            Implements System.ComponentModel.IChangeTracking.IsChanged
        Get
            Return mIsChanged
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Native, "", 60, "(Feilfri)")> _
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return mIsValid
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Native, "", 60, "(DBStatus)")> _
    Public ReadOnly Property ObjectState() As IObjectBase.ObjectStateEnum
        Get
            Return mObjectState
        End Get
    End Property


    ''' <summary>
    ''' Creates a new SqlConnection.
    ''' </summary>
    ''' <remarks>
    ''' The use of a single SqlConnection between business layer objects
    ''' ensures proper scoping when creating data objects within a transaction.
    ''' That is, the transaction belongs to the database connection and will be
    ''' automatically transmitted between sql objects created on the same
    ''' connection. Only one transaction can be active on one connection, and 
    ''' so shared transactions is automatic. Sql objects (datareaders) can only 
    ''' be processed one at a time, so using separate objects connections will 
    ''' at won prevent exceptions when using multiple datareaders on different 
    ''' objects (common when fetching child objects), and at best will cause plenty 
    ''' of rollback transactions in the case of joint transactions. Avoid this.
    ''' </remarks>
    Public Overridable Sub ResetSqlConnection()
        mSqlConnection = New SqlClient.SqlConnection(Database.CurrentDatabase)
    End Sub

    Public Sub AcceptChanges() Implements System.ComponentModel.IChangeTracking.AcceptChanges
        If ObjectState = IObjectBase.ObjectStateEnum.Deleted Then
            Delete()
        ElseIf ObjectState = IObjectBase.ObjectStateEnum.Modified OrElse mObjectState = IObjectBase.ObjectStateEnum.Added Then
            Save()
        End If
    End Sub

#End Region

#Region "Database Interface"

    Public Sub Delete() Implements IDbObject.Delete
        If [Protected] Then
            Throw New System.ComponentModel.WarningException("Kan ikke slette beskyttet " & Me.GetClassName)
        End If

        If mID > 0 Then
            DeleteMe()
        End If
        Clear()
    End Sub

    Public Sub Save() Implements IDbObject.Save
        SaveMe()
        SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
        SetIsChanged(False)
        RaiseEvent Saved(Me, New SavedEventArgs)
    End Sub

    Public Function IsClearing() As Boolean
        Return mIsClearing
    End Function

    Public Sub Clear()
        mIsClearing = True
        RaiseEvent Clearing(Me, New ClearingEventArgs)

        If mID > 0 Then
            mID = 0
            ClearMe()
            RaiseEvent IdChanged(Me, New IdChangedEventArgs())
        Else
            ClearMe()
        End If

        mObjectState = IObjectBase.ObjectStateEnum.Added
        SetIsChanged(False)
        mIsClearing = False
        RaiseEvent Cleared(Me, New ClearedEventArgs)
    End Sub

    Public Overloads Function Fetch(ByVal filter As String) As Boolean Implements IDbObject.Fetch
        If [Protected] Then
            Throw New System.ComponentModel.WarningException("Kan ikke bytte ut beskyttet " & Me.GetClassName)
        End If

        Return FetchMe(CType(Nothing, SqlDataReader), filter, True)
    End Function

    Public Overridable Overloads Function Fill(ByRef reader As SqlDataReader, ByVal filter As String) As Boolean Implements IDbObject.Fill
        If [Protected] Then
            Throw New System.ComponentModel.WarningException("Kan ikke bytte ut beskyttet " & Me.GetClassName)
        End If

        Return FetchMe(reader, filter, False)
    End Function

#End Region

    Public Sub Refresh()
        If mSqlId <> String.Empty Then
            If mID > 0 Then
                Fetch(mSqlId & "=" & mID)
                OnIdChanged()
            End If
        Else
            Throw New System.ComponentModel.WarningException("SqlID ikke satt")
        End If
    End Sub

    Public Overridable Sub MakeCopy() Implements IDbObject.MakeCopy
        mID = 0
        SetObjectState(IObjectBase.ObjectStateEnum.Added)
        SetIsChanged(True)
        OnPropertyChange("ID")
    End Sub

    Public Function GetClassName() As String
        If mClassName Is Nothing Then
            Dim myAttribute As ALTALIOClassAttribute = _
                CType(TypeDescriptor.GetAttributes(Me.GetType)(GetType(ALTALIOClassAttribute)), _
                ALTALIOClassAttribute)

            If (myAttribute Is Nothing) OrElse (myAttribute.LocalizedClassName Is Nothing) Then
                mClassName = Me.GetType.Name
            Else
                mClassName = myAttribute.LocalizedClassName
            End If
        End If
        Return mClassName
    End Function

    Protected Sub Init()
        mObjectState = IObjectBase.ObjectStateEnum.Added
        mIsValid = True
        InitMe()
    End Sub


    Protected Shared ReadOnly Property IsTransaction() As Boolean
        Get
            Return mTransaction IsNot Nothing
        End Get
    End Property

    Protected Function StartTransaction() As Boolean
        If mTransaction Is Nothing Then
            mTransaction = SqlCon.BeginTransaction()
            Return True
        End If
        Return False
    End Function

    Protected Function CommitTransaction() As Boolean
        If mTransaction IsNot Nothing Then
            If SqlCon.Equals(mTransaction.Connection) Then
                mTransaction.Commit()
            End If
        End If
    End Function


    Protected ReadOnly Property SqlCon() As SqlClient.SqlConnection
        Get
            Return mSqlConnection
        End Get
    End Property

#Region "Logic wrapperfunctions"


    ''' <summary> Sets field value and adds a PropertyChange event to update binding collections. </summary>
    Protected Sub SetIsValid(ByVal state As Boolean)
        If state <> mIsValid Then
            mIsValid = state
            OnPropertyChange("IsValid")
            RaiseEvent IsValidChanged(Me, New IsValidChangedEventArgs(IsValid))
        End If
    End Sub

    Protected Sub SetIsChanged(ByVal state As Boolean)
        If state <> mIsChanged Then
            mIsChanged = state
            OnPropertyChange("IsChanged")
            RaiseEvent IsChangedChanged(Me, New IsChangedChangedEventArgs(IsChanged))
        End If
    End Sub

    Protected Sub SetObjectState(ByVal state As IObjectBase.ObjectStateEnum)
        If Not ObjectState = state Then
            If state = IObjectBase.ObjectStateEnum.Modified Then
                If Not ObjectState = IObjectBase.ObjectStateEnum.Added Then
                    mObjectState = IObjectBase.ObjectStateEnum.Modified
                    OnPropertyChange("ObjectState")
                End If
            Else
                mObjectState = state
                OnPropertyChange("ObjectState")
            End If
        End If
    End Sub


    Protected Sub SetRaisePropertyChanged(ByVal Value As Boolean)
        mRaiseOnPropertyChanged = Value
    End Sub

    Protected Sub OnPropertyChange(ByVal prop As String)
        If mRaiseOnPropertyChanged Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        End If
    End Sub

    Protected Sub OnIdChanged()
        RaiseEvent IdChanged(Me, New IdChangedEventArgs())
    End Sub

    ''' <summary>
    ''' Changes a private property only if it really was changed.
    ''' Remembers to update binding and IsChanged (object state)
    ''' </summary>
    ''' <param name="privateProperty">Field to be changed</param>
    ''' <param name="value">New value to overwrite with</param>
    ''' <returns>True if property have been changed</returns>
    Protected Function ChangeProperty(ByRef privateProperty As Object, ByVal value As Object) As Boolean
        If privateProperty <> value Then
            If [Protected] Then
                Throw New System.ComponentModel.WarningException("Kan ikke endre beskyttet " & Me.GetClassName)
            End If

            privateProperty = value

            If ObjectState = IObjectBase.ObjectStateEnum.Unchanged Then
                SetObjectState(IObjectBase.ObjectStateEnum.Modified)
            End If

            SetIsChanged(True)
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Nulls interface"
    ''' <summary> Returns default value if field is DBNull </summary>
    Public Shared Function IsNull(ByRef field As Object, ByRef value As Object) As Object
        If IsDBNull(field) Then
            Return value
        Else
            Return field
        End If
    End Function

    ''' <summary> Returns default value if field is DBNull or 0 </summary>
    Public Shared Function IsNullOr0(ByVal field As Object, ByVal value As Object) As Object
        If IsDBNull(field) OrElse field = 0 Then
            Return value
        End If
        Return field
    End Function

    ''' <summary>
    ''' Function introduces a big factor of short-circuit evaluation into the code,
    ''' to such extent that it is thought of in itself as one of the agents that would make a
    ''' conversion a success. Introduced to take care of the special case when an object is
    ''' referenced directly but you also want to set the objects and the objects underlying ID
    ''' fields. This method assumes that when setting the Object fields you want it to try to
    ''' find the IDs, and that when readung them you want the ID field if you have no Object.
    ''' </summary>
    Public Shared Function ISNullID(ByVal field As ObjectBase, ByVal value As Integer) As Integer
        If field Is Nothing Then
            Return value
        Else
            Return field.ID
        End If
    End Function

    ''' <summary>Same as ISNullID() but > treturn DBNull.Value</summary>
    Public Shared Function IsNullIDDB(ByVal field As ObjectBase, ByVal value As Integer) As Object
        If field Is Nothing Then
            If value = 0 Then
                Return DBNull.Value
            Else
                Return value
            End If
        Else
            If field.ID = 0 Then
                Return DBNull.Value
            Else
                Return field.ID
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns DBNull.value if cand is nothing
    ''' </summary>
    Public Shared Function NothingToDBNull(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        Else
            Return value
        End If
    End Function


    ''' <summary> Returns default value if field is null or emoty </summary>
    Public Shared Function IsNullOrEmpty(ByVal value As String, ByVal fallBack As String) As String
        If String.IsNullOrEmpty(value) Then
            Return fallBack
        End If
        Return value
    End Function
#End Region

#Region "ALTALIOAttributes"
    Public Shared Function GetItemProperties(ByVal item As Type) As PropertyDescriptorCollection
        Dim tpropertyCollection As PropertyDescriptorCollection
        tpropertyCollection = New PropertyDescriptorCollection(Nothing)

        For Each tComp As PropertyDescriptor In TypeDescriptor.GetProperties(item)
            Dim tMyAttr As ALTALIOAttribute
            tMyAttr = CType(tComp.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
            If tMyAttr IsNot Nothing Then
                If tMyAttr.PropertyType = PropertyType.ALTALIOObject Then
                    tpropertyCollection.Add(tComp)
                    For Each cp As PropertyDescriptor In tComp.GetChildProperties
                        tMyAttr = cp.Attributes(GetType(ALTALIOAttribute))
                        If tMyAttr IsNot Nothing Then
                            If tMyAttr.PropertyType = PropertyType.Identity Then
                                tpropertyCollection.Add(New MyPropertyDescriptor(cp, tComp, False))
                            Else
                                tpropertyCollection.Add(New MyPropertyDescriptor(cp, tComp, True))
                            End If
                            If tMyAttr.PropertyType = PropertyType.ALTALIOObject AndAlso Not cp.PropertyType Is item Then
                                AddItemProperties(tpropertyCollection, New MyPropertyDescriptor(cp, tComp, True))
                            End If
                        Else
                            tpropertyCollection.Add(New MyPropertyDescriptor(cp, tComp, True))
                        End If
                    Next
                    Continue For
                End If
            End If
            tpropertyCollection.Add(tComp)
        Next
        Return tpropertyCollection
    End Function


    Private Shared Sub AddItemProperties(ByVal propertyCollection As PropertyDescriptorCollection, ByVal component As PropertyDescriptor)
        Dim propertyAttributes As ALTALIOAttribute
        For Each cp As PropertyDescriptor In component.GetChildProperties
            propertyAttributes = CType(cp.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
            If propertyAttributes IsNot Nothing AndAlso _
                propertyAttributes.PropertyType = PropertyType.ALTALIOObject AndAlso _
                Not cp.PropertyType Is component.ComponentType Then
                AddItemProperties(propertyCollection, propertyCollection.Item(propertyCollection.Add(New MyPropertyDescriptor(cp, component, True))))
            Else
                propertyCollection.Add(New MyPropertyDescriptor(cp, component, True))
            End If
        Next
    End Sub
#End Region

#Region "Standard Values"
    Public Shared Sub SaveStandardValues(ByVal item As ObjectBase, ByVal saveTo As Specialized.StringCollection)
        If saveTo Is Nothing Then Return

        Dim myAttribute As ALTALIOAttribute
        Dim refItem = Activator.CreateInstance(item.GetType)
        Dim idDescriptor As PropertyDescriptor
        Dim serializer As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim stream As System.IO.MemoryStream
        Dim values = New Dictionary(Of String, Object)

        For Each property_ As PropertyDescriptor In TypeDescriptor.GetProperties(item)
            myAttribute = CType(property_.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
            If Not myAttribute Is Nothing Then
                If myAttribute.PropertyType = PropertyType.ALTALIOObject Then
                    idDescriptor = New MyPropertyDescriptor(property_.GetChildProperties.Find("ID", False), property_, False)

                    If idDescriptor.GetValue(item) > 0 Then
                        values.Add(idDescriptor.Name, idDescriptor.GetValue(item))
                    End If
                ElseIf Not property_.IsReadOnly Then
                    If myAttribute.PropertyType = PropertyType.Native Then
                        If GetType(IComparable).IsAssignableFrom(property_.PropertyType) Then
                            If (property_.GetValue(refItem)) <> (property_.GetValue(item)) Then
                                values.Add(property_.Name, property_.GetValue(item))
                            End If
                        Else
                            If Not property_.GetValue(item) Is Nothing Then
                                values.Add(property_.Name, property_.GetValue(item))
                            End If
                        End If
                    End If
                End If
            End If
        Next

        serializer = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        stream = New System.IO.MemoryStream
        serializer.Serialize(stream, values)

        For i As Integer = 0 To saveTo.Count - 1
            Dim property_ = saveTo.Item(i).Split(New Char() {Chr(9)})
            If property_(0) = item.GetType.Name Then
                saveTo.Item(i) = item.GetType.Name & Chr(9) & _
                    Convert.ToBase64String(stream.ToArray())
                stream.Close()
                Return
            End If
        Next

        saveTo.Add(item.GetType.Name & Chr(9) & _
            Convert.ToBase64String(stream.ToArray()))
        stream.Close()
    End Sub

    Public Shared Sub DeleteStandardValues(ByVal item As ObjectBase, ByVal saveTo As Specialized.StringCollection)
        If saveTo Is Nothing Then Return

        For i As Integer = 0 To saveTo.Count - 1
            Dim property_ = saveTo.Item(i).Split(New Char() {Chr(9)})
            If property_(0) = item.GetType.Name Then
                saveTo.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    Public Shared Sub FetchStandardValues(ByVal item As ObjectBase, ByVal saveTo As Specialized.StringCollection)
        Dim tempDirty = item.IsChanged
        If saveTo Is Nothing Then Return

        For i As Integer = 0 To saveTo.Count - 1
            Dim property_ = saveTo.Item(i).Split(New Char() {Chr(9)})
            If property_(0) = item.GetType.Name Then
                Dim serializer = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                Dim stream As New System.IO.MemoryStream(Convert.FromBase64String(property_(1)))
                Dim values As Dictionary(Of String, Object) = CType(serializer.Deserialize(stream), Dictionary(Of String, Object))
                Dim kvp As KeyValuePair(Of String, Object)
                stream.Close()


                Dim pdc = GetItemProperties(item.GetType)
                For Each kvp In values
                    Dim prop = pdc.Find(kvp.Key, False)
                    If Not prop Is Nothing Then
                        prop.SetValue(item, kvp.Value)
                    End If
                Next
            End If
        Next

        item.SetIsChanged(tempDirty)
    End Sub
#End Region
End Class

#Region "Event args"

Public Class IsChangedChangedEventArgs
    Inherits EventArgs

    Private mNewState As Boolean

    Public Sub New(ByVal newState As Boolean)
        mNewState = newState
    End Sub

    Public Property NewState() As Boolean
        Get
            Return mNewState
        End Get
        Set(ByVal value As Boolean)
            mNewState = value
        End Set
    End Property
End Class

Public Class IsValidChangedEventArgs
    Inherits EventArgs

    Private mNewState As Boolean

    Public Sub New(ByVal newState As Boolean)
        mNewState = newState
    End Sub

    Public Property NewState() As Boolean
        Get
            Return mNewState
        End Get
        Set(ByVal value As Boolean)
            mNewState = value
        End Set
    End Property
End Class

Public Class ClearedEventArgs
    Inherits EventArgs

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Indicates that the object is being cleared.  Use this to prevent
''' other objects in a dependency relationship from having their Changed
''' events fire, when all objects are being cleared.
''' </summary>
Public Class ClearingEventArgs
    Inherits EventArgs

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Raised when the object's ID property is changed.
''' </summary>
Public Class IdChangedEventArgs
    Inherits EventArgs
    Public Sub New()
    End Sub
End Class

Public Class SavedEventArgs
    Inherits EventArgs
    Public Sub New()
    End Sub
End Class

Public Class DeletedEventArgs
    Inherits EventArgs
    Public Sub New()
    End Sub
End Class
#End Region
