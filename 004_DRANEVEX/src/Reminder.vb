' Maps a reminder level, made of a name, a text and a day count, to a row of the Reminders table
' through the base object framework's fetch, save, delete, init and clear hooks. Property setters
' report changes through ChangeProperty and OnPropertyChange. ValidateMe keeps IsValid and the
' Error text in step with the single rule that the name is not empty. SaveMe refuses invalid
' objects, and the ID constructor falls back to defaults when no row matches.
Imports System.ComponentModel
<PELLANOR.ALTALIOClassAttribute("Days,Name,Text", "ID", "Purring", "Purringer")> _
Public Class Reminder
  Inherits PELLANOR.ObjectBase
  Implements System.IComparable
  Implements IDataErrorInfo

#Region " Properties "
  Private mName As String
  Private mText As String
  Private mDays As Integer
  Private mError As String

#End Region 'Properties
#Region " Constructors "
  Public Sub New()
    MyBase.Init()
  End Sub
  Public Sub New(ID As Integer)
    ' An ID of 0, or one with no matching row, leaves a fresh default object instead of failing.
    If ID = 0 OrElse Not Me.FetchMe(Nothing, "ReminderId=" & ID) Then MyBase.Init()
  End Sub
  Public Sub New(Name As String)
    MyBase.Init()
    Me.Name = Name
  End Sub
#End Region 'Constructors
#Region " Get and set methods "
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Navn")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(Value As String)
      ' Only Name revalidates on change, since it is the only field validation looks at.
      If Me.ChangeProperty(Of String)(mName, Value) Then
        Me.OnPropertyChange("Name")
        ValidateMe()
      End If
    End Set
  End Property
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 200, "Tekst")>
  Public Property Text As String
    Get
      Return mText
    End Get
    Set(Value As String)
      If Me.ChangeProperty(Of String)(mText, Value) Then
        Me.OnPropertyChange("Text")
      End If
    End Set
  End Property
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 70, "Dager")>
  Public Property Days As Integer
    Get
      Return mDays
    End Get
    Set(Value As Integer)
      If Me.ChangeProperty(Of Integer)(mDays, Value) Then
        Me.OnPropertyChange("Days")
      End If
    End Set
  End Property
#End Region 'CustomGetAndSet
#Region " Co methods "
  Protected Overrides Sub DeleteMe()
    Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
    cmd.Parameters.AddWithValue("ReminderId", mID)
    cmd.CommandText = "Delete from Reminders where ReminderId=@ReminderId"
    If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
    Try
      cmd.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' SQL Server error 547 is reported as a foreign-key conflict: it becomes a WarningException
      ' naming this reminder and the referencing table, while other SQL errors are rethrown
      ' unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      ' The connection is closed whether or not the delete succeeds.
      Me.SqlCon.Close()
    End Try
  End Sub
  Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, closeReader As Boolean) As Boolean
    ' Without a reader, one is opened here on the Reminders rows matching Filter, and
    ' CloseConnection ties the connection's lifetime to the reader. A passed-in reader is only
    ' advanced one row.
    If SqlReader Is Nothing Then
      Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
      cmd.CommandText = "Select ReminderId, Name, text, days from Reminders"
      If Filter <> "" Then cmd.CommandText &= " where " & Filter
      If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
      SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    Dim PrimaryKeyChanged As Boolean
    If SqlReader.Read Then
      If mID <> CInt(SqlReader.GetInt32(0)) Then
        mID = CInt(SqlReader.GetInt32(0))
        PrimaryKeyChanged = True
      End If
      mName = IsNull(SqlReader.GetValue(1), String.Empty)
      mText = IsNull(SqlReader.GetValue(2), String.Empty)
      ' Database nulls become empty text and 14 days, the same defaults as InitMe and ClearMe.
      mDays = IsNull(SqlReader.GetValue(3), 14)
      If CloseReader Then SqlReader.Close()
      ' Order matters: the loaded state and a cleared change flag come first, so the notifications
      ' that follow describe a clean loaded object; an empty property name signals that all
      ' properties changed.
      Me.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.LoadingOrLoaded)
      Me.SetIsChanged(False)
      Me.ValidateMe()
      If PrimaryKeyChanged Then Me.OnIdChanged()
      Me.OnPropertyChange(String.Empty)
      Return True
    Else
      ' With no row the reader is closed even when closeReader is False.
      SqlReader.Close()
      Return False
    End If
  End Function
  Protected Overrides Sub SaveMe()
    If Me.IsValid Then
      If Me.SqlCon.State = ConnectionState.Closed Then
        Me.SqlCon.Open()
      End If
      Dim cmd As SqlClient.SqlCommand = Me.SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("Name", mName)
      cmd.Parameters.AddWithValue("Text", mText)
      cmd.Parameters.AddWithValue("Days", mDays)
      If mID = 0 Then
        cmd.CommandText = "Insert into Reminders (Name, text, days) output inserted.ReminderId Values (@Name, @text, @days)"
        ' OUTPUT inserted.ReminderId returns the new key, which is stored through ChangeProperty
        ' and announced through both ID events.
        Me.ChangeProperty(Of Integer)(mID, Convert.ToInt32(cmd.ExecuteScalar))
        Me.OnPropertyChange("ID")
        Me.OnIdChanged()
      Else
        cmd.Parameters.AddWithValue("ReminderId", mID)
        cmd.CommandText = "Update Reminders set Name=@Name, text=@text, days=@days where ReminderId=@ReminderId"
        cmd.ExecuteNonQuery()
      End If
      Me.SqlCon.Close()
    Else
      Throw New WarningException("Purringen er ikke gyldig" & vbNewLine & mError)
    End If
  End Sub

  Protected Sub ValidateMe()
    ' mName must not be Nothing here; InitMe and ClearMe set it to empty before calling.
    mError = String.Empty
    If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
    If mError = String.Empty Then Me.SetIsValid(True) Else Me.SetIsValid(False)
  End Sub
  Protected Overrides Sub InitMe()
    mSqlId = "ReminderId"
    mName = String.Empty
    mDays = 14
    Me.ValidateMe()
  End Sub
  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mText = String.Empty
    mDays = 14
    Me.ValidateMe()
  End Sub
#End Region 'Co methods
#Region " Event handlers "
#End Region 'Event handlers
#Region " Extra Functions "
  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
    Get
      ' No per-column errors are reported; all validation text goes through Error.
      Return String.Empty
    End Get
  End Property
#End Region 'Extra Functions
#Region " IComparable "
  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' obj must be a Reminder; reminders are ordered by name using the string's culture-sensitive
    ' comparison.
    Return Me.mName.CompareTo(DirectCast(obj, Reminder).mName)
  End Function
#End Region 'IComparable

  Public Overrides Function ToString() As String
    Return Me.mName
  End Function
  Private Sub LinkedPropertyIDChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
    ' Marks the object changed when a linked object's ID changes.
    Me.SetIsChanged(True)
    Me.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
  End Sub
End Class
