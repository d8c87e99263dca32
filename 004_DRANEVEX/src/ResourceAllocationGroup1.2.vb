' Represents a named group row in the ResourceAllocationGroup1s table. FetchMe fills the fields
' from a data reader, SaveMe inserts or updates depending on whether mID is 0, and DeleteMe
' removes the row. Each of them opens the shared SqlCon when it is closed and closes it
' afterwards. Validation runs after every name change and every fetch, which keeps mError and the
' valid flag in step, and SaveMe refuses to write an invalid object.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name", "Name")> Public Class ResourceAllocationGroup1
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo, IComparable
#Region " Class Code "

  Private mName As String
  Private mError As String
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New()
    Init()
  End Sub

  Public Sub New(ByVal ID As Integer)
    MyBase.new()
    ' An ID of 0, or an ID with no matching row, falls back to Init.
    If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationGroup1ID=" & ID, True) Then
      Init()
    End If
  End Sub

  Public Sub New(ByVal Name As String)
    MyBase.New()
    Init()
    Me.Name = Name
  End Sub
#End Region

#Region " Properties "
  <ALTALIOAttribute(, , 100, "Navn")>
  Public Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      ' Events and revalidation run only when ChangeProperty reports a change.
      If ChangeProperty(mName, value) Then
        OnPropertyChange("Name")
        ValidateMe()
      End If
    End Set
  End Property

#End Region

#Region " Standard methods "
  Protected Overrides Sub DeleteMe()
    Dim Cmd As SqlCommand = SqlCon.CreateCommand

    Cmd.Parameters.AddWithValue("ResourceAllocationGroup1ID", mID)
    Cmd.CommandText = "Delete from ResourceAllocationGroup1s where ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID"
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Try
      Cmd.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' SQL Server error 547 is a constraint conflict, such as another row still referring to this
      ' group. It becomes a WarningException that names the group and the table parsed from the
      ' error message, while other SQL errors are rethrown as they are.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub


  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim Changed As Boolean

    ' With no reader given, the query is built here with the filter appended as raw SQL text.
    ' CloseConnection makes closing the reader also close SqlCon.
    If SqlReader Is Nothing Then
      Dim Cmd As SqlCommand = SqlCon.CreateCommand

      Cmd.CommandText = "Select ResourceAllocationGroup1ID, Name from ResourceAllocationGroup1s"
      If Filter <> "" Then
        Cmd.CommandText &= " where " & Filter
      End If

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    ' A caller that passes its own reader with CloseReader False can keep calling FetchMe to walk
    ' further rows. When no row is left, the reader is closed and False is returned.
    If SqlReader.Read Then
      ' OnIdChanged is raised only when the loaded ID differs from the current one, so refetching
      ' the same row raises no ID event.
      If mID <> SqlReader.GetInt32(0) Then
        mID = SqlReader.GetInt32(0)
        Changed = True
      End If
      mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
      If CloseReader Then SqlReader.Close()

      SetObjectState(IObjectBase.ObjectStateEnum.IsClean)
      SetIsChanged(False)

      ValidateMe()

      If Changed Then
        OnIdChanged()
      End If

      OnPropertyChange(String.Empty)

      Return True
    Else
      SqlReader.Close()
      Return False
    End If
  End Function

  Protected Overrides Sub SaveMe()
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim Cmd As SqlCommand = SqlCon.CreateCommand
      Cmd.Parameters.AddWithValue("Name", mName)

      ' An mID of 0 marks an unsaved object. The OUTPUT clause returns the new identity through
      ' ExecuteScalar, and that value becomes mID.
      If mID = 0 Then
        Cmd.CommandText = "Insert into ResourceAllocationGroup1s (Name) output inserted.ResourceAllocationGroup1ID Values (@Name)"
        ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
        OnPropertyChange("ID")
        OnIdChanged()
      Else
        Cmd.Parameters.AddWithValue("ResourceAllocationGroup1ID", mID)
        Cmd.CommandText = "Update ResourceAllocationGroup1s set Name=@Name where ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID"
        Cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Ressursallokeringsgruppe1 er ikke gyldig" & ControlChars.CrLf & mError)
    End If
  End Sub

#End Region


#Region " Private Methods "

  Protected Sub ValidateMe()
    mError = String.Empty

    ' A blank name is the only validation rule.
    If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

#End Region

#Region " Overrides "
  Protected Overrides Sub InitMe()
    mSqlId = "ResourceAllocationGroup1ID"

    mName = String.Empty
    mError = "Navn kan ikke være blankt"

    mIsValid = False
  End Sub

  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mError = "Navn kan ikke være blankt"
    SetIsValid(False)
  End Sub
#End Region

#Region " IDataErrorInfo Members "

  Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' No per-column errors are reported, so bound controls see only the object-level Error text.
  ''' </summary>
  Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

#Region " IComparable "
  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' Orders groups by name with String.CompareTo, and obj must be a ResourceAllocationGroup1.
    Return mName.CompareTo(CType(obj, ResourceAllocationGroup1).mName)
  End Function

#End Region

#Region " methods "
  Public Overrides Function ToString() As String
    Return mName
  End Function

#End Region

End Class
