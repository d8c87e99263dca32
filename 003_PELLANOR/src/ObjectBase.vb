Imports System.Data.SqlClient
Imports System.Data
Imports System.ComponentModel
Public MustInherit Class ObjectBase
   Implements INotifyPropertyChanged, IChangeTracking
   Implements IObjectBase

   Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
   Public Event IsValidChanged As EventHandler(Of IsValidChangedEventArgs) Implements IObjectBase.IsValidChanged
   Public Event Cleared As EventHandler(Of ClearedEventArgs) Implements IObjectBase.Cleared
   Public Event Clearing As EventHandler(Of ClearingEventArgs) Implements IObjectBase.Clearing
   Public Event Saved As EventHandler(Of SavedEventArgs) Implements IObjectBase.Saved
   Public Event IdChanged As EventHandler(Of IdChangedEventArgs) Implements IObjectBase.IdChanged
   Public Event IsChangedChanged As EventHandler(Of IsChangedChangedEventArgs)
   ''' <summary>
   ''' Should only be changed by this class and classes inheriting this class
   ''' </summary>
   ''' <remarks>Use SetIsChanged to change</remarks>
   Dim mIsChanged As Boolean

   ''' <summary>
   ''' Protected property, should only be changed by classes inheriting this class
   ''' Primary use of this property is in conjunction with Data Binding. If IsValid = False then objects
   ''' that Data bind should set an error/warning/exclamation of somekind indicating that the property can not be
   ''' changed.
   ''' </summary>
   ''' <remarks>Use SetIsValid to change</remarks>
   Protected mIsValid As Boolean

   ''' <summary>
   ''' Is true when the object is in the proess of being cleared
   ''' </summary>
   ''' <remarks>Should Only be set by this class</remarks>
   Dim mIsClearing As Boolean

   ''' <summary>
   ''' Object used to verify data change over time
   ''' </summary>
   Protected mRowVersion As Object

   ''' <summary>
   ''' Id of the object. must be changed throug the ID property
   ''' </summary>
   Protected mID As Integer

   ''' <summary>
   ''' The name of the Primary key in the databaase
   ''' </summary>
   ''' <remarks>Must be set during initialization of inheriting object</remarks>
   Protected mSqlId As String
   ''' <summary>
   ''' Do not want to raise OnPropertyChange when the class properties are being filled
   ''' </summary>
   Dim mRaiseOnPropertyChanged As Boolean = True

   Dim mDenyCreate As Boolean

   Dim mProtected As Boolean

   ''' <summary>
   ''' Current State of the Object
   ''' </summary>
   ''' <remarks>Should only be able to be set internaly</remarks>
   Protected mObjectState As IObjectBase.ObjectStateEnum

   Private mSqlConnection As SqlClient.SqlConnection
   Private Shared mTransaction As SqlClient.SqlTransaction

   Private mClassName As String
   ''' <summary>
   ''' Initialises this object, set all sub objects will get set to new, IsValid will be set to false
   ''' </summary>
   ''' <remarks>Bruk sub Clear</remarks>
   Protected MustOverride Sub InitMe() 'Initierer dette objektet, alle underobjekter blir lagd på nytt

   ''' <summary>
   ''' Resets the object to it's default state, this should never call the database
   ''' </summary>
   Protected MustOverride Sub ClearMe()

   ''' <summary>
   ''' Delete this object from the database
   ''' </summary>
   Protected MustOverride Sub DeleteMe() 'Sletter dette objectet

   ''' <summary>
   ''' Inherited classes should implement how the class is saved to the database starting with themselfs
   ''' and then calling subobjects to be saved
   ''' </summary>
   Protected MustOverride Sub SaveMe() 'Lagrer dette objectet, alle subobjekter lagres på nytt

   ''' <summary>
   ''' Tries to initialize the object to the object matching the filter
   ''' </summary>
   ''' <param name="SqlReader">If SqlReader = Nothing then the object is responsible for fetching the object from Database 
   ''' Else the object should only fetchMe if return column name</param>
   ''' <remarks>Selfcreated and set IsValid to false if multiple rows, or the filter returned nothing</remarks>
   Protected MustOverride Function FetchMe(ByRef SqlReader As SqlDataReader, filter As String, closeReader As Boolean) As Boolean 'Henter objektet som matcher criteriet

   ''' <summary>
   ''' The shorter forms the classes call: without a reader (the object reads its own row), with a
   ''' reader and closing it after the row, or by ID through the key column mSqlId.
   ''' </summary>
   Protected Function FetchMe(filter As String, Optional closeReader As Boolean = True) As Boolean
      Return FetchMe(Nothing, filter, closeReader)
   End Function

   Protected Function FetchMe(ByRef SqlReader As SqlDataReader, filter As String) As Boolean
      Return FetchMe(SqlReader, filter, True)
   End Function

   Protected Function FetchMe(ID As Integer) As Boolean
      If mSqlId Is Nothing Then InitMe()
      Return FetchMe(Nothing, mSqlId & "=" & ID, True)
   End Function

   Protected Sub New()
      Me.mSqlConnection = New SqlConnection(Database.CurrentDatabase)
   End Sub
#Region " properties and Events "
   <ALTALIOAttribute(PropertyType.Identity, "", 50, "(ID)")>
   Public Overridable Property ID As Integer Implements IObjectBase.ID
      Get
         Return mID
      End Get
      Set(value As Integer)
         If value <> mID Then
            If mSqlId Is Nothing Then
               InitMe()
            End If
            If Me.Fetch(mSqlId & "=" & value) = False Then
               Me.Clear()
            End If
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Native, "", 100, "(Nekt ny)")>
   Public ReadOnly Property DenyCreate As Boolean
      Get
         Return mDenyCreate
      End Get
   End Property
   Public Sub SetDenyCreate(Value As Boolean)
      mDenyCreate = Value
   End Sub
   <ALTALIOAttribute(PropertyType.Native, "", 100, "(Låst)")>
   Public ReadOnly Property [Protected] As Boolean
      Get
         Return mProtected
      End Get
   End Property
   Public Sub SetProtected(value As Boolean)
      mProtected = value
   End Sub

   ''' <summary>
   ''' Returns the value of the property mIsChanged
   ''' </summary>
   ReadOnly Property IsChanged As Boolean Implements IChangeTracking.IsChanged
      Get
         Return mIsChanged
      End Get
   End Property

   ''' <summary>
   ''' Returns the value of the property mIsValid
   ''' </summary>
   <ALTALIOAttribute(PropertyType.Native, "", 60, "(Feilfri)")>
   Public ReadOnly Property IsValid As Boolean Implements IObjectBase.IsValid
      Get
         Return mIsValid
      End Get
   End Property

   ''' <summary>
   ''' State of the object, DataRow, DataTable answer
   ''' </summary>
   ''' <returns>Type of updating to be done</returns>
   <ALTALIOAttribute(PropertyType.Native, "", 60, "(DBStatus)")>
   ReadOnly Property ObjectState As IObjectBase.ObjectStateEnum Implements IObjectBase.ObjectState
      Get
         Return mObjectState
      End Get
   End Property

   ''' <summary>
   ''' Resets object sqlconnection to Database.CurrentDatabase
   ''' </summary>
   Public Overridable Sub ResetSqlConnection()
      mSqlConnection = New SqlClient.SqlConnection(Database.CurrentDatabase)
   End Sub

   Public Sub AcceptChanges() Implements IChangeTracking.AcceptChanges
      If ObjectState = IObjectBase.ObjectStateEnum.Deleted Then
         Delete()
      ElseIf ObjectState = IObjectBase.ObjectStateEnum.Modified OrElse mObjectState = IObjectBase.ObjectStateEnum.Added Then

         Me.Save()
      End If
   End Sub
#End Region

#Region " Public functions and subs "
   ''' <summary>
   ''' Deletes this object from the database (deleting an object not in the database is irrelevant).
   ''' </summary>
   ''' <remarks>Will clear after delete</remarks>
   Public Sub Delete() Implements IObjectBase.Delete
      If [Protected] Then
         Throw New WarningException("Kan ikke slette beskyttet " & GetClassName())
      End If
      If mID > 0 Then
         DeleteMe()
      End If
      Clear()
   End Sub

   ''' <summary>
   ''' Deletes this object from the database (deleting an object not in the database is irrelevant). However unike delete, this 
   ''' method doesn't clear the object afterwards
   ''' </summary>
   Public Sub DeleteFromDb()
      If [Protected] Then
         Throw New WarningException("Kan ikke slette beskyttet " & GetClassName())
      End If
      If mID > 0 Then
         DeleteMe()
      End If
   End Sub

   ''' <summary>
   ''' Saves this object to the DB, inclusive any objects lower in the food chain
   ''' </summary>
   Public Sub Save() Implements IObjectBase.Save
      Me.SaveMe()
      If SetObjectState(IObjectBase.ObjectStateEnum.Unchanged) Then
         OnPropertyChange("ObjectState")
      End If
      If SetIsChanged(False) Then
         OnPropertyChange("IsChanged")
      End If

      RaiseEvent Saved(Me, New SavedEventArgs())
   End Sub

   ''' <summary>
   ''' Returns true if the object is in the process of clearing
   ''' </summary>
   ''' <returns>True if in the process of being cleared</returns>
   ''' <remarks>Please note that this is meant as a state indicator. Used in conjunction with the
   ''' Clearing and Cleared Events</remarks>
   Public Function IsClearing() As Boolean
      Return mIsClearing
   End Function

   ''' <summary>
   ''' Clears the object and reinitializes it
   ''' </summary>
   Public Sub Clear() Implements IObjectBase.Clear
      mIsClearing = True
      RaiseEvent Clearing(Me, New ClearingEventArgs())
      mObjectState = IObjectBase.ObjectStateEnum.Added
      mIsChanged = False
      If mID > 0 Then
         mID = 0
         ClearMe()
         RaiseEvent IdChanged(Me, New IdChangedEventArgs())
      Else
         ClearMe()
      End If
      mIsClearing = False
      RaiseEvent Cleared(Me, New ClearedEventArgs())
   End Sub

   ''' <summary>
   ''' returns true if the object exists in the db given the filter 
   ''' </summary>
   ''' <param name="filter">Very simple filter criteria (E.g. employeeid=5)</param>
   ''' <returns>True if the object exists, false if not found or if empty filter</returns>
   Public Function Fetch(filter As String) As Boolean
      If [Protected] Then
         Throw New WarningException("Kan ikke bytte ut beskyttet " & GetClassName())
      End If
      Return Me.FetchMe(Nothing, filter, True)
   End Function

   ''' <summary>
   ''' Returns true if the object exists in the db given the filter 
   ''' </summary>
   ''' <param name="filter">Very simple filter criteria (E.g. employeeid=5)</param>
   ''' <returns>True if the object exists, false if not found or if empty filter</returns>
   Public Overridable Function Fill(ByRef reader As SqlDataReader, filter As String) As Boolean Implements IObjectBase.Fill
      If [Protected] Then
         Throw New WarningException("Kan ikke bytte ut beskyttet " & GetClassName())
      End If
      Return Me.FetchMe(reader, filter, False)
   End Function

   ''' <summary>
   ''' Refreshes object
   ''' </summary>
   ''' <param name="FireOnIdChanged">if false, won't fire IDChanged Event</param>
   ''' <remarks>Typicaly used when reloading from a transaction or after editing
   ''' of the specific object
   ''' </remarks>
   Public Sub Refresh(Optional ByVal FireOnIdChanged As Boolean = True)
      If mSqlId <> String.Empty Then
         If mID > 0 Then
            Me.Fetch(mSqlId & "=" & mID)
            If FireOnIdChanged Then
               OnIdChanged()
            End If
         End If
      Else
         Throw New WarningException("SqlID ikke satt")
      End If
   End Sub

   ''' <summary>
   ''' Prepares the object for a SaveAs kind of action
   ''' </summary>
   ''' <remarks>ID is set to 0, all ID references is untouched, and the object state is set to Added</remarks>
   Public Overridable Sub MakeCopy()
      mID = 0
      If SetObjectState(IObjectBase.ObjectStateEnum.Added) Then
         OnPropertyChange("ObjectState")
      End If
      If SetIsChanged(True) Then
         OnPropertyChange("IsChanged")
      End If
      OnPropertyChange("ID")
   End Sub

   ''' <summary>
   ''' Returns the object type as a string, 
   ''' </summary>
   ''' <returns>ClassName from ALTALIOClassAttribute LocalizedClassName or nameof(GetType) if ALTALIOClassAttribute is nothing or LocalizedClass name is Nothing</returns>
   ''' <remarks>Should not be overriden by any child class</remarks>
   Public Function GetClassName() As String Implements IObjectBase.GetClassName
      If mClassName Is Nothing Then
         Dim classAttribute As ALTALIOClassAttribute = CType(TypeDescriptor.GetAttributes(Me.GetType)(GetType(ALTALIOClassAttribute)), ALTALIOClassAttribute)
         If classAttribute Is Nothing OrElse classAttribute.LocalizedClassName Is Nothing Then
            mClassName = Me.GetType.Name
         Else
            mClassName = classAttribute.LocalizedClassName
         End If
      End If
      Return mClassName
   End Function
#End Region

#Region " PROTECTED SECTION "
   ''' <summary>
   ''' When class is created, it should call the init in order to initialize the object
   ''' </summary>
   Protected Sub Init()
      mObjectState = IObjectBase.ObjectStateEnum.Added
      mIsValid = True   'assume valid until proven otherwise
      InitMe()
   End Sub

   Protected ReadOnly Property SqlCon As SqlConnection
      Get
         Return mSqlConnection
      End Get
   End Property

   ''' <summary>
   ''' Changes the state of mIsValid and raises property changed among other things
   ''' </summary>
   ''' <param name="state">Boolean True? False?</param>
   Protected Sub SetIsValid(state As Boolean)
      If state <> mIsValid Then
         mIsValid = state
         OnPropertyChange("IsValid")
         RaiseEvent IsValidChanged(Me, New IsValidChangedEventArgs(IsValid))
      End If
   End Sub

   ''' <summary>
   ''' Changes state of mIsChanged, raises IsChangedChanged
   ''' </summary>
   ''' <param name="state">True or False</param>
   ''' <returns>true if state has changed through this call</returns>
   Protected Function SetIsChanged(state As Boolean) As Boolean
      If state <> mIsChanged Then
         mIsChanged = state
         RaiseEvent IsChangedChanged(Me, New IsChangedChangedEventArgs(IsChanged))
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' Sets the object state based on a set of rules
   ''' </summary>
   ''' <returns>true if changed</returns>
   Protected Function SetObjectState(state As IObjectBase.ObjectStateEnum) As Boolean
      'Setting values
      If ObjectState <> state Then
         If state = IObjectBase.ObjectStateEnum.Modified Then
            If ObjectState <> IObjectBase.ObjectStateEnum.Added Then    'If added, the rowState should not change, until it is saved
               mObjectState = IObjectBase.ObjectStateEnum.Modified
            End If
         Else
            mObjectState = state
         End If
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' Used while loading data, so that the property changes don't raise the OnPropertychange event
   ''' </summary>
   Protected Sub SetRaisePropertyChanged(ByVal Value As Boolean)
      mRaiseOnPropertyChanged = Value
   End Sub
   ''' <summary>
   ''' Calls the raise propertyChanged event handler 
   ''' </summary>
   ''' <param name="prop">property name</param>
   ''' <remarks>Should be called whenever setting a property</remarks>
   Protected Sub OnPropertyChange(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal prop As String = "")
      If mRaiseOnPropertyChanged Then
         RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(prop))
      End If
   End Sub

   ''' <summary>
   ''' Called when  changing Id externaly
   ''' </summary>
   ''' <remarks>to be such that anybody/thing using this object can reference the new
   ''' id instead of the id set when this object was created.</remarks>
   Protected Sub OnIdChanged()
      RaiseEvent IdChanged(Me, New IdChangedEventArgs())
   End Sub

   ''' <summary>
   ''' Changes a property if it is not equal to value, and sets isChanged and ObjectState
   ''' </summary>
   ''' <returns>True if value changed, false if not</returns>
   ''' <remarks>Does NOT call OnPropertyChanged discouraged to do it in a shared function,should be done by the 
   ''' property owner</remarks>
   ''' <summary>
   ''' The same for a field of a known type, so files with Option Strict On can pass their fields.
   ''' </summary>
   Protected Function ChangeProperty(Of T)(ByRef privateProperty As T, ByVal value As T) As Boolean
      Dim Field As Object = privateProperty
      If ChangeProperty(Field, CObj(value)) Then
         privateProperty = value
         Return True
      End If
      Return False
   End Function

   Protected Function ChangeProperty(ByRef privateProperty As Object, ByVal value As Object) As Boolean
      If privateProperty <> value Then
         If [Protected] Then
            Throw New WarningException("Kan ikke endre beskyttet " & GetClassName())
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

   ''' <summary>
   ''' If field is DbNull returns value, else returns field
   ''' </summary>
   ''' <returns>returns value if field is DbNull, else returns field</returns>
   Public Shared Function IsNull(ByRef field As Object, ByRef value As Object) As Object
      If IsDBNull(field) Then
         Return value
      Else
         Return field
      End If
   End Function

   ''' <summary>
   ''' If field is DbNull or 0 returns value, else returns field
   ''' </summary>
   ''' <returns>returns value if field is DbNull or Zero, else returns field</returns>
   Public Shared Function IsNullOr0(ByVal field As Object, ByVal value As Object) As Object
      If IsDBNull(field) OrElse field = 0 Then
         Return value
      Else
         Return field
      End If
   End Function

   ''' <summary>
   ''' If field is nothing returns value
   ''' </summary>
   ''' <returns>if field is nothing returns value, else field.ID</returns>
   Public Shared Function ISNullID(ByVal field As ObjectBase, ByVal value As Integer) As Integer
      If field Is Nothing Then
         Return value
      Else
         Return field.ID
      End If
   End Function

   ''' <summary>
   ''' If field is nothing returns value (DbNull.value if value is 0), else returns field.ID (DbNull.value if it is 0)
   ''' </summary>
   ''' <param name="value">Returned if field is nothing</param>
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
   ''' If value is nothing, returns DbNull.value, else returns value
   ''' </summary>
   ''' <param name="value">The object to return</param>
   ''' <returns>Value or DBNull.value</returns>
   ''' <remarks>Convenience function</remarks>
   Public Shared Function NothingToDBNull(ByVal value As Object) As Object
      If value Is Nothing Then
         Return DBNull.Value
      Else
         Return value
      End If
   End Function

   ''' <summary>
   ''' Checks if a string is null, empty or white space and replaces it with a fallback value
   ''' </summary>
   ''' <param name="value">The string to check</param>
   ''' <param name="fallBack">The string returned if value is null, empty or white space</param>
   ''' <returns>returns value if it is not null, empty or white space, else fallBack</returns>
   Public Shared Function IsNullOrEmpty(value As String, fallBack As String) As String
      If String.IsNullOrWhiteSpace(value) Then
         Return fallBack
      Else
         Return value
      End If
   End Function


   Public Shared Function GetItemProperties(item As Type) As PropertyDescriptorCollection
      Dim itemProperties As New PropertyDescriptorCollection(Nothing)
      Dim desc As PropertyDescriptor
      Dim attribute As ALTALIOAttribute
      For Each desc In TypeDescriptor.GetProperties(item)
         attribute = CType(desc.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
         If attribute IsNot Nothing AndAlso attribute.PropertyType = PropertyType.ALTALIOObject Then
            itemProperties.Add(desc)
            For Each prop As PropertyDescriptor In desc.GetChildProperties
               attribute = CType(prop.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
               If attribute IsNot Nothing Then
                  If attribute.PropertyType = PropertyType.Identity Then
                     itemProperties.Add(New MyPropertyDescriptor(prop, desc, False))
                  Else
                     itemProperties.Add(New MyPropertyDescriptor(prop, desc, True))
                  End If
                  If attribute.PropertyType = PropertyType.ALTALIOObject AndAlso prop.PropertyType IsNot item Then
                     AddItemProperties(itemProperties, New MyPropertyDescriptor(prop, desc, True))
                  End If
               Else
                  itemProperties.Add(New MyPropertyDescriptor(prop, desc, True))

               End If
            Next
         Else
            itemProperties.Add(desc)

         End If
      Next

      Return itemProperties
   End Function

   Private Shared Sub AddItemProperties(propertyCollection As PropertyDescriptorCollection, component As PropertyDescriptor)
      Dim attribute As ALTALIOAttribute
      For Each prop As PropertyDescriptor In component.GetChildProperties
         attribute = CType(prop.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
         If attribute IsNot Nothing AndAlso attribute.PropertyType = PropertyType.ALTALIOObject AndAlso prop.PropertyType IsNot component.ComponentType Then
            AddItemProperties(propertyCollection, propertyCollection(propertyCollection.Add(New MyPropertyDescriptor(prop, component, True))))
         Else
            propertyCollection.Add(New MyPropertyDescriptor(prop, component, True))
         End If
      Next
   End Sub

#End Region

#Region "Shared Methods"
   Shared Sub SaveStandardValues(item As ObjectBase, saveTo As Specialized.StringCollection)
      If saveTo IsNot Nothing Then
         Dim defaultObject = Activator.CreateInstance(item.GetType())
         Dim objectProperties As New Dictionary(Of String, Object)
         Dim desc As PropertyDescriptor
         Dim attribute As ALTALIOAttribute
         For Each item_desc As PropertyDescriptor In TypeDescriptor.GetProperties(item)
            attribute = CType(item_desc.Attributes(GetType(ALTALIOAttribute)), ALTALIOAttribute)
            If attribute IsNot Nothing Then
               If attribute.PropertyType = PropertyType.ALTALIOObject Then
                  desc = New MyPropertyDescriptor(item_desc.GetChildProperties.Find("ID", False), item_desc, False)
                  If desc.GetValue(item) > 0 Then
                     objectProperties.Add(desc.Name, desc.GetValue(item))
                  End If
               Else
                  If Not item_desc.IsReadOnly AndAlso attribute.PropertyType = PropertyType.Native AndAlso attribute.Saveable Then
                     If GetType(IComparable).IsAssignableFrom(item_desc.PropertyType) Then
                        If item_desc.GetValue(defaultObject) <> item_desc.GetValue(item) Then
                           objectProperties.Add(item_desc.Name, item_desc.GetValue(item))
                        End If
                     Else
                        If item_desc.GetValue(item) IsNot Nothing Then
                           objectProperties.Add(item_desc.Name, item_desc.GetValue(item))
                        End If
                     End If
                  End If
               End If
            End If
         Next

         ' Construct the formatter and the stream
         Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
         Dim outStream As New System.IO.MemoryStream()


         ' Write the tree to binary format
         formatter.Serialize(outStream, objectProperties)
         For i As Integer = 0 To saveTo.Count - 1
            If saveTo(i).Split(vbTab)(0) = item.GetType.Name Then
               saveTo(i) = (item.GetType.Name) & vbTab & Convert.ToBase64String(outStream.ToArray())
               ' Close the stream
               outStream.Close()
               Return
            End If
         Next
         saveTo.Add((item.GetType.Name) & vbTab & Convert.ToBase64String(outStream.ToArray()))

         ' Close the stream
         outStream.Close()
      End If
   End Sub

   Shared Sub DeleteStandardValues(item As ObjectBase, saveTo As Specialized.StringCollection)
      If saveTo IsNot Nothing Then
         For i As Integer = 0 To saveTo.Count - 1
            If saveTo(i).Split(vbTab)(0) = item.GetType.Name Then
               saveTo.RemoveAt(i)
               Exit For
            End If
         Next
      End If
   End Sub

   Shared Sub FetchStandardValues(item As ObjectBase, saveTo As Specialized.StringCollection)
      Dim wasChanged As Boolean = item.IsChanged
      If saveTo IsNot Nothing Then
         For i As Integer = 0 To saveTo.Count - 1
            Dim data() As String = saveTo(i).Split(vbTab)
            If data(0) = item.GetType.Name Then
               Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
               Dim inStream As New System.IO.MemoryStream(Convert.FromBase64String(data(1)))
               Dim dataTree As Dictionary(Of String, Object) = CType(formatter.Deserialize(inStream), Dictionary(Of String, Object))
               inStream.Close()
               Dim props = GetItemProperties(item.GetType)
               For Each rowelement As KeyValuePair(Of String, Object) In dataTree
                  Dim propDesc As PropertyDescriptor = props.Find(rowelement.Key, False)
                  If propDesc IsNot Nothing Then
                     propDesc.SetValue(item, rowelement.Value)
                  End If
               Next
            End If
         Next

         If item.SetIsChanged(wasChanged) Then
            item.OnPropertyChange("IsChanged")
         End If
      End If
   End Sub
#End Region
End Class
Public Class IsChangedChangedEventArgs
   Inherits EventArgs

   Dim mNewState As Boolean
   Public Sub New(newState As Boolean)
      mNewState = newState
   End Sub
   Property NewState As Boolean
      Get
         Return mNewState
      End Get
      Set(value As Boolean)
         mNewState = value
      End Set
   End Property
End Class

Public Class IsValidChangedEventArgs
   Inherits EventArgs

   Dim mNewState As Boolean
   Public Sub New(newState As Boolean)
      mNewState = newState
   End Sub
   Property NewState As Boolean
      Get
         Return mNewState
      End Get
      Set(value As Boolean)
         mNewState = value
      End Set
   End Property
End Class

Public Class ClearedEventArgs
   Inherits EventArgs
End Class

Public Class ClearingEventArgs
   Inherits EventArgs
End Class

Public Class IdChangedEventArgs
   Inherits EventArgs
End Class

Public Class SavedEventArgs
   Inherits EventArgs
End Class
Public Class DeletedEventArgs
   Inherits EventArgs
End Class
