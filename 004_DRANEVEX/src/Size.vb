' Keeps one garment size record in step with the Sizes table. A constructor either loads a row by
' ID through FetchMe or leaves an empty record from Init, SaveMe inserts or updates the row, and
' DeleteMe removes it. Name is the only validated field, and its setter re-runs ValidateMe so
' IsValid and Error follow each edit. After a save, the shared SharedSaved event is raised, so
' listeners hear about saves made by any Size instance.
Imports System.Data.SqlClient
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("ID,Name,Code", "Name", "Størrelse", "Størrelser")>
Public Class Size
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo

  Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

  Public Sub New()
    Init()
  End Sub

  Public Sub New(ID As Integer)
    ' For an Integer, ID = Nothing means ID = 0, the ID of an unsaved record; 0, or an ID with no
    ' matching row, falls back to Init. New(12) loads with the filter "SizeID=12" and closes the
    ' reader at once.
    If ID = Nothing OrElse Not FetchMe(Nothing, "SizeID" & "=" & ID, True) Then Init()
  End Sub

  Private mName As String
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.All, "", 150, "Navn")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mName, value) Then
        ValidateMe()
        OnPropertyChange("Name")
      End If
    End Set
  End Property

  Private mCode As String
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.All, "", 70, "Kode")>
  Public Property Code As String
    Get
      Return mCode
    End Get
    Set(ByVal value As String)
      ' Code is not validated, so its setter skips ValidateMe.
      If ChangeProperty(mCode, value) Then
        OnPropertyChange("Code")
      End If
    End Set
  End Property

  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mCode = String.Empty
  End Sub

  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then
      SqlCon.Open()
    End If
    Dim cmd As SqlCommand = SqlCon.CreateCommand
    cmd.Parameters.AddWithValue("SizeID", mID)
    cmd.CommandText = "Delete from Sizes where SizeID=@SizeID"
    Try
      cmd.ExecuteNonQuery()
    Catch ex As SqlException
      ' SQL Server error 547 is a constraint conflict, such as another table still referencing
      ' this size. It becomes a WarningException carrying the ID and the table name taken from the
      ' error text; other SQL errors are rethrown unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                      mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' With no reader given, builds a query over Sizes with the optional filter, and
  ''' CommandBehavior.CloseConnection ties SqlCon's closing to the reader. The reader is returned
  ''' ByRef, so a caller can pass it back with CloseReader False to load one row per call; once no
  ''' row is left, the reader is closed and the result is False.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.CommandText = "Select SizeID, Name, Code from Sizes"
      If Filter <> "" Then
        cmd.CommandText &= " where " & Filter
      End If
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      mID = SqlReader.GetInt32(0)
      mName = SqlReader.GetString(1)
      mCode = PELLANOR.ObjectBase.IsNull(SqlReader.Item(2), String.Empty)
      If CloseReader Then
        SqlReader.Close()
      End If
      ' The loaded row is marked unchanged and validated before listeners are told that the ID and
      ' all fields changed.
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.OK)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      SqlReader.Close()
      Return False
    End If
  End Function

  Protected Overrides Sub InitMe()
    mSqlId = "SizeID"
    mName = String.Empty
    mCode = String.Empty
  End Sub

  Protected Overrides Sub SaveMe()
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("Name", mName)
      cmd.Parameters.AddWithValue("Code", mCode)
      ' An ID of 0 marks a record never saved; the insert's OUTPUT clause returns the new
      ' identity, which becomes mID.
      If mID = 0 Then
        cmd.CommandText = "Insert into Sizes (Name, Code) output inserted.SizeID values (@Name, @Code)"
        ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
        OnIdChanged()
        OnPropertyChange("ID")
      Else
        cmd.Parameters.AddWithValue("SizeID", mID)
        cmd.CommandText = "Update Sizes set Name=@name, Code=@Code where SizeID=@SizeID"
        cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Det er en feil med med ID " & mID)
    End If
    ' Raised only after a successful save; any exception from a handler is discarded so the save
    ' still completes.
    Try
      RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
    Catch ex As Exception

    End Try
  End Sub

  Private mError As String
  ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  Protected Sub ValidateMe()
    mError = String.Empty
    If mName = String.Empty Then
      mError = "Navn kan ikke være blankt"
    End If
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Overrides Function ToString() As String
    Return mName
  End Function

  ''' <summary>
  ''' Returns no per-column message; the Name error is reported only through Error.
  ''' </summary>
  ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

End Class
