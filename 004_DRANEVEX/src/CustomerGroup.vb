' Maps a customer group to one row of the CustomerGroups table through ADO.NET: FetchMe loads it
' by ID or by group number, SaveMe inserts or updates it, and DeleteMe removes it. Property
' setters call ValidateMe, which keeps mError and the valid flag that SaveMe checks before
' writing. Setting CustomerGroupNo first looks for a stored group with that number, so assigning a
' number can load a whole existing row into the object. The name drives ToString and sorting.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name,CustomerGroupNo","Name","Kundegeuppe", "Kundegrupper")>
Public Class CustomerGroup
  Inherits ObjectBase
  Implements IDataErrorInfo, IComparable

#Region " Declarations "
  Private mName As String
  Private mCustomerGroupNo As Integer
  ''' <summary>
  ''' Validation message built by ValidateMe; empty means the object is valid, and the Error
  ''' property returns it.
  ''' </summary>
  Private mError As String
#End Region

#Region " Constructors "
  ''' <summary>
  ''' Create a new empty object
  ''' </summary>
  Public Sub New()
    Init()
  End Sub
  ''' <summary>
  ''' Fetch an object from the database
  ''' </summary>
  ''' <param name="ID"></param>
  Public Sub New(ByVal ID As Integer)
    ' An ID of 0, or one with no matching row, leaves the object in its initial empty state; for
    ' example New(5) with no row 5 ends in Init.
    If ID = 0 OrElse Not FetchMe(CType(Nothing, SqlClient.SqlDataReader), "CustomerGroupID=" & ID, True) Then Init()
  End Sub
  ''' <summary>
  ''' Create a new object in memory
  ''' </summary>
  ''' <param name="Name"></param>
  Public Sub New(ByVal Name As String)
    Init()
    Me.Name = Name
  End Sub
  ''' <summary>
  ''' Dette er en kopi konstruktør, som lager et nytt objekt basert på et eksisterende
  ''' </summary>
  ''' <param name="original">Objektet som skal kopieres</param>
  Public Sub New(ByVal original As CustomerGroup)
    ' Copies the ID, name and number field by field, so no property change events are raised.
    mSqlId = "CustomerGroupID"
    mError = String.Empty
    mIsValid = True
    mID = original.mID
    mName = original.mName
    mCustomerGroupNo = original.mCustomerGroupNo
  End Sub
#End Region

#Region "Properties"

  ''' <summary>
  ''' Access the Name
  ''' </summary>
  <ALTALIOAttribute(0, "", 162, "Kundegruppenavn")> _
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(ByVal Value As String)
      ' The change event and revalidation happen only when ChangeProperty returns True.
      If ChangeProperty(mName, Value) Then
        OnPropertyChange("Name")
        ValidateMe()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Access the CustomerGroupNo
  ''' </summary>
  <ALTALIOAttribute(1, "", 118, "Kundegruppe nr")> _
  Public Property CustomerGroupNo As Integer
    Get
      Return mCustomerGroupNo
    End Get
    Set(ByVal Value As Integer)
      If Not mCustomerGroupNo = Value Then
        ' A nonzero number is looked up first; if group 7 exists, setting 7 loads that row into
        ' this object and the assignment below is skipped.
        If Value = 0 OrElse Not FetchMe(DirectCast(Nothing, SqlClient.SqlDataReader), "CustomerGroupNo=" & Value, True) Then
          ' With DenyCreate set, an unknown nonzero number raises a WarningException instead of
          ' being stored.
          If Value <> 0 AndAlso DenyCreate Then Throw New WarningException(GetClassName() & " ikke funnet")
          ChangeProperty(mCustomerGroupNo, Value)
          OnPropertyChange("CustomerGroupNo")
        End If
      End If
    End Set
  End Property
#End Region

#Region "Database Access"
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim ACommand As SqlClient.SqlCommand = SqlCon.CreateCommand
    ACommand.Parameters.AddWithValue("CustomerGroupID", mID)
    ACommand.CommandText = "delete from CustomerGroups where CustomerGroupID=@CustomerGroupID"
    Try
      ACommand.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' 547 is SQL Server's constraint conflict error, raised here when another table still refers
      ' to this group; it becomes a WarningException naming the group and the referring table.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Either runs its own query with the given filter, or reads the next row from a reader the
  ''' caller passes in, which lets several groups be loaded from one reader when CloseReader is
  ''' False.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim ACommand As SqlClient.SqlCommand = SqlCon.CreateCommand
      ACommand.CommandText = "Select CustomerGroupID, Name, CustomerGroupNo from CustomerGroups"
      If Filter <> "" Then ACommand.CommandText &= " where " & Filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      ' CloseConnection makes closing the reader also close the connection.
      SqlReader = ACommand.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      mID = SqlReader(0)
      ' A NULL name is read as an empty string, which then fails validation.
      mName = CStr(ObjectBase.IsNull(SqlReader(1), String.Empty))
      mCustomerGroupNo = SqlReader.GetInt32(2)

      If CloseReader Then SqlReader.Close()
      ' A loaded row counts as an existing, unchanged object, is revalidated, and raises a change
      ' event with an empty property name.
      SetObjectState(IObjectBase.ObjectStateEnum.exsist)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' With no row, the reader is closed whatever CloseReader says.
      SqlReader.Close()
      Return False
    End If
  End Function

  Protected Overrides Sub SaveMe()
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim ACommand As SqlClient.SqlCommand = SqlCon.CreateCommand
      ACommand.Parameters.AddWithValue("Name", mName)
      With ACommand.Parameters.Add("CustomerGroupNo", SqlDbType.Int) : .Value = CustomerGroupNo : End With
      ' An ID of 0 means the group is not stored yet, so it is inserted and the generated key is
      ' read back through the OUTPUT clause.
      If mID = 0 Then
        ACommand.CommandText = "Insert into CustomerGroups (Name, CustomerGroupNo) output inserted.CustomerGroupID Values (@Name, @CustomerGroupNo)"
        ChangeProperty(mID, Convert.ToInt32(ACommand.ExecuteScalar()))
        OnPropertyChange("ID")
        OnIdChanged()
      Else
        ACommand.Parameters.AddWithValue("CustomerGroupID", mID)
        ACommand.CommandText = "Update CustomerGroups set Name=@Name, CustomerGroupNo=@CustomerGroupNo where CustomerGroupID=@CustomerGroupID"
        ACommand.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      ' An invalid group is not written; the exception carries the validation message.
      Throw New WarningException("Kundegruppen er ikke gyldig" & ControlChars.CrLf & mError)
    End If
  End Sub

#End Region

#Region "Protected methods"
  Protected Sub ValidateMe()
    mError = String.Empty
    ' The only rule is a non-empty name; a name of spaces passes.
    If Not mName.Length > 0 Then mError = "Navn kan ikke være blankt"

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Protected Overrides Sub InitMe()
    mSqlId = "CustomerGroupID"
    mName = String.Empty
    ValidateMe()
  End Sub
  Protected Overrides Sub ClearMe()
    ' Unlike InitMe, ClearMe also resets the group number to 0.
    mName = String.Empty
    mCustomerGroupNo = 0
    ValidateMe()
  End Sub
#End Region

#Region " IDataErrorInfo Members "

  ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get

      Return String.Empty
    End Get
  End Property

#End Region

#Region " IComparable Members "

  Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Dim o As CustomerGroup = DirectCast(obj, CustomerGroup)
    ' Sorts by name using String.CompareTo; obj must be a CustomerGroup, or DirectCast throws an
    ' InvalidCastException.
    Return mName.CompareTo(o.mName)
  End Function

#End Region

  Public Overrides Function ToString() As String
    Return mName
  End Function
End Class
