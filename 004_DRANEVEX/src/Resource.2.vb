' Maps one row of the Resources table (ResourceID, Name, Quantity) to an object that loads, saves
' and deletes itself through the inherited SqlCon connection. The constructors choose between a
' blank object and a database fetch. FetchMe fills the fields and resets change and validity
' state, and SaveMe inserts or updates depending on whether mID is still 0. mError is shared by
' ValidateMe, SaveMe and the IDataErrorInfo members, and it holds the only rule, which is that the
' name must not be empty.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient

<ALTALIOClassAttribute("ID,Name", "Name")> _
Public Class Resource
  Inherits ObjectBase
  Implements IDataErrorInfo
  Implements IComparable

#Region " Properties"

  Private mName As String
  <ALTALIOAttribute(PropertyType.Text, , 100, "Ressurs")> _
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(value As String)
      ' The Boolean from ChangeProperty gates notification and revalidation, so assigning the
      ' current name again raises nothing.
      If ChangeProperty(mName, value) Then
        OnPropertyChange("Name")
        ValidateMe()
      End If
    End Set
  End Property

  Private mQuantity As Integer
  <ALTALIOAttribute(PropertyType.Text, , 100, "Allokerbart antall")> _
  Public Property Quantity As Integer
    Get
      Return mQuantity
    End Get
    Set(value As Integer)
      If ChangeProperty(mQuantity, value) Then
        OnPropertyChange("Quantity")
      End If
    End Set
  End Property

#End Region

#Region " Constructors"

  Public Sub New()
    Init()
  End Sub

  Public Sub New(ByVal ID As Integer)
    ' OrElse skips the query for ID 0. For ID 7 the filter becomes "ResourceID=7", and if no row
    ' matches, the object falls back to Init as if it were new.
    If ID = 0 OrElse FetchMe(Nothing, "ResourceID=" & ID, True) = False Then
      Init()
    End If
  End Sub

  Public Sub New(ByVal Name As String)
    Init()
    Me.Name = Name
  End Sub

#End Region

#Region " Protected Methods"

  Protected Overrides Sub DeleteMe()
    Dim cmd As SqlCommand = SqlCon.CreateCommand
    cmd.Parameters.AddWithValue("ResourceID", mID)
    cmd.CommandText = "Delete from Resources where ResourceID=@ResourceID"

    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Try
      cmd.ExecuteNonQuery()
    Catch ex As SqlException
      ' SQL Server error 547 is a constraint conflict. It is rethrown as a WarningException naming
      ' this resource and the table parsed from the message, and other errors propagate unchanged.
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
    ' With no reader passed in, the method builds its own query. CommandBehavior.CloseConnection
    ' makes closing the reader also close SqlCon.
    If SqlReader Is Nothing Then
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.CommandText = "Select ResourceID, Name, Quantity from Resources"

      If Filter <> String.Empty Then
        cmd.CommandText &= " where " & Filter
      End If

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

      SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    ' A reader supplied by the caller is advanced one row per call, so passing CloseReader False
    ' lets a caller walk a multi-row result.
    If SqlReader.Read Then
      Dim IDChanged As Boolean = False
      If mID <> SqlReader.GetInt32(0) Then
        mID = SqlReader.GetInt32(0)
        IDChanged = True
      End If
      mName = IsNull(SqlReader.Item(1), String.Empty)
      ' A NULL Quantity loads as 1. A NULL Name loads as an empty string, which ValidateMe then
      ' flags.
      mQuantity = IsNull(SqlReader.Item(2), 1)

      If CloseReader Then SqlReader.Close()
      SetObjectState(ObjectStateEnum.Existing)
      SetIsChanged(False)
      ValidateMe()
      If IDChanged Then OnIdChanged()
      ' An empty property name signals that every property may have changed.
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' Running out of rows closes the reader even when CloseReader is False.
      SqlReader.Close()
      Return False
    End If

  End Function

  Protected Overrides Sub SaveMe()
    If Me.IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("Name", mName)
      cmd.Parameters.AddWithValue("Quantity", mQuantity)
      If mID = 0 Then
        ' Insert new
        cmd.CommandText = "Insert into Resources (Name, Quantity) " & _
          "output inserted.ResourceID Values (@Name, @Quantity)"
        ' The OUTPUT clause returns the generated ResourceID through ExecuteScalar. It becomes mID
        ' before the ID notifications fire.
        ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
        OnPropertyChange("ID")
        OnIdChanged()
      Else
        ' Update

        cmd.Parameters.AddWithValue("ResourceID", mID)
        cmd.CommandText = "Update Resources set Name=@Name, Quantity=@Quantity where ResourceID=@ResourceID"
        cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Ressursen er ikke gyldig" & vbNewLine & mError)
    End If
  End Sub

  Private mError As String

  Protected Sub ValidateMe()
    mError = String.Empty

    ' Only a zero-length name fails, so a name of spaces passes.
    If mName.Length <= 0 Then
      mError = "Navn kan ikke være blankt"
    End If

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

#End Region

#Region " Overrides"

  ''' <summary>
  ''' Override this function to add initialization that should take place
  ''' on new object creation and clearing of the object (Reset).
  ''' </summary>
  Protected Overrides Sub InitMe()
    mSqlId = "ResourceID"
    mName = String.Empty
    ' mError is preset so that a fresh object already reports the blank-name error before
    ' ValidateMe has run.
    mError = "Navn kan ikke være blankt"
    mIsValid = False
  End Sub

  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mError = "Navn kan ikke være blankt"
    SetIsValid(False)
  End Sub

#End Region

#Region " Interfaces"

  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
    ' DirectCast throws InvalidCastException for anything that is not a Resource. Ordering follows
    ' the culture-sensitive String.CompareTo on the names.
    Dim comp As Resource = DirectCast(obj, Resource)
    Return mName.CompareTo(comp.mName)
  End Function

  Public Overrides Function ToString() As String
    Return mName
  End Function

#End Region

End Class
