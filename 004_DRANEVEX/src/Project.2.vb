' Represents one row of the Projects table and loads, validates, saves and deletes it through the
' lifecycle hooks of the ObjectBase base class. It also derives money totals from the order lines
' tagged with the project's ID. UpdateOrders fills the four order sums with one query the first
' time any money property is read. The sums stay cached until FetchMe or ClearMe resets
' mOrdersFetched. ValidateMe runs after every change to the project number, the name or AutoNewNo,
' and SaveMe refuses to write while the object is invalid. The shared helpers GetIncome and
' GetExpences return detail rows, and GenerateExcelFile combines them with the totals into a
' report saved as a temporary .xls file.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports PELLANOR

''' <summary>
''' mID and mSqlId come from the base class; mID stays zero until a row is fetched or inserted, and
''' several methods branch on that zero.
''' </summary>
<ALTALIOClass("ProjectNo,Name,Description,Description2,Description3", "Name", "Prosjekt", "Prosjekter")>
Public Class Project
  Inherits Pellanor.ObjectBase
  Implements ComponentModel.IDataErrorInfo
  Implements IActivePassive


#Region "Class members"
  Private mStatus As ActivePassivEnum
  ''' <summary>
  ''' When true, SaveMe lets the database assign the project number, and ValidateMe accepts a number
  ''' of zero or less.
  ''' </summary>
  Private mAutoNewNo As Boolean
  Private mProjectNo As Integer
  Private mName As String
  Private mDescription As String
  Private mStartDate As Date
  ''' <summary>
  ''' Nothing in these nullable dates is written as DBNull by SaveMe and read back as Nothing by
  ''' FetchMe.
  ''' </summary>
  Private mStopDate As Date?
  Private mAgreedEndDate As Date?
  Private mDescription2 As String
  Private mDescription3 As String
  Private mDescription4 As String
  Private mDescription5 As String
  Private mAgreedPrice As Decimal
  Private mAdditionalPrice As Decimal
  ''' <summary>
  ''' The four order sums below are written only by UpdateOrders (or zeroed by ClearMe) and are
  ''' never saved to Projects.
  ''' </summary>
  Private mInvoicedAmount As Decimal
  Private mInvoicedCost As Decimal
  Private mOpenAmount As Decimal
  Private mOpenCost As Decimal
  ''' <summary>
  ''' Cache flag for the order sums: False means they must be queried again before the next read.
  ''' UpdateOrders sets it; FetchMe and ClearMe reset it.
  ''' </summary>
  Private mOrdersFetched As Boolean
#End Region


#Region "Contructors"
  Public Sub New()
    MyBase.New()
    Init()
  End Sub

  Public Sub New(ID As Integer)
    MyBase.New()
    ' Init runs only when there is nothing to load or no row matches, so a successful fetch is not
    ' overwritten by defaults.
    If ID = 0 OrElse Not FetchMe(Nothing, "ProjectID=" & ID, True) Then Init()
  End Sub

  Public Sub New(Name As String)
    MyBase.New()
    Init()
    ' Name is assigned through the property after Init, so validation and change notification run
    ' against initialized fields.
    Me.Name = Name
  End Sub

#End Region

#Region "Properties"
  <ALTALIOAttribute(PropertyType.Integer, "", 70, "Pro.Nr.")>
  Public Property ProjectNo() As Integer
    Get
      Return mProjectNo
    End Get
    Set
      ' If a project with the new number already exists, FetchMe turns this object into that
      ' project. For example, setting 1005 when row 1005 exists loads it. Only when no row matches
      ' is the number either refused by clearing (DenyCreate) or taken as a new number.
      If mProjectNo <> Value Then
        If Not FetchMe(Nothing, "ProjectNo=" & Value, True) Then
          If DenyCreate Then
            Clear()
          Else
            ' A nonzero ID means the object currently holds a stored project, so it is cleared
            ' first and that project's other values are not carried over to the new number.
            If mID Then Clear()
            ChangeProperty(mProjectNo, Value)
            Me.OnPropertyChange("ProjectNo")
            ValidateMe()
          End If
        End If
      End If
    End Set
  End Property

  <DRANEVEXAttribute(PropertyType.String, "", 150, "Navn", 1, "Prosjekt")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set
      ' Validation runs before the notification, so listeners that read Error or IsValid see the
      ' result for the new name.
      If ChangeProperty(mName, Value) Then
        ValidateMe()
        Me.OnPropertyChange("Name")
      End If
    End Set
  End Property

  <DRANEVEXAttribute(PropertyType.String, "", 150, "Beskrivelse", 2, "Prosjekt")>
  Public Property Description As String
    Get
      Return mDescription
    End Get
    Set
      ' The description setters skip ValidateMe because validation looks only at the project
      ' number, the name and AutoNewNo.
      If ChangeProperty(mDescription, Value) Then OnPropertyChange("Description")
    End Set
  End Property
  <DRANEVEXAttribute(PropertyType.String, "", 150, "Beskrivelse2", 3, "Prosjekt")>
  Public Property Description2 As String
    Get
      Return mDescription2
    End Get
    Set
      If ChangeProperty(mDescription2, Value) Then OnPropertyChange("Description2")
    End Set
  End Property
  <DRANEVEXAttribute(PropertyType.String, "", 150, "Beskrivelse3", 4, "Prosjekt")>
  Public Property Description3 As String
    Get
      Return mDescription3
    End Get
    Set
      If ChangeProperty(mDescription3, Value) Then OnPropertyChange("Description3")
    End Set
  End Property
  <DRANEVEXAttribute(PropertyType.String, "", 150, "Beskrivelse4", 5, "Prosjekt")>
  Public Property Description4 As String
    Get
      Return mDescription4
    End Get
    Set
      If ChangeProperty(mDescription4, Value) Then OnPropertyChange("Description4")
    End Set
  End Property
  <DRANEVEXAttribute(PropertyType.String, "", 150, "Beskrivelse5", 6, "Prosjekt")>
  Public Property Description5 As String
    Get
      Return mDescription5
    End Get
    Set
      If ChangeProperty(mDescription5, Value) Then OnPropertyChange("Description5")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.String, "d", 100, "Start dato")>
  Public Property StartDate As Date
    Get
      Return mStartDate
    End Get
    Set
      If ChangeProperty(mStartDate, Value) Then
        OnPropertyChange("StartDate")
      End If
    End Set
  End Property
  <ALTALIOAttribute(PropertyType.String, "d", 100, "StopDate")>
  Public Property StopDate As Date?
    Get
      Return mStopDate
    End Get
    Set
      If ChangeProperty(mStopDate, Value) Then
        OnPropertyChange("StopDate")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.String, "d", 100, "Avtalt ferdig")>
  Public Property AgreedEndDate As Date?
    Get
      Return mAgreedEndDate
    End Get
    Set
      If ChangeProperty(mAgreedEndDate, Value) Then
        OnPropertyChange("AgreedEndDate")
      End If
    End Set
  End Property

  Public Property AutoNewNo As Boolean
    Get
      Return mAutoNewNo
    End Get
    Set
      ' Toggling this flag changes whether a non-positive project number is an error, so the
      ' object is revalidated.
      If Value <> mAutoNewNo Then
        mAutoNewNo = Value
        ValidateMe()
        OnPropertyChange("AutoNewNo")
      End If
    End Set
  End Property

  Public Property Status As ActivePassivEnum Implements IActivePassive.Status
    Get
      Return mStatus
    End Get
    Set(value As ActivePassivEnum)
      If ChangeProperty(mStatus, value) Then
        OnPropertyChange("Status")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Avtalt pris")>
  Public Property AgreedPrice As Decimal
    Get
      Return mAgreedPrice
    End Get
    Set
      If ChangeProperty(mAgreedPrice, Value) Then
        OnPropertyChange("AgreedPrice")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Tillegspris")>
  Public Property AdditionalPrice As Decimal
    Get
      Return mAdditionalPrice
    End Get
    Set
      If ChangeProperty(mAdditionalPrice, Value) Then
        OnPropertyChange("AdditionalPrice")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Fakturert beløp")>
  Public ReadOnly Property InvoicedAmount As Decimal
    Get
      ' The first read after a load or clear queries the database. Later reads of any money
      ' property return the cached sums, even after SaveMe.
      RefreshOrders()
      Return mInvoicedAmount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Fakturert kost")>
  Public ReadOnly Property InvoicedCost As Decimal
    Get
      RefreshOrders()
      Return mInvoicedCost
    End Get
  End Property


  <ALTALIOAttribute(PropertyType.String, "n", 70, "Ufakturert beløp")>
  Public ReadOnly Property OpenAmount As Decimal
    Get
      RefreshOrders()
      Return mOpenAmount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Ufakturert kost")>
  Public ReadOnly Property OpenCost As Decimal
    Get
      RefreshOrders()
      Return mOpenCost
    End Get
  End Property


  <ALTALIOAttribute(PropertyType.String, "n", 70, "Beløp")>
  Public ReadOnly Property TotalAmount As Decimal
    Get
      RefreshOrders()
      ' Invoiced plus open, for example 8000 + 2000 = 10000.
      Return mInvoicedAmount + mOpenAmount
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Kost")>
  Public ReadOnly Property TotalCost As Decimal
    Get
      RefreshOrders()
      Return mInvoicedCost + mOpenCost
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.String, "n", 70, "Bidrag")>
  Public ReadOnly Property TotalIncome As Decimal
    Get
      RefreshOrders()
      ' Amounts minus costs, for example (8000 + 2000) - (5000 + 1000) = 4000.
      Return mInvoicedAmount + mOpenAmount - mInvoicedCost - mOpenCost
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.String, "0.0", 70, "DG")>
  Public ReadOnly Property TotalCoverage As Decimal
    Get
      RefreshOrders()
      ' A percentage of income over amount, for example 4000 / 10000 * 100 = 40. A zero total
      ' amount returns 0 instead of dividing by zero.
      If Me.TotalAmount Then Return Me.TotalIncome / Me.TotalAmount * 100 Else Return 0
    End Get
  End Property


  <ALTALIOAttribute(PropertyType.String, "n", 70, "Restbeløp")>
  Public ReadOnly Property RestAmount As Decimal
    Get
      RefreshOrders()
      ' The part of the agreed and additional price not yet covered by order lines, for example
      ' 12000 + 1000 - 10000 = 3000. The result is negative when order lines exceed the agreed
      ' total.
      Return Me.AgreedPrice + Me.AdditionalPrice - Me.TotalAmount
    End Get
  End Property

#End Region

#Region "Functions"

  Private Sub RefreshOrders()
    If mOrdersFetched = False Then UpdateOrders()
  End Sub

  ''' <summary>
  ''' Two one-row aggregate subqueries, a and b, are joined into a single result row, so all four
  ''' sums come from one round trip. A SUM over no matching lines is NULL, which the reads below
  ''' turn into 0.
  ''' </summary>
  Private Sub UpdateOrders()
    If mID > 0 Then
      Dim command As SqlClient.SqlCommand
      command = SqlCon.CreateCommand
      command.Parameters.AddWithValue("ProjectId", mID)
      ' Subquery a counts order type 2 only when it has an invoice number above zero, plus types 1
      ' and 3. Subquery b counts type 2 with invoice number 0, plus type 0. Cost is cost times
      ' count for each line.
      command.CommandText = "select a.netamount, a.cost, b.netamount, b.cost " &
        "from (select sum(netamount) as netamount, sum(cost*count) as cost " &
        "from orderlines " &
        "inner join orders on orderlines.orderid=orders.orderid " &
        "where ((orders.ordertype=2 and orders.invoiceno>0) or orders.ordertype in (1,3)) and orderlines.projectid=@projectid) as a," &
        "(select sum(netamount) as netamount, sum(cost*count) as cost " &
        "from orderlines " &
        "inner join orders on orderlines.orderid=orders.orderid " &
        "where ((orders.ordertype=2 and orders.invoiceno=0) or orders.ordertype=0) and orderlines.projectid=@projectid) as b"

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      ' CloseConnection makes closing the reader also close SqlCon.
      Dim thisReader As SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
      If thisReader.Read Then
        If thisReader.IsDBNull(0) Then mInvoicedAmount = 0 Else mInvoicedAmount = thisReader.GetDecimal(0)
        If thisReader.IsDBNull(1) Then mInvoicedCost = 0 Else mInvoicedCost = thisReader.GetDecimal(1)
        If thisReader.IsDBNull(2) Then mOpenAmount = 0 Else mOpenAmount = thisReader.GetDecimal(2)
        If thisReader.IsDBNull(3) Then mOpenCost = 0 Else mOpenCost = thisReader.GetDecimal(3)
      End If
      thisReader.Close()
      SqlCon.Close()
    Else
      ' mID=0
      mInvoicedAmount = 0
      mInvoicedCost = 0
      mOpenAmount = 0
      mOpenCost = 0
    End If
    ' The flag is set in both branches, so an object without an ID keeps reporting zeros without
    ' querying until FetchMe or ClearMe resets it.
    mOrdersFetched = True
  End Sub
  ''' <summary>
  ''' Returns the fields to a blank project with StartDate set to the current time, and clears the
  ''' order cache. mID is not touched here. With AutoNewNo off, the closing ValidateMe marks the
  ''' object invalid, because the number is 0 and the name is empty.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mProjectNo = 0
    mName = String.Empty
    mStatus = ActivePassivEnum.None
    mDescription = String.Empty
    mDescription2 = String.Empty
    mDescription3 = String.Empty
    mDescription4 = String.Empty
    mDescription5 = String.Empty
    mAdditionalPrice = 0
    mAgreedEndDate = Nothing
    mInvoicedAmount = 0
    mInvoicedCost = 0
    mOpenAmount = 0
    mOpenCost = 0
    mOrdersFetched = False
    mAgreedPrice = 0
    mStartDate = Now
    mStopDate = Nothing

    ValidateMe()
  End Sub
  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim command As SqlClient.SqlCommand
    command = SqlCon.CreateCommand
    command.Parameters.AddWithValue("ProjectID", mID)
    command.CommandText = "Delete from Projects where ProjectID=@ProjectID"
    Try
      command.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' Error 547 becomes a WarningException built from the cannot-delete-foreign-key text, with
      ' the project number and the table name taken from the error message. Any other SQL error is
      ' rethrown unchanged, and Finally closes the connection in every case.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mProjectNo, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Adds a status restriction unless the caller already mentions status anywhere in the filter, in
  ''' any case. For example, "Name like 'A%'" becomes "(status is null or status=0) and (Name like
  ''' 'A%')", and an empty filter becomes the status clause alone.
  ''' </summary>
  Public Overrides Function Fill(ByRef SqlReader As SqlClient.SqlDataReader, filter As String) As Boolean
    If filter <> "" AndAlso Not filter.ToLower.Contains("status") Then
      filter = "(status is null or status=0) and (" + filter + ")"
    ElseIf filter = "" Then
      filter = "status is null or status=0"
    End If
    Return MyBase.Fill(SqlReader, filter)
  End Function

  ''' <summary>
  ''' With no reader passed in, FetchMe builds its own query with the filter as a raw WHERE clause.
  ''' With a reader, it only advances it by one row. The column order in the SELECT must match the
  ''' ordinal reads below.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim command As SqlClient.SqlCommand
      command = SqlCon.CreateCommand
      command.CommandText = "Select ProjectID, ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice from Projects"
      If Filter <> "" Then
        command.CommandText += " where " + Filter
      End If
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = command.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      mID = SqlReader.GetInt32(0)
      mProjectNo = SqlReader.GetInt32(1)
      mName = SqlReader.GetString(2)
      If SqlReader.IsDBNull(3) Then mDescription = String.Empty Else mDescription = SqlReader.GetString(3)
      If SqlReader.IsDBNull(4) Then mDescription2 = String.Empty Else mDescription2 = SqlReader.GetString(4)
      If SqlReader.IsDBNull(5) Then mDescription3 = String.Empty Else mDescription3 = SqlReader.GetString(5)
      If SqlReader.IsDBNull(6) Then mDescription4 = String.Empty Else mDescription4 = SqlReader.GetString(6)
      If SqlReader.IsDBNull(7) Then mDescription5 = String.Empty Else mDescription5 = SqlReader.GetString(7)
      ' A NULL start date loads as the current time, the same default as InitMe and ClearMe.
      If SqlReader.IsDBNull(8) Then mStartDate = Now Else mStartDate = SqlReader.GetDateTime(8)
      If SqlReader.IsDBNull(9) Then mStopDate = Nothing Else mStopDate = SqlReader.GetDateTime(9)
      If SqlReader.IsDBNull(10) Then mStatus = ActivePassivEnum.None Else mStatus = SqlReader.GetInt32(10)
      If SqlReader.IsDBNull(11) Then mAgreedPrice = 0 Else mAgreedPrice = SqlReader.GetDecimal(11)
      If SqlReader.IsDBNull(12) Then mAgreedEndDate = Nothing Else mAgreedEndDate = SqlReader.GetDateTime(12)
      If SqlReader.IsDBNull(13) Then mAdditionalPrice = 0 Else mAdditionalPrice = SqlReader.GetDecimal(13)

      ' When CloseReader is False the reader stays open, so a caller that passed its own reader
      ' can keep reading further rows.
      If CloseReader Then SqlReader.Close()
      ' The cached sums belonged to the previous row, so they are re-queried for the newly loaded
      ' ID.
      mOrdersFetched = False
      ' State is marked persistent and unchanged before the notifications, so listeners see a
      ' clean loaded object.
      SetObjectState(IObjectBase.ObjectStateEnum.osPersistent)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty) ' All properties changed
      Return True
    Else
      ' When no row is found, the reader is closed whatever CloseReader says. The fields keep
      ' their previous values and the caller decides what to do from the False result.
      SqlReader.Close()
      Return False
    End If
  End Function
  ''' <summary>
  ''' Names the key column the base class uses, and gives the string fields empty values. The
  ''' closing ValidateMe records the blank-name error from the start.
  ''' </summary>
  Protected Overrides Sub InitMe()
    mSqlId = "ProjectID"
    mName = String.Empty
    mDescription = String.Empty
    mDescription2 = String.Empty
    mDescription3 = String.Empty
    mDescription4 = String.Empty
    mDescription5 = String.Empty
    mStartDate = Now
    ValidateMe()
  End Sub
  Protected Overrides Sub SaveMe()
    ' An invalid object is never written. The WarningException carries only the project number,
    ' while the details stay in Error.
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim command As SqlClient.SqlCommand
      command = SqlCon.CreateCommand
      ' One parameter set serves all three statements below. The auto-number insert ignores
      ' @ProjectNo, and @ProjectID is added only for the update.
      command.Parameters.AddWithValue("ProjectNo", mProjectNo)
      command.Parameters.AddWithValue("Name", mName)
      command.Parameters.AddWithValue("Description", mDescription)
      command.Parameters.AddWithValue("Description2", mDescription2)
      command.Parameters.AddWithValue("Description3", mDescription3)
      command.Parameters.AddWithValue("Description4", mDescription4)
      command.Parameters.AddWithValue("Description5", mDescription5)
      command.Parameters.AddWithValue("StartDate", mStartDate)
      command.Parameters.AddWithValue("StopDate", NothingToDBNull(mStopDate))
      command.Parameters.AddWithValue("Status", mStatus)
      command.Parameters.AddWithValue("AgreedPrice", mAgreedPrice)
      command.Parameters.AddWithValue("AgreedEndDate", NothingToDBNull(mAgreedEndDate))
      command.Parameters.AddWithValue("AdditionalPrice", mAdditionalPrice)

      If mID = 0 Then
        If mAutoNewNo Then
          ' The next number is computed inside the insert as the highest existing number plus one,
          ' for example 1042 gives 1043. An empty table starts at 1001. OUTPUT returns both the
          ' new ID and the assigned number, so the object matches the stored row.
          command.CommandText = "Insert into Projects (ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice) output inserted.ProjectID, inserted.ProjectNo select isnull(max(ProjectNo),1000)+1, @Name, @Description, @Description2, @Description3, @Description4, @Description5, @StartDate, @StopDate, @Status, @AgreedPrice, @AgreedEndDate, @AdditionalPrice from projects"
          Using thisReader As SqlClient.SqlDataReader = command.ExecuteReader
            thisReader.Read()
            ChangeProperty(mID, thisReader.GetInt32(0))
            ChangeProperty(mProjectNo, thisReader.GetInt32(1))
          End Using
          OnIdChanged()
          OnPropertyChange(String.Empty) ' All properties changed
        Else
          ' With a manual number only the ID is new, so only ID is announced.
          command.CommandText = "Insert into Projects (ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice) output inserted.ProjectID values (@ProjectNo, @Name, @Description, @Description2, @Description3, @Description4, @Description5, @StartDate, @StopDate, @Status, @AgreedPrice, @AgreedEndDate, @AdditionalPrice)"
          ChangeProperty(mID, Convert.ToInt32(command.ExecuteScalar))
          OnIdChanged()
          OnPropertyChange("ID")
        End If
      Else
        command.Parameters.AddWithValue("ProjectID", mID)
        command.CommandText = "Update Projects set ProjectNo=@ProjectNo, Name=@name, Description=@Description, Description2=@Description2, Description3=@Description3, Description4=@Description4, Description5=@Description5, StartDate=@StartDate, StopDate=@StopDate, Status=@Status, AgreedPrice=@AgreedPrice, AgreedEndDate=@AgreedEndDate, AdditionalPrice=@AdditionalPrice where ProjectID=@ProjectID"
        command.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Det er en feil med prosjekt " & mProjectNo)
    End If
  End Sub

  ''' <summary>
  ''' Messages accumulate in mError. The name message is always prefixed with a line break, so when
  ''' only the name fails, Error starts with a blank line. Example: number 0, AutoNewNo off and an
  ''' empty name give both messages and IsValid False.
  ''' </summary>
  Protected Sub ValidateMe()
    mError = String.Empty
    If mProjectNo <= 0 AndAlso mAutoNewNo = False Then mError = "Prosjektnr må være et positivt tall"
    If mName = String.Empty Then mError &= vbCrLf & "Navn kan ikke være blankt"

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Private mError As String
  Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Always empty, so bound controls get no per-column errors and only the whole-object Error
  ''' carries messages.
  ''' </summary>
  Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

  ''' <summary>
  ''' For example "1043 Bygg". Uses the fields directly, so no order query is triggered.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return mProjectNo & " " & mName
  End Function

  ''' <summary>
  ''' One row of GetIncome: an order type, invoice number and date group with its summed net amount.
  ''' </summary>
  Public Class IncomeDetail
    Public Property OrderType As OrderType
    Public Property InvoiceNo As Integer
    Public Property DateTime As Date
    Public Property Amount As Decimal
  End Class

  Public Class ExpenceDetail
    Public Property ArticleName As String
    Public Property ArticleNo As String
    Public Property DateTime As Date
    Public Property OrderNo As Integer
    Public Property Count As Decimal
    Public Property CostPrice As Decimal

    ''' <summary>
    ''' For example 3 × 250 = 750. This is the line cost that GenerateExcelFile writes to column G.
    ''' </summary>
    Public ReadOnly Property Cost As Decimal
      Get
        Return Count * CostPrice
      End Get
    End Property
  End Class
  ''' <summary>
  ''' Opens its own connection from Database.CurrentDatabase instead of using SqlCon. Lines of
  ''' orders with type above 0 are grouped by type, invoice number and invoice date, falling back to
  ''' the order date, and groups whose net sum is zero are dropped. An unsaved project gets an empty
  ''' list without a query.
  ''' </summary>
  Public Shared Function GetIncome(p As Project) As List(Of IncomeDetail)
    If p.ID > 0 Then
      Dim L As New List(Of IncomeDetail)
      Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
      Dim Command As SqlClient.SqlCommand = Con.CreateCommand
      Command.Parameters.AddWithValue("ProjectId", p.ID)
      Command.CommandText = "select Ordertype, InvoiceNo, isnull(orders.invoicedate,orders.orderdate), sum(netamount) as netamount " &
        "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
        "where orders.ordertype>0 and orderlines.projectid=@projectid " &
        "group by Ordertype, InvoiceNo, isnull(orders.invoicedate,orders.orderdate) " &
        "having sum(netamount)<>0"

      Con.Open()
      Dim Reader As SqlClient.SqlDataReader = Command.ExecuteReader
      Do While Reader.Read

        Dim IL As New IncomeDetail
        If Not Reader.IsDBNull(0) Then IL.OrderType = CType(Reader.GetInt32(0), OrderType)
        If Not Reader.IsDBNull(1) Then IL.InvoiceNo = Reader.GetInt32(1)
        If Not Reader.IsDBNull(2) Then IL.DateTime = Reader.GetDateTime(2)
        If Not Reader.IsDBNull(3) Then IL.Amount = Reader.GetDecimal(3)
        L.Add(IL)
      Loop
      Reader.Close()
      Con.Close()
      Return L
    Else
      Return New List(Of IncomeDetail)
    End If
  End Function

  ''' <summary>
  ''' Returns expense lines keyed by main group name. Only lines with a nonzero cost, or articles
  ''' flagged StockControl or AskCostPrice, are included. OrderNo receives orders.orderid, and an
  ''' unsaved project gets an empty dictionary.
  ''' </summary>
  Public Shared Function GetExpences(p As Project) As Dictionary(Of String, List(Of ExpenceDetail))
    If p.ID > 0 Then
      Dim D As New Dictionary(Of String, List(Of ExpenceDetail))
      Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
      Dim Command As SqlClient.SqlCommand = Con.CreateCommand
      Command.Parameters.AddWithValue("ProjectId", p.ID)
      Command.CommandText = "select Maingroups.Name, Articles.Name, Articles.ArticleNo, isnull(orders.invoicedate,orders.orderdate), orders.orderid, count, cost " &
        "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
        "inner join articles on orderlines.articleid=articles.articleid " &
        "left join maingroups on articles.maingroupid=maingroups.maingroupid " &
        "where orders.ordertype>0 and orderlines.projectid=@projectid and (cost<>0 or StockControl=1 or AskCostPrice=1) " &
        "order by Maingroups.MaingroupNo, Articles.Name"
      Con.Open()
      Dim Reader As SqlClient.SqlDataReader = Command.ExecuteReader

      Do While Reader.Read
        Dim MainGroupName As String
        ' Articles without a main group come through the left join as NULL and are collected under
        ' the empty-string key.
        If Reader.IsDBNull(0) Then
          MainGroupName = String.Empty
        Else
          MainGroupName = Reader.GetString(0)
        End If
        Dim El As New ExpenceDetail
        If Not Reader.IsDBNull(1) Then El.ArticleName = Reader.GetString(1)
        If Not Reader.IsDBNull(2) Then El.ArticleNo = Reader.GetString(2)
        If Not Reader.IsDBNull(3) Then El.DateTime = Reader.GetDateTime(3)
        If Not Reader.IsDBNull(4) Then El.OrderNo = Reader.GetInt32(4)
        If Not Reader.IsDBNull(5) Then El.Count = Reader.GetDecimal(5)
        If Not Reader.IsDBNull(6) Then El.CostPrice = Reader.GetDecimal(6)


        ' The first line of a group creates its list, and later lines append to it in query order.
        If D.ContainsKey(MainGroupName) Then
          D(MainGroupName).Add(El)
        Else
          D.Add(MainGroupName, New List(Of ExpenceDetail)({El}))
        End If
      Loop
      Reader.Close()
      Con.Close()
      Return D
    Else
      Return New Dictionary(Of String, List(Of ExpenceDetail))
    End If
  End Function

  ''' <summary>
  ''' Builds a one-sheet report that uses columns 0 to 6 (A to G). It contains the project fields, a
  ''' result row, income lines and expense groups with sum formulas, then sizes the columns and
  ''' saves to a temporary .xls path that is returned to the caller.
  ''' </summary>
  Public Shared Function GenerateExcelFile(p As Project) As String
    Dim Doc As New C1.C1Excel.C1XLBook
    Dim headingStyle As New C1.C1Excel.XLStyle(Doc) With
        {.Font = New Font("Segoe UI", 20)}
    Dim boldStyle As New C1.C1Excel.XLStyle(Doc) With
        {.Font = New Drawing.Font(Doc.DefaultFont, FontStyle.Bold)}
    Dim dateStyle As New C1.C1Excel.XLStyle(Doc) With {.Format = "dd.MM.yyyy"}
    Dim pricestyle As New C1.C1Excel.XLStyle(Doc) With {.Format = "# ##0.00"}
    Dim S As C1.C1Excel.XLSheet = Doc.Sheets(0)
    S.Name = "Prosjektrapport"
    S(0, 0).Value = "Prosjektrapport"
    S(0, 0).Style = headingStyle
    ' Merges the title across row 0, columns 0 to 6.
    S.MergedCells.Add(0, 0, 1, 7)

    S(2, 0).Value = "Prosjektnummer"
    S(2, 0).Style = boldStyle
    S(2, 1).Value = p.ProjectNo
    ' ActRow is the next free row index. Every section writes from it and advances it, so sections
    ' never overlap.
    Dim ActRow As Integer = 3
    If Not String.IsNullOrWhiteSpace(p.Name) Then
      ' The label text comes from the property's DRANEVEXAttribute, so it follows the caption set
      ' on the property. Rows appear only for non-blank values, so later rows shift up.
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Name", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Name
      ActRow += 1
    End If
    If Not String.IsNullOrWhiteSpace(p.Description) Then
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Description", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Description
      ActRow += 1
    End If
    If Not String.IsNullOrWhiteSpace(p.Description2) Then
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Description2", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Description2
      ActRow += 1
    End If
    If Not String.IsNullOrWhiteSpace(p.Description3) Then
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Description3", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Description3
      ActRow += 1
    End If
    If Not String.IsNullOrWhiteSpace(p.Description4) Then
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Description4", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Description4
      ActRow += 1
    End If
    If Not String.IsNullOrWhiteSpace(p.Description5) Then
      S(ActRow, 0).Value = CType(System.ComponentModel.TypeDescriptor.GetProperties(p).Find("Description5", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
      S(ActRow, 0).Style = boldStyle
      S.MergedCells.Add(ActRow, 1, 1, 6)
      S(ActRow, 1).Value = p.Description5
      ActRow += 1
    End If
    ' DateBase is the start-date row. In width sizing, column 1 is skipped from row 2 up to and
    ' including it, so long merged name and description values do not widen that column. For
    ' example, with a name and one description, DateBase is 5.
    Dim DateBase = ActRow
    S(ActRow, 0).Value = "Startdato"
    S(ActRow, 0).Style = boldStyle
    S(ActRow, 1).Value = p.StartDate
    S(ActRow, 1).Style = dateStyle
    ActRow += 1
    S(ActRow, 0).Value = "Avtalt ferdig"
    S(ActRow, 0).Style = boldStyle
    S(ActRow, 1).Value = p.AgreedEndDate
    S(ActRow, 1).Style = dateStyle
    ActRow += 1
    S(ActRow, 0).Value = "Avsluttet"
    S(ActRow, 0).Style = boldStyle
    S(ActRow, 1).Value = p.StopDate
    S(ActRow, 1).Style = dateStyle
    ActRow += 1
    S(ActRow, 0).Value = "Avtalt pris"
    S(ActRow, 0).Style = boldStyle
    S(ActRow, 1).Value = p.AgreedPrice
    S(ActRow, 1).Style = pricestyle
    ActRow += 1
    S(ActRow, 0).Value = "Tillegg"
    S(ActRow, 0).Style = boldStyle
    S(ActRow, 1).Value = p.AdditionalPrice
    S(ActRow, 1).Style = pricestyle
    ' Advancing by two leaves one blank row before the result section.
    ActRow += 2
    S(ActRow, 0).Value = "Prosjektresultat"
    S(ActRow, 0).Style = boldStyle
    ActRow += 1
    S(ActRow, 0).Value = "Dekningsgrad"
    ' TotalCoverage is a percentage, and the "%" format multiplies by 100, so 40 is stored as 0.4
    ' and shown as 40.00 %.
    S(ActRow, 1).Value = p.TotalCoverage / 100
    S(ActRow, 1).Style = New C1.C1Excel.XLStyle(Doc)
    S(ActRow, 1).Style.Format = "0.00 %"
    S(ActRow, 6).Value = p.TotalIncome
    ' The shared bold style is cloned before its format changes, so other bold cells keep the
    ' plain format.
    S(ActRow, 6).Style = boldStyle.Clone
    S(ActRow, 6).Style.Format = pricestyle.Format
    ' Puts a double bottom border under columns 0 to 6 of the result row. Each cell gets its own
    ' style copy, so the border does not spread to dateStyle, boldStyle or other cells sharing
    ' them.
    For I As Integer = 0 To 6
      If S(ActRow, I).Style Is Nothing Then
        S(ActRow, I).Style = New C1.C1Excel.XLStyle(Doc)
      Else
        S(ActRow, I).Style = S(ActRow, I).Style.Clone
      End If
      S(ActRow, I).Style.BorderBottom = C1.C1Excel.XLLineStyleEnum.[Double]
    Next
    ActRow += 2

    Dim Income = Project.GetIncome(p)
    If Income.Count > 0 Then
      S(ActRow, 0).Value = "Inntekt"
      S(ActRow, 0).Style = boldStyle
      S(ActRow, 2).Value = "Dato"
      S(ActRow, 2).Style = boldStyle
      S(ActRow, 6).Value = "Beløp"
      S(ActRow, 6).Style = boldStyle
      ActRow += 1
      For I As Integer = 0 To Income.Count - 1
        ' Only these four order types get a label. Any other type leaves column 0 of that row
        ' empty.
        Select Case Income(I).OrderType
          Case OrderType.Credit
            S(ActRow + I, 0).Value = "Faktura " & Income(I).InvoiceNo
          Case OrderType.Cash
            S(ActRow + I, 0).Value = "Kontant"
          Case OrderType.Webshop
            S(ActRow + I, 0).Value = "Webshop"
          Case OrderType.None
            S(ActRow + I, 0).Value = "Parkert"
        End Select
        S(ActRow + I, 2).Value = Income(I).DateTime
        S(ActRow + I, 2).Style = dateStyle
        S(ActRow + I, 6).Value = Income(I).Amount
        S(ActRow + I, 6).Style = pricestyle
      Next
      ActRow += Income.Count

      ' Sheet indexes are zero-based and Excel rows are one-based. For example, income at indexes
      ' 20 to 22 leaves ActRow at 23 and gives "=sum(G21:G23)", which covers exactly those rows.
      S(ActRow, 6).Value = 0
      S(ActRow, 6).Formula = "=sum(G" & ActRow - Income.Count + 1 & ":G" & ActRow & ")"
      S(ActRow, 6).Style = boldStyle.Clone
      S(ActRow, 6).Style.Format = pricestyle.Format

      ActRow += 1
    End If

    Dim expences = Project.GetExpences(p)
    If expences.Count > 0 Then
      For Each Group In expences
        ' Each group starts with a blank row and then its own header row.
        ActRow += 1
        S(ActRow, 0).Value = Group.Key
        S(ActRow, 0).Style = boldStyle
        S(ActRow, 1).Value = "Varenr"
        S(ActRow, 1).Style = boldStyle
        S(ActRow, 2).Value = "Dato"
        S(ActRow, 2).Style = boldStyle
        S(ActRow, 3).Value = "Ordrenr"
        S(ActRow, 3).Style = boldStyle
        S(ActRow, 4).Value = "Antall"
        S(ActRow, 4).Style = boldStyle
        S(ActRow, 5).Value = "Kostpris"
        S(ActRow, 5).Style = boldStyle
        S(ActRow, 6).Value = "Kost"
        S(ActRow, 6).Style = boldStyle
        ActRow += 1
        For Each El In Group.Value
          S(ActRow, 0).Value = El.ArticleName
          S(ActRow, 1).Value = El.ArticleNo
          S(ActRow, 2).Value = El.DateTime
          S(ActRow, 2).Style = dateStyle
          S(ActRow, 3).Value = El.OrderNo
          S(ActRow, 4).Value = El.Count
          S(ActRow, 5).Value = El.CostPrice
          S(ActRow, 5).Style = pricestyle
          S(ActRow, 6).Value = El.Cost
          S(ActRow, 6).Style = pricestyle
          ActRow += 1

        Next
        S(ActRow, 6).Value = 0
        ' Uses the same offset rule as the income total, summing only this group's rows in column
        ' G.
        S(ActRow, 6).Formula = "=sum(G" & ActRow - Group.Value.Count + 1 & ":G" & ActRow & ")"
        S(ActRow, 6).Style = boldStyle.Clone
        S(ActRow, 6).Style.Format = pricestyle.Format
        ActRow += 1
      Next
    End If
    ' Each column gets the pixel width of its widest rendered value, converted to twips. Measuring
    ' starts at row 2, so the merged title does not widen column A.
    For Colldx As Integer = 0 To 6
      Dim ColWidth = 0
      For CurRow As Integer = 2 To ActRow
        If Colldx = 1 AndAlso CurRow <= DateBase Then Continue For
        If S(CurRow, Colldx).Value IsNot Nothing Then
          Dim F As System.Drawing.Font = Doc.DefaultFont
          If S(CurRow, Colldx).Style IsNot Nothing AndAlso S(CurRow, Colldx).Style.Font IsNot Nothing Then F = S(CurRow, Colldx).Style.Font
          Dim TextToMeasure As String = S(CurRow, Colldx).Value.ToString
          Dim Style As C1.C1Excel.XLStyle = S(CurRow, Colldx).Style
          ' A formatted number is measured as displayed: the Excel format is converted to a .NET
          ' format, so "# ##0.00" is measured with its digits and separators rather than the raw
          ' value.
          If Style IsNot Nothing AndAlso Style.Format.Length > 0 AndAlso TypeOf S(CurRow, Colldx).Value Is IFormattable Then
            ' Format specified. Calculate width based on formatted text
            Dim numFormat As String = C1.C1Excel.XLStyle.FormatXLToDotNet(Style.Format)
            Dim numValue As IFormattable = CType(S(CurRow, Colldx).Value, IFormattable)
            TextToMeasure = numValue.ToString(numFormat, System.Globalization.CultureInfo.CurrentCulture)
          End If
          Dim S3 As Size = TextRenderer.MeasureText(TextToMeasure, F)
          If S3.Width > ColWidth Then ColWidth = S3.Width
        End If
      Next
      S.Columns(Colldx).Width = C1.C1Excel.C1XLBook.PixelsToTwips(CDbl(ColWidth))
    Next
    ' GetTempFileName creates an empty file, which is renamed to .xls so the saved file has an
    ' extension Excel recognizes. The file is not deleted here.
    Dim tempFile As String = System.IO.Path.GetTempFileName()
    System.IO.File.Move(tempFile, System.IO.Path.ChangeExtension(tempFile, "xls"))
    tempFile = System.IO.Path.ChangeExtension(tempFile, "xls")
    Doc.Save(tempFile)
    Doc.Dispose()
    Return tempFile
  End Function
End Class
