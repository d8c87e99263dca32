Imports PELLANOR
Imports System.ComponentModel
''' <summary>
''' The first string lists Name, DoNotDownloadWebOrders and ALTALIOMobileGroup, the same three
''' columns that SaveMe writes and FetchMe reads.
''' </summary>
<ALTALIOClassAttribute("Name,DoNotDownloadWebOrders,ALTALIOMobileGroup", "Name", "Maskingruppe", "Maskingroupper")>
Public Class MachineGroup
  Inherits ObjectBase
  Implements System.ComponentModel.IDataErrorInfo

  '        MachineGroupId	int - Identity(1,1)		
  '        Name	                nvarchar(150)		
  '        DoNotDownloadWebOrders	bit		

  Private mName As String
  ''' <summary>
  ''' This is kept as the raw integer that goes to the SQL column. The property casts it to
  ''' AltalioMobileGroup without range checks, so an integer with no matching member still
  ''' round-trips.
  ''' </summary>
  Private mALTALIOMobileGroup As Integer
  Private mDoNotDownloadWebOrders As Boolean

  Sub New()
    MyBase.New()
    mSqlId = "MachineGroupId"
    Init()
  End Sub

  ''' <summary>
  ''' An ID of 0, or an ID with no matching row, leaves a fresh default object instead of throwing.
  ''' A later save then inserts a new row.
  ''' </summary>
  Sub New(ByVal ID As Integer)
    MyBase.new()
    mSqlId = "MachineGroupId"
    If ID = 0 OrElse FetchMe(Nothing, "MachineGroupId=" & ID, True) = False Then
      Init()
    End If
  End Sub

  ' all properties
  <ALTALIOAttribute(PropertyType.Data, "", 150, "Navn")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      ' ValidateMe runs before the change notification, so Error and IsValid are already current
      ' when listeners react.
      If MyBase.ChangeProperty(mName, value) Then
        ValidateMe()
        MyBase.OnPropertyChange("Name")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Data, "", 100, "Ikke last ned nettordre")>
  Public Property DoNotDownloadWebOrders As Boolean
    Get
      Return mDoNotDownloadWebOrders
    End Get
    Set(ByVal value As Boolean)
      If MyBase.ChangeProperty(mDoNotDownloadWebOrders, value) Then
        MyBase.OnPropertyChange("DoNotDownloadWebOrders")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Data, "", 100, "Tilhører mobil gruppe")>
  Public Property ALTALIOMobileGroup As AltalioMobileGroup
    Get
      Return CType(mALTALIOMobileGroup, AltalioMobileGroup)
    End Get
    Set(ByVal value As AltalioMobileGroup)
      If MyBase.ChangeProperty(mALTALIOMobileGroup, CInt(value)) Then
        MyBase.OnPropertyChange("ALTALIOMobileGroup")
      End If
    End Set
  End Property

#Region "ALTALIOModule"
  ' Called when we need to set default values for new object
  Protected Overrides Sub InitMe()
    ' mName must never be Nothing, because ValidateMe reads mName.Length.
    mName = String.Empty
  End Sub

  ' Called then we need to to clear the variables
  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mDoNotDownloadWebOrders = False
    mALTALIOMobileGroup = 0
  End Sub

  ' Called then we need to to delete the object
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
    SqlCmd.Parameters.AddWithValue("MachineGroupId", mID)
    SqlCmd.CommandText = "Delete from MachineGroups where MachineGroupId=@MachineGroupId"

    Try
      SqlCmd.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' 547 is SQL Server's constraint-conflict error. Here it means other rows still reference
      ' this group, so it becomes a WarningException naming the group and the referencing table.
      ' Any other error is rethrown unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try

  End Sub

  ' Here we save out object
  ' We have to check if we are new or should do an update
  Protected Overrides Sub SaveMe()
    ' An invalid object is never written. The caller gets a WarningException with the group name
    ' instead.
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
      SqlCmd.Parameters.AddWithValue("Name", mName)
      SqlCmd.Parameters.AddWithValue("DoNotDownloadWebOrders", mDoNotDownloadWebOrders)
      SqlCmd.Parameters.AddWithValue("ALTALIOMobileGroup", mALTALIOMobileGroup)
      ' An mID of 0 marks an unsaved row. It is inserted, its identity is taken from OUTPUT
      ' inserted, and the ID change is announced. Otherwise the row is updated by id.
      If mID = 0 Then
        SqlCmd.CommandText = "Insert into MachineGroups (Name, DoNotDownloadWebOrders, ALTALIOMobileGroup) output inserted.MachineGroupId values (@Name, @DoNotDownloadWebOrders, @ALTALIOMobileGroup)"
        MyBase.ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
        MyBase.OnIdChanged()
        MyBase.OnPropertyChange("ID")
      Else
        SqlCmd.Parameters.AddWithValue("MachineGroupId", mID)
        SqlCmd.CommandText = "Update MachineGroups set Name=@Name, DoNotDownloadWebOrders=@DoNotDownloadWebOrders, ALTALIOMobileGroup=@ALTALIOMobileGroup where MachineGroupId=@MachineGroupId"
        SqlCmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Det er en feil med maskingruppe " & mName)
    End If
  End Sub

  ' Here we fetch one specific instance of this object
  ' NOTE the criteria
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean

    ' A caller may pass an open reader to load many objects from one query. Only when none is
    ' given is a command built here. filter is appended verbatim after "where", so it must be a
    ' complete condition.
    If SqlReader Is Nothing Then
      Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

      SqlCmd.CommandText = "Select MachineGroupId, Name, DoNotDownloadWebOrders, ALTALIOMobileGroup from MachineGroups"

      ' If the criteria isn't empty add this to the command
      If Not filter = "" Then SqlCmd.CommandText &= " where " & filter

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      'Make reader
      SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    ' Ordinals 0-3 follow the column order of the select above, so change both together.
    If SqlReader.Read Then
      mID = SqlReader.GetInt32(0)

      mName = SqlReader.GetString(1)

      mDoNotDownloadWebOrders = SqlReader.GetBoolean(2)

      mALTALIOMobileGroup = SqlReader.GetInt32(3)

      ' When closeReader is False, the caller owns the reader and must close it.
      If closeReader Then SqlReader.Close()

      ' A freshly loaded object counts as unchanged.
      MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Normal)
      MyBase.SetIsChanged(False)

      ValidateMe()
      MyBase.OnIdChanged()
      ' An empty property name signals that every property may have changed.
      MyBase.OnPropertyChange(String.Empty)

      Return True
    Else
      ' When no row is found, the reader is closed even if the caller supplied it and closeReader
      ' is False.
      SqlReader.Close()
      Return False
    End If

  End Function

#End Region

#Region "Validation"
  ' Here we validate the property values
  ' This method is called after every change to a property
  Protected Sub ValidateMe()
    If mName.Length = 0 Then
      mRules("Name") = "Navn kan ikke være blankt. "
    Else
      mRules.Remove("Name")
    End If

    ' All broken rules are joined with newlines into Error. "Error" is raised only when that text
    ' actually changes.
    If mRules.Count > 0 Then
      Dim err As String = Join(mRules.Values.ToArray, vbNewLine)
      If Not mError = err Then
        mError = err
        MyBase.OnPropertyChange("Error")
      End If
      MyBase.SetIsValid(False)
    Else
      If Not mError = String.Empty Then
        mError = String.Empty
        MyBase.OnPropertyChange("Error")
      End If
      MyBase.SetIsValid(True)
    End If
  End Sub
  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property
  ''' <summary>
  ''' A property with no broken rule returns an empty string, which means no error.
  ''' </summary>
  Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
    Get
      If mRules.ContainsKey(columnName) Then
        Return mRules(columnName)
      Else
        Return String.Empty
      End If
    End Get
  End Property

  Private mError As String
  ' this is a collection containing all currently broken rules 
  ' The key is the propertyName
  Private mRules As New Dictionary(Of String, String)
#End Region

End Class
