' Represents one store department row from the Departments table, identified by a department
' number and a name, on top of the PELLANOR.ObjectBase lifecycle. Objects can be built empty, loaded
' by database key, or started with a name. Setting DepartmentNo doubles as a lookup: an existing
' department with that number is loaded into the object, and otherwise the number starts a new
' unsaved record unless creation is denied. ValidateMe requires a positive number and a non-blank
' name, and SaveMe writes only valid objects.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("DepartmentNo,Name", "Name")>
Public Class Department
  Inherits PELLANOR.ObjectBase

#Region "Members"
  Implements System.ComponentModel.IDataErrorInfo
  Private mDepartmentNo As Integer
  Private mName As String
  Private mError As String
#End Region

#Region "Constructors"

  Public Sub New()
    Init()
  End Sub

  Public Sub New(ByVal ID As Integer)
    ' An ID of 0, or one with no matching row, leaves a freshly initialised object; OrElse keeps
    ' FetchMe from running for 0.
    If ID = 0 OrElse FetchMe(Nothing, "DepartmentID=" & ID, True) = False Then
      Init()
    End If
  End Sub

  Public Sub New(ByVal Name As String)
    Init()
    Me.Name = Name
  End Sub

#End Region

#Region "Properties"
  <ALTALIOAttribute(PropertyType.Int, , 70, "Avd.Nr.")>
  Public Property DepartmentNo() As Integer
    Get
      Return mDepartmentNo
    End Get
    Set(ByVal value As Integer)
      If mDepartmentNo <> value Then
        ' Example: an object holding department 5 with ID 12 is set to 7. If department 7 exists,
        ' it is loaded whole, replacing number, name and ID. If not, and creation is allowed, the
        ' object is cleared to a new record with number 7 and a blank name, which stays invalid
        ' until a name is set.
        If FetchMe(Nothing, "DepartmentNo=" & value, True) = False Then
          ' With DenyCreate set, an unknown number clears the object instead of taking the number.
          If DenyCreate = True Then
            Clear()
          Else
            If mID <> 0 Then Clear()
            ChangeProperty(mDepartmentNo, value)
            OnPropertyChange("DepartmentNo")
            ValidateMe()
          End If
        End If
      End If
    End Set

  End Property


  <ALTALIOAttribute(PropertyType.Textbox, , 150, "Navn")>
  Public Property Name() As String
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

#End Region

#Region "Methods"

  Protected Overrides Sub ClearMe()
    mDepartmentNo = 0
    mName = String.Empty
  End Sub

  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim Cm As SqlClient.SqlCommand = SqlCon.CreateCommand

    Cm.Parameters.AddWithValue("DepartmentID", mID)
    Cm.CommandText = "Delete from Departments where DepartmentID=@DepartmentID"
    Try
      Cm.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      If ex.Number = 547 Then
        ' A constraint conflict (error 547) is reported with the department number in the message.
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDepartmentNo, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim Com As SqlClient.SqlCommand = SqlCon.CreateCommand
      Com.CommandText = "Select DepartmentID, DepartmentNo, Name from Departments"
      If Filter <> "" Then Com.CommandText &= " where " & Filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = Com.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read = True Then
      mID = SqlReader.GetInt32(0)
      mDepartmentNo = SqlReader.GetInt32(1)
      ' Columns are read without null checks, so DepartmentNo and Name must never be null in the
      ' table.
      mName = SqlReader.GetString(2)
      ' The reader is closed after one row only when CloseReader is set; otherwise it stays open
      ' for the caller to read further rows.
      If CloseReader Then SqlReader.Close()
      SetObjectState(IObjectBase.ObjectStateEnum.osLoaded)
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
    ' mSqlId is given the key column name used in these queries.
    mSqlId = "DepartmentID"
    mName = String.Empty
  End Sub

  Protected Overrides Sub SaveMe()
    If IsValid = True Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("DepartmentNo", mDepartmentNo)
      cmd.Parameters.AddWithValue("Name", mName)
      If mID = 0 Then
        cmd.CommandText = "Insert into Departments (DepartmentNo, Name) output inserted.DepartmentID values (@DepartmentNo, @Name)"
        ChangeProperty(mID, System.Convert.ToInt32(cmd.ExecuteScalar()))
        OnIdChanged()
        OnPropertyChange("ID")
      Else
        cmd.Parameters.AddWithValue("DepartmentID", mID)
        cmd.CommandText = "Update Departments set DepartmentNo=@DepartmentNo, Name=@name where DepartmentID=@DepartmentID"
        cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Det er en feil med avdeling " & mDepartmentNo)
    End If
  End Sub

  Protected Sub ValidateMe()
    mError = String.Empty
    If mDepartmentNo <= 0 Then
      mError = "Avdelingsnr må være et positivt tall"
    End If
    If mName = String.Empty Then
      ' Messages are joined with a line break, so when both rules fail the error lists both, and
      ' with only a blank name it starts with a line break.
      mError &= ControlChars.CrLf & "Navn kan ikke være blankt"
    End If
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

#End Region

#Region "ErrorHandling"
  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

#Region "Overrides"
  ''' <summary>
  ''' Returns the name, so string conversions show the department by its name.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return mName
  End Function
#End Region

End Class
