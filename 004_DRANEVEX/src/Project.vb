' Represents one row of the Projects table as an editable business object built on ObjectBase.
' Property setters record changes through ChangeProperty, raise change notifications and re-run
' ValidateMe, while FetchMe, SaveMe, DeleteMe and ClearMe do the database work over the shared
' SqlCon connection. Sales and cost totals are not stored with the project: they are summed from
' order lines the first time any total is read, then cached until the next load or clear. Three
' shared functions read a project's income and its expenses by main group, and combine them with
' the project fields into a spreadsheet report saved to a temporary file.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ProjectNo,Name,Description,Description2,Description3", "Name", "Prosjekt", "Prosjekter")>
Public Class Project
    Inherits ObjectBase
    Implements IDataErrorInfo, PELLANOR.IActivePassive
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Loads the project with the given ProjectID. An ID of 0, or one that matches no row,
    ''' falls back to Init, so the caller gets a blank object rather than an exception.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "ProjectID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Starts an unsaved project with only the name set. Setting a non-empty name runs
    ''' validation, but the object stays invalid until a positive ProjectNo is given or
    ''' AutoNewNo is turned on.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    Private mStatus As ActivePassivEnum
    ''' <summary>
    ''' When set, a new project takes its number from the database on insert instead of from
    ''' ProjectNo, and a zero or negative number passes validation.
    ''' </summary>
    Private mAutoNewNo As Boolean
    Private mProjectNo As Integer
    Private mName As String
    Private mDescription As String
    Private mStartDate As DateTime
    Private mStopDate As Nullable(Of DateTime)
    Private mAgreedEndDate As Nullable(Of DateTime)
    Private mDescription2 As String
    Private mDescription3 As String
    Private mDescription4 As String
    Private mDescription5 As String
    Private mAgreedPrice As Decimal
    Private mAdditionalPrice As Decimal
    ''' <summary>
    ''' Cached order-line totals filled by UpdateOrders. They are read only through properties
    ''' that call RefreshOrders first, so they are never used before they are loaded.
    ''' </summary>
    Private mInvoicedAmount As Decimal
    Private mInvoicedCost As Decimal
    Private mOpenAmount As Decimal
    Private mOpenCost As Decimal
    ''' <summary>
    ''' True once the four cached totals reflect the database. FetchMe and ClearMe reset it so
    ''' that the next read of a total runs the query again.
    ''' </summary>
    Private mOrdersFetched As Boolean
    ''' <summary>
    ''' Validation text built by ValidateMe and exposed through IDataErrorInfo.Error. An empty
    ''' string means the object is valid.
    ''' </summary>
    Private mError As String

    <ALTALIOAttribute(PropertyType.Key, "", 70, "Pro.Nr.")>
    Public Property ProjectNo() As Integer
        Get
            Return mProjectNo
        End Get
        Set(ByVal value As Integer)
            If mProjectNo <> value Then
                ' Entering a number that already exists switches this object to that project:
                ' FetchMe overwrites every field and marks the object as unchanged.
                If Not FetchMe(Nothing, "ProjectNo=" & value, True) Then
                    ' No project has this number. When DenyCreate is set, the object is
                    ' cleared instead of taking the number.
                    If DenyCreate Then
                        Clear()
                    Else
                        ' If a saved project is loaded, it is cleared first so that its other
                        ' fields are not carried over to the new number. An object with mID 0
                        ' keeps the fields already typed in.
                        If mID <> 0 Then Clear()
                        ChangeProperty(mProjectNo, value)
                        OnPropertyChange("ProjectNo")
                        ValidateMe()
                    End If
                End If
            End If
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Navn", 1, "Prosjekt")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Validation and notification run only when ChangeProperty reports a real change,
            ' so assigning the current name again does nothing.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Beskrivelse", 2, "Prosjekt")>
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            ' The description fields are optional and are not validated. A change only raises
            ' a notification.
            If ChangeProperty(mDescription, value) Then OnPropertyChange("Description")
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Beskrivelse2", 3, "Prosjekt")>
    Public Property Description2() As String
        Get
            Return mDescription2
        End Get
        Set(value As String)
            If ChangeProperty(mDescription2, value) Then OnPropertyChange("Description2")
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Beskrivelse3", 4, "Prosjekt")>
    Public Property Description3() As String
        Get
            Return mDescription3
        End Get
        Set(value As String)
            If ChangeProperty(mDescription3, value) Then OnPropertyChange("Description3")
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Beskrivelse4", 5, "Prosjekt")>
    Public Property Description4() As String
        Get
            Return mDescription4
        End Get
        Set(value As String)
            If ChangeProperty(mDescription4, value) Then OnPropertyChange("Description4")
        End Set
    End Property

    <DRANEVEX(PropertyType.Normal, "", 150, "Beskrivelse5", 6, "Prosjekt")>
    Public Property Description5() As String
        Get
            Return mDescription5
        End Get
        Set(value As String)
            If ChangeProperty(mDescription5, value) Then OnPropertyChange("Description5")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "Start dato")>
    Public Property StartDate() As DateTime
        Get
            Return mStartDate
        End Get
        Set(value As DateTime)
            If ChangeProperty(mStartDate, value) Then OnPropertyChange("StartDate")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "StopDate")>
    Public Property StopDate() As Nullable(Of DateTime)
        Get
            Return mStopDate
        End Get
        Set(value As Nullable(Of DateTime))
            ' Nothing means the project has not ended. SaveMe converts it to a database NULL.
            If ChangeProperty(mStopDate, value) Then OnPropertyChange("StopDate")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "Avtalt ferdig")>
    Public Property AgreedEndDate() As Nullable(Of DateTime)
        Get
            Return mAgreedEndDate
        End Get
        Set(value As Nullable(Of DateTime))
            If ChangeProperty(mAgreedEndDate, value) Then OnPropertyChange("AgreedEndDate")
        End Set
    End Property

    Public Property AutoNewNo() As Boolean
        Get
            Return mAutoNewNo
        End Get
        Set(ByVal value As Boolean)
            ' Changing this flag re-runs validation because it decides whether a ProjectNo of
            ' zero or less is accepted.
            If value <> mAutoNewNo Then
                mAutoNewNo = value
                ValidateMe()
                OnPropertyChange("AutoNewNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Implements IActivePassive. Fill leaves out rows whose status column is neither NULL nor
    ''' 0, unless the caller's filter mentions status.
    ''' </summary>
    Public Property Status As ActivePassivEnum Implements IActivePassive.Status
        Get
            Return mStatus
        End Get
        Set(value As ActivePassivEnum)
            If ChangeProperty(mStatus, value) Then OnPropertyChange("Status")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Avtalt pris")>
    Public Property AgreedPrice() As Decimal
        Get
            Return mAgreedPrice
        End Get
        Set(value As Decimal)
            If ChangeProperty(mAgreedPrice, value) Then OnPropertyChange("AgreedPrice")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Tillegspris")>
    Public Property AdditionalPrice() As Decimal
        Get
            Return mAdditionalPrice
        End Get
        Set(value As Decimal)
            If ChangeProperty(mAdditionalPrice, value) Then OnPropertyChange("AdditionalPrice")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Fakturert beløp")>
    Public ReadOnly Property InvoicedAmount() As Decimal
        Get
            ' Each total reads the cache, so the order lines are queried only on the first
            ' access after a load or clear.
            RefreshOrders()
            Return mInvoicedAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Fakturert kost")>
    Public ReadOnly Property InvoicedCost() As Decimal
        Get
            RefreshOrders()
            Return mInvoicedCost
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Ufakturert beløp")>
    Public ReadOnly Property OpenAmount() As Decimal
        Get
            RefreshOrders()
            Return mOpenAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Ufakturert kost")>
    Public ReadOnly Property OpenCost() As Decimal
        Get
            RefreshOrders()
            Return mOpenCost
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Beløp")>
    Public ReadOnly Property TotalAmount() As Decimal
        Get
            RefreshOrders()
            ' Sum of the invoiced and open net amounts. For example, 1000 invoiced plus 500
            ' open gives 1500.
            Return mInvoicedAmount + mOpenAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Kost")>
    Public ReadOnly Property TotalCost() As Decimal
        Get
            RefreshOrders()
            Return mInvoicedCost + mOpenCost
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Bidrag")>
    Public ReadOnly Property TotalIncome() As Decimal
        Get
            RefreshOrders()
            ' Contribution is all net amounts minus all costs. With 1500 in amounts and 900 in
            ' costs it is 600.
            Return mInvoicedAmount + mOpenAmount - mInvoicedCost - mOpenCost
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.0", 70, "DG")>
    Public ReadOnly Property TotalCoverage() As Decimal
        Get
            RefreshOrders()
            ' Returns 0 when the project has no sales, to avoid dividing by zero. Otherwise it
            ' returns contribution over amount as a percentage, so 600 of 1500 gives 40.
            If TotalAmount <> 0 Then
                Return TotalIncome / TotalAmount * 100
            Else
                Return 0
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 70, "Restbeløp")>
    Public ReadOnly Property RestAmount() As Decimal
        Get
            RefreshOrders()
            ' Amount left to bill against the agreement. Agreed 2000 plus additional 300,
            ' minus a total of 1500, leaves 800. The result goes negative when sales exceed
            ' the agreed prices.
            Return AgreedPrice + AdditionalPrice - TotalAmount
        End Get
    End Property

    ''' <summary>
    ''' Lazy loader shared by every total property. The totals change only when FetchMe or
    ''' ClearMe resets mOrdersFetched, not when order lines change elsewhere.
    ''' </summary>
    Private Sub RefreshOrders()
        If Not mOrdersFetched Then UpdateOrders()
    End Sub

    ''' <summary>
    ''' Computes invoiced and open totals in one round trip. Each of the two subqueries
    ''' aggregates to exactly one row and the two are cross joined, so Reader.Read returns a row
    ''' even when the project has no order lines.
    ''' </summary>
    Private Sub UpdateOrders()
        ' An unsaved project (mID 0) gets zero for all four totals without a query.
        If mID > 0 Then
            Dim Command As SqlClient.SqlCommand = SqlCon.CreateCommand
            Command.Parameters.AddWithValue("ProjectId", mID)
            ' Subquery a covers lines on type 2 orders that have an invoice number, plus types
            ' 1 and 3. Subquery b covers type 2 orders with invoice number 0, plus type 0.
            ' Cost is summed as cost times count per line.
            Command.CommandText = "select a.netamount, a.cost, b.netamount, b.cost" _
                & " from (select sum(netamount) as netamount, sum(cost*count) as cost" _
                    & " from orderlines" _
                        & " inner join orders on orderlines.orderid=orders.orderid" _
                    & " where ((orders.ordertype=2 and orders.invoiceno>0) or orders.ordertype in (1,3)) and orderlines.projectid=@projectid) as a," _
                & "(select sum(netamount) as netamount, sum(cost*count) as cost" _
                    & " from orderlines" _
                        & " inner join orders on orderlines.orderid=orders.orderid" _
                    & " where ((orders.ordertype=2 and orders.invoiceno=0) or orders.ordertype=0) and orderlines.projectid=@projectid) as b"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            Dim Reader As SqlClient.SqlDataReader = Command.ExecuteReader(CommandBehavior.CloseConnection)

            If Reader.Read Then
                ' SUM returns NULL when no line matches a subquery. Each of the four columns
                ' maps that NULL to zero.
                If Reader.IsDBNull(0) Then
                    mInvoicedAmount = 0
                Else
                    mInvoicedAmount = Reader.GetDecimal(0)
                End If
                If Reader.IsDBNull(1) Then
                    mInvoicedCost = 0
                Else
                    mInvoicedCost = Reader.GetDecimal(1)
                End If
                If Reader.IsDBNull(2) Then
                    mOpenAmount = 0
                Else
                    mOpenAmount = Reader.GetDecimal(2)
                End If
                If Reader.IsDBNull(3) Then
                    mOpenCost = 0
                Else
                    mOpenCost = Reader.GetDecimal(3)
                End If
            End If

            ' The connection is closed here as well as through the reader, so SqlCon is left
            ' closed for the other methods, which open it only when they find it closed.
            Reader.Close()
            SqlCon.Close()
        Else
            mInvoicedAmount = 0
            mInvoicedCost = 0
            mOpenAmount = 0
            mOpenCost = 0
        End If
        ' Set on both paths so that an unsaved project does not retry on every property read.
        mOrdersFetched = True
    End Sub

    ''' <summary>
    ''' Resets every field to a blank project, with Now as the start date and Active status, and
    ''' drops the cached totals. mID and mAutoNewNo are not touched here. Validation then fails
    ''' because the name is empty.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mProjectNo = 0
        mName = String.Empty
        mStatus = ActivePassivEnum.Active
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

    ''' <summary>
    ''' Deletes the row by ProjectID. The Finally block closes the connection whether the delete
    ''' succeeds or throws.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Command As SqlClient.SqlCommand = SqlCon.CreateCommand
        Command.Parameters.AddWithValue("ProjectID", mID)
        Command.CommandText = "Delete from Projects where ProjectID=@ProjectID"
        Try
            Command.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL error 547 is turned into a WarningException whose text names the project
            ' number and the table parsed from the server message. Any other SQL error is
            ' rethrown unchanged.
            Const constraintNumber As Int32 = 547
            If ex.Number = constraintNumber Then
                Throw New WarningException(
                    String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                  mProjectNo,
                                  PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Limits list loads to rows whose status is NULL or 0, unless the filter already contains
    ''' the word status in any letter case. For example, Name like 'A%' becomes (status is null
    ''' or status=0) and (Name like 'A%'). The parentheses keep an OR inside the caller's filter
    ''' from overriding the status condition.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String) As Boolean
        If filter <> "" Then
            If Not filter.ToLower.Contains("status") Then filter = "(status is null or status=0) and (" & filter & ")"
        Else
            filter = "status is null or status=0"
        End If
        Return MyBase.Fill(SqlReader, filter)
    End Function

    ''' <summary>
    ''' Reads one project row, either from a reader supplied by the caller or, when SqlReader is
    ''' Nothing, from a new query on Projects restricted by the given SQL text. A new reader is
    ''' handed back through the ByRef argument. The ordinal reads below depend on the column
    ''' order of this SELECT.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Command As SqlClient.SqlCommand = SqlCon.CreateCommand
            Command.CommandText = "Select ProjectID, ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice from Projects"
            If Filter <> "" Then Command.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Command.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' ProjectID, ProjectNo and Name are read without a NULL check. Every other column has
        ' a default for NULL.
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mProjectNo = SqlReader.GetInt32(1)
            mName = SqlReader.GetString(2)
            If SqlReader.IsDBNull(3) Then
                mDescription = String.Empty
            Else
                mDescription = SqlReader.GetString(3)
            End If
            If SqlReader.IsDBNull(4) Then
                mDescription2 = String.Empty
            Else
                mDescription2 = SqlReader.GetString(4)
            End If
            If SqlReader.IsDBNull(5) Then
                mDescription3 = String.Empty
            Else
                mDescription3 = SqlReader.GetString(5)
            End If
            If SqlReader.IsDBNull(6) Then
                mDescription4 = String.Empty
            Else
                mDescription4 = SqlReader.GetString(6)
            End If
            If SqlReader.IsDBNull(7) Then
                mDescription5 = String.Empty
            Else
                mDescription5 = SqlReader.GetString(7)
            End If
            ' A NULL start date falls back to the current time, the same default a new project
            ' gets.
            If SqlReader.IsDBNull(8) Then
                mStartDate = Now
            Else
                mStartDate = SqlReader.GetDateTime(8)
            End If
            If SqlReader.IsDBNull(9) Then
                mStopDate = Nothing
            Else
                mStopDate = SqlReader.GetDateTime(9)
            End If
            If SqlReader.IsDBNull(10) Then
                mStatus = ActivePassivEnum.Active
            Else
                ' The integer column is assigned directly to the enum field.
                mStatus = SqlReader.GetInt32(10)
            End If
            If SqlReader.IsDBNull(11) Then
                mAgreedPrice = 0
            Else
                mAgreedPrice = SqlReader.GetDecimal(11)
            End If
            If SqlReader.IsDBNull(12) Then
                mAgreedEndDate = Nothing
            Else
                mAgreedEndDate = SqlReader.GetDateTime(12)
            End If
            If SqlReader.IsDBNull(13) Then
                mAdditionalPrice = 0
            Else
                mAdditionalPrice = SqlReader.GetDecimal(13)
            End If

            ' CloseReader is False when the caller is walking a multi-row reader and will read
            ' further rows itself.
            If CloseReader Then SqlReader.Close()

            ' A freshly loaded project must query its totals again. It is marked as a saved
            ' object with no pending changes before listeners are told about the new ID and
            ' about a change with an empty property name.
            mOrdersFetched = False
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            ' No matching row: the reader is closed even when the caller supplied it, and the
            ' fields keep their previous values.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets mSqlId to ProjectID, gives the string fields empty values and sets the start date
    ''' to now, while numeric fields keep their defaults. Validation then flags the new object
    ''' invalid until it has a name.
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
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Command As SqlClient.SqlCommand = SqlCon.CreateCommand
            Command.Parameters.AddWithValue("ProjectNo", mProjectNo)
            Command.Parameters.AddWithValue("Name", mName)
            Command.Parameters.AddWithValue("Description", mDescription)
            Command.Parameters.AddWithValue("Description2", mDescription2)
            Command.Parameters.AddWithValue("Description3", mDescription3)
            Command.Parameters.AddWithValue("Description4", mDescription4)
            Command.Parameters.AddWithValue("Description5", mDescription5)
            Command.Parameters.AddWithValue("StartDate", mStartDate)
            ' NothingToDBNull is applied to the nullable dates so those columns receive NULL
            ' when no date is set.
            Command.Parameters.AddWithValue("StopDate", NothingToDBNull(mStopDate))
            Command.Parameters.AddWithValue("Status", mStatus)
            Command.Parameters.AddWithValue("AgreedPrice", mAgreedPrice)
            Command.Parameters.AddWithValue("AgreedEndDate", NothingToDBNull(mAgreedEndDate))
            Command.Parameters.AddWithValue("AdditionalPrice", mAdditionalPrice)

            If mID = 0 Then
                If mAutoNewNo Then
                    ' The number is computed in the same statement as one more than the
                    ' highest existing ProjectNo, and isnull makes an empty table start at
                    ' 1001. With a highest number of 1042, the new project gets 1043.
                    ' Selecting aggregates from projects yields exactly one row, and OUTPUT
                    ' returns the new ProjectID and ProjectNo.
                    Command.CommandText = "Insert into Projects (ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice) output inserted.ProjectID, inserted.ProjectNo select isnull(max(ProjectNo),1000)+1, @Name, @Description, @Description2, @Description3, @Description4, @Description5, @StartDate, @StopDate, @Status, @AgreedPrice, @AgreedEndDate, @AdditionalPrice from projects"
                    Using Reader As SqlClient.SqlDataReader = Command.ExecuteReader
                        Reader.Read()
                        ' Both values come back from the database, so the object learns its
                        ' generated number here. It then signals the new ID and a change to
                        ' all properties.
                        ChangeProperty(mID, Reader.GetInt32(0))
                        ChangeProperty(mProjectNo, Reader.GetInt32(1))
                    End Using
                    OnIdChanged()
                    OnPropertyChange("")
                Else
                    Command.CommandText = "Insert into Projects (ProjectNo, Name, Description, Description2, Description3, Description4, Description5, StartDate, StopDate, Status, AgreedPrice, AgreedEndDate, AdditionalPrice) output inserted.ProjectID values (@ProjectNo, @Name, @Description, @Description2, @Description3, @Description4, @Description5, @StartDate, @StopDate, @Status, @AgreedPrice, @AgreedEndDate, @AdditionalPrice)"
                    ' OUTPUT inserted.ProjectID makes the new key the single scalar result.
                    ChangeProperty(mID, Convert.ToInt32(Command.ExecuteScalar()))
                    OnIdChanged()
                    OnPropertyChange("ID")
                End If
            Else
                Command.Parameters.AddWithValue("ProjectID", mID)
                Command.CommandText = "Update Projects set ProjectNo=@ProjectNo, Name=@name, Description=@Description, Description2=@Description2, Description3=@Description3, Description4=@Description4, Description5=@Description5, StartDate=@StartDate, StopDate=@StopDate, Status=@Status, AgreedPrice=@AgreedPrice, AgreedEndDate=@AgreedEndDate, AdditionalPrice=@AdditionalPrice where ProjectID=@ProjectID"
                Command.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med prosjekt " & mProjectNo)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mError from scratch and sets IsValid from whether it ends up empty. ProjectNo
    ''' must be positive unless AutoNewNo is set, because then SaveMe assigns the number, and
    ''' the name must not be empty. The name message is appended after vbNewLine even when it is
    ''' the only message, so the text then starts with a line break.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mProjectNo <= 0 AndAlso Not mAutoNewNo Then mError = "Prosjektnr må være et positivt tall"
        If mName = String.Empty Then mError &= vbNewLine & "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are not reported. Every message is carried by Error.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Display text is the number and the name, for example "1043 Office".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mProjectNo & " " & mName
    End Function

    ''' <summary>
    ''' Lists a saved project's income grouped by order type, invoice number and date, where the
    ''' date is the invoice date or, when that is NULL, the order date. The HAVING clause drops
    ''' groups whose net amounts cancel to zero, and ordertype&gt;0 leaves out type 0 orders. It
    ''' uses its own connection to Database.CurrentDatabase instead of SqlCon, and returns an
    ''' empty list for an unsaved project.
    ''' </summary>
    Public Shared Function GetIncome(ByVal p As Project) As List(Of IncomeDetail)
        If p.ID > 0 Then
            Dim res As New List(Of IncomeDetail)
            Dim Con = New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim Command = Con.CreateCommand
            Command.Parameters.AddWithValue("ProjectId", p.ID)
            Command.CommandText = "select Ordertype, InvoiceNo, isnull(orders.invoicedate,orders.orderdate), sum(netamount) as netamount" _
                & " from orderlines" _
                    & " inner join orders on orderlines.orderid=orders.orderid" _
                & " where orders.ordertype>0 and orderlines.projectid=@projectid" _
                & " group by Ordertype, InvoiceNo, isnull(orders.invoicedate,orders.orderdate)" _
                & " having sum(netamount)<>0"
            Con.Open()
            Dim Reader = Command.ExecuteReader()
            While Reader.Read
                Dim xx = New IncomeDetail
                ' A NULL column leaves that property of the detail at its default value.
                If Not Reader.IsDBNull(0) Then xx.OrderType = Reader.GetInt32(0)
                If Not Reader.IsDBNull(1) Then xx.InvoiceNo = Reader.GetInt32(1)
                If Not Reader.IsDBNull(2) Then xx.DateTime = Reader.GetDateTime(2)
                If Not Reader.IsDBNull(3) Then xx.Amount = Reader.GetDecimal(3)
                res.Add(xx)
            End While
            Reader.Close()
            Con.Close()
            Return res
        Else
            Return New List(Of IncomeDetail)
        End If
    End Function

    ''' <summary>
    ''' One grouped income row from GetIncome. GenerateExcelFile prints InvoiceNo only for
    ''' credit orders.
    ''' </summary>
    Public Class IncomeDetail
        Public Property OrderType As OrderType
        Public Property InvoiceNo As Integer
        Public Property DateTime As DateTime
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' Returns a saved project's cost lines, one ExpenceDetail per order line, grouped under
    ''' the name of the article's main group. A line is kept when it has a cost or its article
    ''' has StockControl or AskCostPrice set, so such articles appear even at zero cost. Rows
    ''' arrive sorted by main group number and then article name, and each group's list keeps
    ''' that order.
    ''' </summary>
    Public Shared Function GetExpences(ByVal p As Project) As Dictionary(Of String, List(Of ExpenceDetail))
        If p.ID > 0 Then
            Dim res As New Dictionary(Of String, List(Of ExpenceDetail))
            Dim Con = New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim Command = Con.CreateCommand
            Command.Parameters.AddWithValue("ProjectId", p.ID)
            Command.CommandText = "select Maingroups.Name, Articles.Name, Articles.ArticleNo, isnull(orders.invoicedate,orders.orderdate), orders.orderid, count, cost" _
                & " from orderlines" _
                    & " inner join orders on orderlines.orderid=orders.orderid" _
                    & " inner join articles on orderlines.articleid=articles.articleid" _
                    & " left join maingroups on articles.maingroupid=maingroups.maingroupid" _
                    & " where orders.ordertype>0 and orderlines.projectid=@projectid" _
                        & " and (cost<>0 or StockControl=1 or AskCostPrice=1)" _
                    & " order by Maingroups.MaingroupNo, Articles.Name"
            Con.Open()
            Dim Reader = Command.ExecuteReader()
            While Reader.Read
                Dim maingroup As String
                ' An article without a main group comes back NULL from the left join and is
                ' collected under an empty key.
                If Reader.IsDBNull(0) Then
                    maingroup = String.Empty
                Else
                    maingroup = Reader.GetString(0)
                End If
                Dim xx = New ExpenceDetail
                If Not Reader.IsDBNull(1) Then xx.ArticleName = Reader.GetString(1)
                If Not Reader.IsDBNull(2) Then xx.ArticleNo = Reader.GetString(2)
                If Not Reader.IsDBNull(3) Then xx.DateTime = Reader.GetDateTime(3)
                ' OrderNo is filled from orders.orderid in the query.
                If Not Reader.IsDBNull(4) Then xx.OrderNo = Reader.GetInt32(4)
                If Not Reader.IsDBNull(5) Then xx.Count = Reader.GetDecimal(5)
                If Not Reader.IsDBNull(6) Then xx.CostPrice = Reader.GetDecimal(6)
                ' The first line of a group creates its list, and later lines are appended to
                ' it.
                If res.ContainsKey(maingroup) Then
                    res(maingroup).Add(xx)
                Else
                    res.Add(maingroup, New List(Of ExpenceDetail) From {xx})
                End If
            End While
            Reader.Close()
            Con.Close()
            Return res
        Else
            Return New Dictionary(Of String, List(Of ExpenceDetail))
        End If
    End Function

    Public Class ExpenceDetail
        Public Property ArticleName As String
        Public Property ArticleNo As String
        Public Property DateTime As DateTime
        Public Property OrderNo As Integer
        Public Property Count As Decimal
        Public Property CostPrice As Decimal
        ''' <summary>
        ''' Line cost, for example count 3 at cost price 125.50 gives 376.50. This is the same
        ''' cost times count product that UpdateOrders sums.
        ''' </summary>
        ReadOnly Property Cost As Decimal
            Get
                Return Count * CostPrice
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds a one-sheet report in this order: a header block with number, texts, dates and
    ''' prices, then the result line, then the income table, then one table per expense group,
    ''' with Excel SUM formulas as subtotals. The row index i advances as each block is written,
    ''' so a block with no data shifts everything below it up. Returns the path of the saved
    ''' .xls file in the temp folder.
    ''' </summary>
    Public Shared Function GenerateExcelFile(ByVal p As Project) As String
        Dim Workbook As New C1.C1Excel.C1XLBook
        Dim TitleStyle As New C1.C1Excel.XLStyle(Workbook)
        TitleStyle.Font = New Font("Segoe UI", 20)
        Dim BoldStyle As New C1.C1Excel.XLStyle(Workbook)
        BoldStyle.Font = New Font(Workbook.DefaultFont, FontStyle.Bold)
        Dim dateStyle As New C1.C1Excel.XLStyle(Workbook)
        dateStyle.Format = "dd.MM.yyyy"
        Dim moneyStyle As New C1.C1Excel.XLStyle(Workbook)
        ' Uses a space as the thousands separator and shows two decimals.
        moneyStyle.Format = "# ##0.00"

        Dim sheet = Workbook.Sheets(0)
        sheet.Name = "Prosjektrapport"

        sheet(0, 0).Value = "Prosjektrapport"
        sheet(0, 0).Style = TitleStyle
        ' The title spans the seven columns, A to G, that every table below uses.
        sheet.MergedCells.Add(0, 0, 1, 7)
        sheet(2, 0).Value = "Prosjektnummer"
        sheet(2, 0).Style = BoldStyle
        sheet(2, 1).Value = p.ProjectNo
        Dim i = 3
        If Not String.IsNullOrWhiteSpace(p.Name) Then
            ' The row label comes from the Name of the DRANEVEX attribute on the matching
            ' property, found through TypeDescriptor, so it follows the attribute text
            ' declared above each property. Empty or whitespace texts get no row.
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Name", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            ' The value cell is merged across columns B to G so that long texts have room
            ' beyond a single column.
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Name
            i += 1
        End If
        If Not String.IsNullOrWhiteSpace(p.Description) Then
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Description", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Description
            i += 1
        End If
        If Not String.IsNullOrWhiteSpace(p.Description2) Then
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Description2", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Description2
            i += 1
        End If
        If Not String.IsNullOrWhiteSpace(p.Description3) Then
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Description3", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Description3
            i += 1
        End If
        If Not String.IsNullOrWhiteSpace(p.Description4) Then
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Description4", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Description4
            i += 1
        End If
        If Not String.IsNullOrWhiteSpace(p.Description5) Then
            sheet(i, 0).Value = DirectCast(TypeDescriptor.GetProperties(p).Find("Description5", True).Attributes(GetType(DRANEVEXAttribute)), DRANEVEXAttribute).Name
            sheet(i, 0).Style = BoldStyle
            sheet.MergedCells.Add(i, 1, 1, 6)
            sheet(i, 1).Value = p.Description5
            i += 1
        End If

        ' Remembered so the width pass below can skip column B for every header row up to and
        ' including this one.
        Dim dateRowEnd = i
        sheet(i, 0).Value = "Startdato"
        sheet(i, 0).Style = BoldStyle
        sheet(i, 1).Value = p.StartDate
        sheet(i, 1).Style = dateStyle
        i += 1
        sheet(i, 0).Value = "Avtalt ferdig"
        sheet(i, 0).Style = BoldStyle
        sheet(i, 1).Value = p.AgreedEndDate
        sheet(i, 1).Style = dateStyle
        i += 1
        sheet(i, 0).Value = "Avsluttet"
        sheet(i, 0).Style = BoldStyle
        sheet(i, 1).Value = p.StopDate
        sheet(i, 1).Style = dateStyle
        i += 1
        sheet(i, 0).Value = "Avtalt pris"
        sheet(i, 0).Style = BoldStyle
        sheet(i, 1).Value = p.AgreedPrice
        sheet(i, 1).Style = moneyStyle
        i += 1
        sheet(i, 0).Value = "Tillegg"
        sheet(i, 0).Style = BoldStyle
        sheet(i, 1).Value = p.AdditionalPrice
        sheet(i, 1).Style = moneyStyle
        ' Skips one blank row before the result block.
        i += 2

        sheet(i, 0).Value = "Prosjektresultat"
        sheet(i, 0).Style = BoldStyle
        i += 1
        sheet(i, 0).Value = "Dekningsgrad"
        ' TotalCoverage is a percentage, so it is divided by 100 for Excel's percent format:
        ' 40 becomes 0.40 and shows as 40.00 %.
        sheet(i, 1).Value = p.TotalCoverage / 100
        sheet(i, 1).Style = New C1.C1Excel.XLStyle(Workbook)
        sheet(i, 1).Style.Format = "0.00 %"
        sheet(i, 6).Value = p.TotalIncome
        ' BoldStyle is cloned before a number format is set, so the shared style used by the
        ' labels keeps no number format.
        sheet(i, 6).Style = BoldStyle.Clone
        sheet(i, 6).Style.Format = moneyStyle.Format

        ' Draws a double bottom border across columns A to G. Each cell's style is cloned, or
        ' created when missing, so the border does not spread to other cells that share the
        ' same style object.
        Dim line As Integer = 0
        Do
            If sheet(i, line).Style Is Nothing Then
                sheet(i, line).Style = New C1.C1Excel.XLStyle(Workbook)
            Else
                sheet(i, line).Style = sheet(i, line).Style.Clone
            End If
            sheet(i, line).Style.BorderBottom = C1.C1Excel.XLLineStyleEnum.Double
            line += 1
        Loop While line <= 6
        i += 2

        ' GetIncome and GetExpences run their own queries and do not use the cached totals
        ' behind the result line.
        Dim income = GetIncome(p)
        If income.Count > 0 Then
            sheet(i, 0).Value = "Inntekt"
            sheet(i, 0).Style = BoldStyle
            sheet(i, 2).Value = "Dato"
            sheet(i, 2).Style = BoldStyle
            sheet(i, 6).Value = "Beløp"
            sheet(i, 6).Style = BoldStyle
            i += 1
            For j = 0 To income.Count - 1
                Select Case income(j).OrderType
                    Case OrderType.Credit
                        ' Only credit orders show an invoice number. An order type not listed
                        ' here leaves column A empty for that row.
                        sheet(i + j, 0).Value = "Faktura " & income(j).InvoiceNo
                    Case OrderType.Cash
                        sheet(i + j, 0).Value = "Kontant"
                    Case OrderType.Webshop
                        sheet(i + j, 0).Value = "Webshop"
                    Case OrderType.None
                        sheet(i + j, 0).Value = "Parkert"
                End Select
                sheet(i + j, 2).Value = income(j).DateTime
                sheet(i + j, 2).Style = dateStyle
                sheet(i + j, 6).Value = income(j).Amount
                sheet(i + j, 6).Style = moneyStyle
            Next
            i += income.Count

            sheet(i, 6).Value = 0
            ' After the loop, i points at the row just below the data, and Excel rows are
            ' one-based. With data in zero-based rows 12 to 14, i is 15, the formula is
            ' =sum(G13:G15), and it sits in Excel row 16.
            sheet(i, 6).Formula = "=sum(G" & i - income.Count + 1 & ":G" & i & ")"
            sheet(i, 6).Style = BoldStyle.Clone
            sheet(i, 6).Style.Format = moneyStyle.Format
            i += 1
        End If

        Dim expences = GetExpences(p)
        If expences.Count > 0 Then
            For Each g In expences
                ' Leaves one blank row before each group header.
                i += 1
                sheet(i, 0).Value = g.Key
                sheet(i, 0).Style = BoldStyle
                sheet(i, 1).Value = "Varenr"
                sheet(i, 1).Style = BoldStyle
                sheet(i, 2).Value = "Dato"
                sheet(i, 2).Style = BoldStyle
                sheet(i, 3).Value = "Ordrenr"
                sheet(i, 3).Style = BoldStyle
                sheet(i, 4).Value = "Antall"
                sheet(i, 4).Style = BoldStyle
                sheet(i, 5).Value = "Kostpris"
                sheet(i, 5).Style = BoldStyle
                sheet(i, 6).Value = "Kost"
                sheet(i, 6).Style = BoldStyle
                i += 1
                For Each x In g.Value
                    sheet(i, 0).Value = x.ArticleName
                    sheet(i, 1).Value = x.ArticleNo
                    sheet(i, 2).Value = x.DateTime
                    sheet(i, 2).Style = dateStyle
                    sheet(i, 3).Value = x.OrderNo
                    sheet(i, 4).Value = x.Count
                    sheet(i, 5).Value = x.CostPrice
                    sheet(i, 5).Style = moneyStyle
                    sheet(i, 6).Value = x.Cost
                    sheet(i, 6).Style = moneyStyle
                    i += 1
                Next

                sheet(i, 6).Value = 0
                ' Uses the same row arithmetic as the income subtotal, so the formula covers
                ' the g.Value.Count rows just written above.
                sheet(i, 6).Formula = "=sum(G" & i - g.Value.Count + 1 & ":G" & i & ")"
                sheet(i, 6).Style = BoldStyle.Clone
                sheet(i, 6).Style.Format = moneyStyle.Format
                i += 1
            Next
        End If

        ' Sets each column's width from its widest rendered text, measured in pixels with the
        ' cell's own font and converted to twips. Starting at row 2 skips the large title, and
        ' column B skips the header rows whose values are merged across B to G.
        For colcount = 0 To 6
            Dim maxwidth As Integer = 0
            For row = 2 To i
                If colcount = 1 AndAlso row <= dateRowEnd Then Continue For
                If sheet(row, colcount).Value IsNot Nothing Then
                    Dim valueFont = Workbook.DefaultFont
                    If sheet(row, colcount).Style IsNot Nothing AndAlso sheet(row, colcount).Style.Font IsNot Nothing Then
                        valueFont = sheet(row, colcount).Style.Font
                    End If
                    Dim sval = sheet(row, colcount).Value.ToString()
                    Dim style = sheet(row, colcount).Style
                    ' A formatted value is measured as Excel would display it, by converting
                    ' the Excel format to a .NET format string first. For example, a decimal
                    ' with the money format is measured with its separators and two decimals.
                    If style IsNot Nothing AndAlso style.Format.Length > 0 AndAlso TypeOf sheet(row, colcount).Value Is IFormattable Then
                        Dim fmt As String = C1.C1Excel.XLStyle.FormatXLToDotNet(style.Format)
                        sval = DirectCast(sheet(row, colcount).Value, IFormattable).ToString(fmt, System.Globalization.CultureInfo.CurrentCulture)
                    End If
                    Dim Width = TextRenderer.MeasureText(sval, valueFont).Width
                    If Width > maxwidth Then maxwidth = Width
                End If
            Next
            sheet.Columns(colcount).Width = C1.C1Excel.C1XLBook.PixelsToTwips(maxwidth)
        Next

        ' GetTempFileName creates an empty .tmp file, which is renamed with an .xls extension
        ' under the same unique name. Save then writes the workbook to that renamed path.
        Dim filename = IO.Path.GetTempFileName
        IO.File.Move(filename, IO.Path.ChangeExtension(filename, "xls"))
        filename = IO.Path.ChangeExtension(filename, "xls")
        Workbook.Save(filename)
        Workbook.Dispose()
        Return filename
    End Function
End Class
