' Represents one row of the PaymentTerms table: a name, a free-month flag, a month count and a day
' count, used to work out an invoice's due date. Constructors either start a blank term through
' Init or load one by ID through FetchMe. Property setters write through ChangeProperty and raise
' change notifications, and Name also revalidates. SaveMe inserts or updates depending on whether
' the ID is still zero, and refuses to save while validation has left an error in mError, which
' IDataErrorInfo.Error exposes.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
<ALTALIOClass("ID,Name,FreeMonth,Months,Days", "Name", "Betalingsbetingelse", "Betalingsbetingelser")>
Public Class PaymentTerm
  Inherits ObjectBase
  Implements IDataErrorInfo, IComparable
  Private mName As String
  Private mFreeMonth As Boolean
  Private mMonths As Integer
  Private mDays As Integer
  Private mError As String

  Public Sub New()
    MyBase.Init()
  End Sub
  Public Sub New(ID As Integer)
    ' An ID of zero, or an ID with no matching row, falls back to Init, so the caller gets a blank
    ' unsaved term rather than an exception.
    If ID = 0 OrElse Not FetchMe(Nothing, "PaymentTermID=" & ID, True) Then
      MyBase.Init()
    End If
  End Sub
  Public Sub New(Name As String)
    MyBase.Init()
    Me.Name = Name
  End Sub
  ''' <summary>
  ''' Copies the fields directly instead of going through the property setters, so no change
  ''' notifications are raised during the copy.
  ''' </summary>
  Public Sub New(original As PaymentTerm)
    mSqlId = "PaymentTermID"
    mError = String.Empty
    mIsValid = True
    mID = original.mID
    mName = original.mName
    mFreeMonth = original.mFreeMonth
    mMonths = original.mMonths
    mDays = original.mDays
  End Sub
  ''' <summary>
  ''' Navn
  ''' </summary>
  <Altalio(PropertyType.WinFormControl, "", 150, "Navn")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(value As String)
      If ChangeProperty(mName, value) Then
        OnPropertyChange("Name")
        ValidateMe()
      End If
    End Set
  End Property
  ''' <summary>
  ''' Månedsbetaling
  ''' </summary>
  <Altalio(PropertyType.WinFormControl, "", 60, "Fri mnd")>
  Public Property FreeMonth As Boolean
    Get
      Return mFreeMonth
    End Get
    Set
      If MyBase.ChangeProperty(mFreeMonth, Value) Then MyBase.OnPropertyChange("FreeMonth")
    End Set
  End Property
  ''' <summary>
  ''' Måneder
  ''' </summary>
  <Altalio(PropertyType.WinFormControl, "", 70, "Måneder")>
  Public Property Months As Integer
    Get
      Return mMonths
    End Get
    Set
      If MyBase.ChangeProperty(mMonths, Value) Then MyBase.OnPropertyChange("Months")
    End Set
  End Property
  ''' <summary>
  ''' Dage
  ''' </summary>
  <Altalio(PropertyType.WinFormControl, "", 70, "Dager")>
  Public Property Days As Integer
    Get
      Return mDays
    End Get
    Set
      If MyBase.ChangeProperty(mDays, Value) Then MyBase.OnPropertyChange("Days")
    End Set
  End Property

  ''' <summary>
  ''' With FreeMonth set, the date first moves to the last day of the invoice's own month. For an
  ''' invoice on the 15th, adding a month gives the 15th of the next month, and subtracting 15 days
  ''' steps back to the last day of the invoice month. Because AddMonths clamps to a shorter month,
  ''' a 31st also lands on its own month's end.
  ''' </summary>
  Public Function GetDueDate(InvoiceDate As Date) As Date
    Dim DueDate = InvoiceDate
    If mFreeMonth Then
      DueDate = DueDate.AddMonths(1)
      DueDate = DueDate.AddDays(-DueDate.Day)
    End If
    ' Months are added before days because AddMonths clamps the day of month. For example,
    ' FreeMonth with Months=1 and Days=10 gives month end, then one month later, then 10 more
    ' days.
    DueDate = DueDate.AddMonths(mMonths)
    DueDate = DueDate.AddDays(mDays)
    Return DueDate
  End Function
  ''' <summary> Forskudsbetaling
  ''' </summary>
  Public Function IsCOD() As Boolean
    ' True only when the due date would equal the invoice date, meaning no months, no days and no
    ' free month.
    If mDays = 0 AndAlso mMonths = 0 AndAlso Not FreeMonth Then Return True
    Return False
  End Function
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim SqlCmd = SqlCon.CreateCommand
    SqlCmd.Parameters.AddWithValue("PaymentTermID", mID)
    SqlCmd.CommandText = "delete from PaymentTerms where PaymentTermID=@PaymentTermID"
    Try
      SqlCmd.ExecuteNonQuery()
    Catch err As SqlException
      ' SQL Server error 547 is a constraint violation, for example when the term is still
      ' referenced elsewhere. It becomes a WarningException naming this term and the table parsed
      ' from the message. The Finally block closes the connection on every path.
      If err.Number = 547 Then 'Constraint error
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(err.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub
  ''' <summary>
  ''' With no reader supplied, the Filter text is appended as a raw WHERE clause. The reader is
  ''' opened with CloseConnection, so closing it also closes SqlCon. A caller can pass its own
  ''' reader with CloseReader False to load rows one after another.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
      SqlCmd.CommandText = "Select PaymentTermID, Name, FreeMonth, Months, Days from PaymentTerms"
      If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
      If SqlCon.State = System.Data.ConnectionState.Closed Then SqlCon.Open()
      SqlReader = SqlCmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      ' These ordinals follow the column order of the SELECT above.
      mID = SqlReader(0)
      mName = IsNull(SqlReader(1), String.Empty)
      mFreeMonth = IsNull(SqlReader(2), False)
      mMonths = IsNull(SqlReader(3), 0)
      mDays = IsNull(SqlReader(4), 0)
      If CloseReader Then SqlReader.Close()
      ' The object is marked persisted and unchanged before the notifications fire, so listeners
      ' see a clean state. The empty property name signals that every property changed.
      SetObjectState(IObjectBase.ObjectStateEnum.Persisted)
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
    mSqlId = "PaymentTermID"
    mName = String.Empty
    ValidateMe()
  End Sub
  Protected Overrides Sub ClearMe()
    mSqlId = "PaymentTermID"
    mName = String.Empty
    mFreeMonth = False
    mMonths = 0
    mDays = 0
    ValidateMe()
  End Sub
  Protected Overrides Sub SaveMe()
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim SqlCmd = SqlCon.CreateCommand
      SqlCmd.Parameters.AddWithValue("Name", mName)
      SqlCmd.Parameters.AddWithValue("FreeMonth", mFreeMonth)
      SqlCmd.Parameters.AddWithValue("Months", mMonths)
      SqlCmd.Parameters.AddWithValue("Days", mDays)

      ' An ID of zero means the row was never saved. The INSERT's OUTPUT clause returns the new
      ' identity value, and that value becomes the ID.
      If mID = 0 Then
        SqlCmd.CommandText = "Insert into PaymentTerms (Name, FreeMonth, Months, Days) output inserted.PaymentTermID Values (@Name, @FreeMonth, @Months, @Days)"
        ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
        OnPropertyChange("ID")
        OnIdChanged()
      Else
        SqlCmd.Parameters.AddWithValue("PaymentTermID", mID)
        SqlCmd.CommandText = "Update PaymentTerms set Name=@Name, FreeMonth=@FreeMonth, Months=@Months, Days=@Days where PaymentTermID=@PaymentTermID"
        SqlCmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Betalingsbetingelse er ikke gyldig" & vbCrLf & mError)
    End If
  End Sub
  ''' <summary>
  ''' The only rule is a non-blank Name. Item returns an empty string for every column, so errors
  ''' show up only at object level.
  ''' </summary>
  Protected Sub ValidateMe()
    mError = String.Empty
    If Name = String.Empty Then mError = "Navn kan ikke være blankt"
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub
  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property
  Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property
  Public Overrides Function ToString() As String
    Return mName
  End Function

  ''' <summary>
  ''' Sorts by Months and then by Days, ignoring FreeMonth and Name; for example, 1 month 10 days
  ''' sorts before 1 month 30 days, which sorts before 2 months 0 days. Passing anything other than
  ''' a PaymentTerm makes CType throw.
  ''' </summary>
  Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
    Dim i = mMonths.CompareTo(CType(obj, PaymentTerm).mMonths)
    If i = 0 Then 'If equal months, then sort by days.
      Return mDays.CompareTo(CType(obj, PaymentTerm).mDays)
    Else
      Return i
    End If
  End Function
End Class
