' Represents one cash deposit row in the Deposits table: it reads a row by filter into its fields,
' writes it back by insert or update, and deletes it by DepositID. Linked employee, customer,
' department and day-end group objects are built lazily from stored IDs, and their ID changes come
' back through LinkedIdChanged, which marks the deposit changed and revalidates. The Payments list
' is also built lazily; its changes go through PaymentsChanged, and SaveMe accepts its changes
' after the deposit row is written. Setting InvoiceNo looks up an invoice, or else matching
' orders, to fill customer, KID, description and amount. ValidateMe builds the error text shown
' through IDataErrorInfo and sets IsValid, which SaveMe requires before writing.
Option Strict On
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient
<ALTALIOClass("DepositDate,InvoiceNo,Customer.Name,Amount,Employee.Name", "DepositDate")> _
Public Class Deposit
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region " Declarations "
    ' You need to add any fields that represent the value of your properties here.
    ' You also need to add a property for each field.
    ' Field declaration.

    ' If FetchMe do a inner join to other table you create one relation here.
    ' It is lazy created the first time it is used, which improves performance.
    Private mDepartment As Department
    ''' <summary>
    ''' Stored department ID, read in FetchMe, used to build mDepartment on first access and passed
    ''' with that object to IsNullIDDB when saving.
    ''' </summary>
    Private mDepartmentID As Integer
    ' Field declaration.
    Private mSelviFenGroupID As Integer
    ' If FetchMe do a inner join to other table you create one relation here.
    ' It is lazy created the first time it is used, which improves performance.
    Private mSelvifenGroup As SelviFenGroup
    ' Field declaration.
    Private mDescription As String
    ' Field declaration.
    Private mAmount As Decimal
    ' If FetchMe do a inner join to other table you create one relation here.
    ' It is lazy created the first time it is used, which improves performance.
    Private mEmployee As Employee
    ' Field declaration.
    Private mEmployeeID As Integer
    ' Field declaration.
    Private mCustomerID As Integer
    ' If FetchMe do a inner join to other table you create one relation here.
    ' It is lazy created the first time it is used, which improves performance.
    Private mCustomer As Customer
    ' Field declaration.
    Private mInvoiceNo As Integer
    ' Field declaration.
    Private mSelviFenID As Integer
    ' Field declaration.
    Private mKid As String
    ' Field declaration.
    Private mDepositDate As Date
    ' Relation collection
    ' Child b of a is usually named Bs in a. 
    ' If SqlID <> "" FetchMe will fill this automatically.
    Private mDepositPayments As SmartList(Of DepositPayment)
    ' Field declaration.
    Private mReceiptText As String
    ' Field declaration.
    Private mError As String
#End Region


#Region " Contructors "
    ' You can omit this if you only have fields passed from A to B.
    Public Sub New() ' Create a new object (insert)
        Init()
    End Sub

    ''' <summary>
    ''' Loads the row with this DepositID; the filter is built by concatenating the integer into the
    ''' SQL text.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        ' Creates an existing object (update).
        ' You can omit this constructor if you have no relations or fields passed from B to A.
        If ID = 0 OrElse Not FetchMe(Nothing, "DepositID=" & ID, True) Then
            ' ID 0 means there is no row to load, and a failed fetch falls back to Init as well,
            ' so either way the object is left in its new state.
            Init()
        End If
    End Sub

#End Region

    <ALTALIOAttribute(PropertyType.List, "", 100, "Betalinger")> _
    Public ReadOnly Property Payments() As SmartList(Of DepositPayment)
        Get
            ' The list is created once and its handler is attached once, so every later
            ' ListChanged reaches PaymentsChanged; FetchMe refills it only if it already exists.
            If mDepositPayments Is Nothing Then
                mDepositPayments = New SmartList(Of DepositPayment)(Me)
                AddHandler mDepositPayments.ListChanged, AddressOf PaymentsChanged
            End If
            Return mDepositPayments
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "n", 100, "Beløp")> _
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            ' Amount is not part of any rule in ValidateMe, so unlike Description it does not
            ' revalidate.
            If ChangeProperty(mAmount, value) Then
                OnPropertyChange("Amount")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            ' Description counts toward the rule that a description, KID or invoice number must be
            ' given, so a change here can flip IsValid.
            If ChangeProperty(mDescription, value) Then
                ValidateMe()
                OnPropertyChange("Description")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                ' Built from whatever mEmployeeID holds now; FetchMe later updates the ID on this
                ' same instance instead of replacing it, so the handler stays attached.
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Kunde")> _
    Public ReadOnly Property Customer() As Customer
        Get
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                AddHandler mCustomer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Fakturanr")> _
    Public Property InvoiceNo() As Integer
        Get
            Return mInvoiceNo
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mInvoiceNo, value) Then
                 ' Only positive numbers trigger a lookup; zero or a negative number just stores
                 ' the value and revalidates.
                 If InvoiceNo > 0 Then
                    Dim fakt As Invoice = New Invoice
                    ' Invoice found: the customer number, the first order's KID code, a fixed
                    ' description and the unpaid amount are written straight into the fields, so
                    ' the Kid setter's check-digit test is not applied to the copied KID.
                    If fakt.Fetch("InvoiceNo=" & mInvoiceNo) Then
                        mCustomer.CustomerNo = fakt.Customer.CustomerNo
                        mKid = fakt.FirstOrder.KidCode
                        mDescription = "Innbetaling i kasse"
                        mAmount = fakt.UnpaidAmount
                        ValidateMe()
                        ' An empty property name signals that several properties changed at once.
                        OnPropertyChange(String.Empty)
                    Else
                        ' No invoice row: the amount becomes the sum of all orders of type 2 with
                        ' this invoice number, e.g. orders of 100 and 250.50 give 350.50; customer
                        ' and KID come from the first order.
                        Dim forder As SmartList(Of Order) = New SmartList(Of Order)("Ordertype=2 and InvoiceNo=" & mInvoiceNo)
                        If forder.Count > 0 Then
                            mCustomer.CustomerNo = forder(0).Customer.CustomerNo
                            mKid = forder(0).KidCode
                            mDescription = "Innbetaling i kasse"
                            mAmount = 0
                            For Each o As Order In forder
                                mAmount += o.Amount
                            Next
                            ValidateMe()
                            OnPropertyChange(String.Empty)

                        Else
                            ' Neither an invoice nor matching orders exist, so only the invoice
                            ' number itself changes.
                            ValidateMe()
                            OnPropertyChange("InvoiceNo")
                        End If
                    End If
                Else
                    ValidateMe()
                    OnPropertyChange("InvoiceNo")
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "d", 100, "Dato")> _
    Public Property DepositDate() As Date
        Get
            Return mDepositDate
        End Get
        Set(ByVal value As Date)
            If ChangeProperty(mDepositDate, value) Then
                OnPropertyChange("DepositDate")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Kid")> _
    Public Property Kid() As String
        Get
            Return mKid
        End Get
        Set(ByVal value As String)
            ' The last character is treated as a check digit over the rest; e.g. for "12345" the
            ' body "1234" must give "5" from either CheckDigit10 or CheckDigit11. An empty value
            ' skips the test and is accepted.
            If value <> String.Empty AndAlso PrintInvoice.CheckDigit10(value.Substring(0, value.Length - 1)) <> value.Substring(value.Length - 1) AndAlso PrintInvoice.CheckDigit11(value.Substring(0, value.Length - 1)) <> value.Substring(value.Length - 1) Then
                ' The throw happens before ChangeProperty, so mKid keeps its previous value.
                Throw New WarningException("Ikke en gyldig KID kode")
            Else
                If ChangeProperty(mKid, value) Then
                    ValidateMe()
                    OnPropertyChange("Kid")
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "DagsoppgjørID")> _
    Public Property SelviFenID() As Integer
        Get
            Return mSelviFenID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSelviFenID, value) Then
                OnPropertyChange("SelviFenID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Kvitteringstekst")> _
    Public Property ReceiptText() As String
        Get
            Return mReceiptText
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mReceiptText, value) Then
                OnPropertyChange("ReceiptText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lazy relation built from mSelviFenGroupID, like the other linked objects.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Object, "", 110, "Dagsoppgjørsgruppe")> _
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            If mSelvifenGroup Is Nothing Then
                mSelvifenGroup = New SelviFenGroup(mSelviFenGroupID)
                AddHandler mSelvifenGroup.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mSelvifenGroup
        End Get
    End Property


    'If FetchMe do a inner join to other table you create one relation here.
    ' It is lazy created the first time it is used, which improves performance.
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "Avdeling")> _
     Public ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentID)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

#Region " Overrides "
    Protected Overrides Sub DeleteMe()
        ' If the object hold a unique index set you need to delete on this and not on the ID
        ' Delete code here.
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim sqlc As SqlCommand = SqlCon.CreateCommand
        ' Set the sql variables here. The value can be a field or a property.
        ' Relations ID should be set this way.
        sqlc.Parameters.AddWithValue("DepositID", mID)
        ' Never use parameters value directly.
        sqlc.CommandText = "delete from Deposits where DepositID=@DepositID"
        Try
            sqlc.ExecuteNonQuery()
        Catch ex As SqlException
            ' Error 547 becomes a warning built from the invoice number and the table name parsed
            ' from the error message; any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mInvoiceNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, it builds its own query and opens a reader with CloseConnection,
    ''' so closing the reader also closes the connection. With a reader passed in, it reads that
    ''' reader's next row, and CloseReader False leaves the reader open for the caller.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim ComSel As SqlCommand = SqlCon.CreateCommand
            ComSel.CommandText = "Select DepositID, DepositDate, EmployeeID, CustomerID, InvoiceNo, Kid, Description, SelviFenID, Amount, SelviFenGroupID, DepartmentID, ReceiptText from Deposits"
            ' The filter is appended as raw SQL; an empty filter selects all rows, of which only
            ' the first is read.
            If Filter <> "" Then
                ComSel.CommandText += " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = ComSel.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Add Read here.
        ' The field order is the same as in the SQLStr Select clause.
        If SqlReader.Read Then
            ' Fill primary fields here.
            mID = CInt(SqlReader(0))
            ' Column positions must match the select list above; a null date falls back to the
            ' current time, and null IDs and amounts fall back to 0.
            mDepositDate = CDate(IsNull(SqlReader(1), DateTime.Now))
            mEmployeeID = CInt(IsNull(SqlReader(2), 0))
            mCustomerID = CInt(IsNull(SqlReader(3), 0))
            mInvoiceNo = CInt(IsNull(SqlReader(4), 0))
            mKid = CStr(IsNull(SqlReader(5), String.Empty))
            mDescription = CStr(IsNull(SqlReader(6), 0))
            mSelviFenID = CInt(IsNull(SqlReader(7), 0))
            mAmount = CDec(IsNull(SqlReader(8), 0))
            mSelviFenGroupID = CInt(IsNull(SqlReader(9), 0))
            mDepartmentID = CInt(IsNull(SqlReader(10), 0))
            mReceiptText = CStr(IsNull(SqlReader(11), String.Empty))
            If CloseReader Then
                SqlReader.Close()
            End If

            ' Linked objects that were already built get the new IDs in place; ones never accessed
            ' stay Nothing and are built from these IDs on first access.
            If Not mEmployee Is Nothing Then
                mEmployee.ID = mEmployeeID
            End If
            If Not mCustomer Is Nothing Then
                mCustomer.ID = mCustomerID
            End If
            ' Payments are refilled only if the list was already created.
            If Not mDepositPayments Is Nothing Then
                mDepositPayments.Fill(Me)
            End If
            If Not mDepartment Is Nothing Then
                mDepartment.ID = mDepartmentID
            End If
            If Not mSelvifenGroup Is Nothing Then
                mSelvifenGroup.ID = mSelviFenGroupID
            End If


            ' Validation and state reset happen before the events, so listeners see a loaded,
            ' unchanged object.
            ValidateMe()
            SetObjectState(IObjectBase.ObjectStateEnum.ObjectCreated)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No object was found return false
            SqlReader.Close()
            ' No row: the reader is closed and every field keeps its previous value.
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Key column name, the same one used in the select list and in the constructor's filter.
        mSqlId = "DepositID"
        mDescription = String.Empty
        mDepositDate = Date.Now
        mKid = String.Empty
        mReceiptText = String.Empty
        ' Validation runs at once so Error and IsValid reflect the blank state from the start.
        ValidateMe()
    End Sub

    ' To be clear about the concept of clear be carefull about naming this clear.
    ' In some cases we need to clear all values, f. ex. when the user changes the class and want to make all new data.
    Protected Overrides Sub ClearMe()
        ' Resets every field to the same defaults as a new deposit, but clears linked objects and
        ' payments that already exist in place rather than dropping them, so their event handlers
        ' stay attached.
        mDescription = String.Empty
        mSelviFenGroupID = 0
        mEmployeeID = 0
        If Not mEmployee Is Nothing Then
            mEmployee.Clear()
        End If
        If Not mSelvifenGroup Is Nothing Then
            mSelvifenGroup.Clear()
        End If
        mCustomerID = 0
        If Not mCustomer Is Nothing Then
            mCustomer.Clear()
        End If
        If Not mDepositPayments Is Nothing Then
            mDepositPayments.Clear()
        End If
        mDepartmentID = 0
        If Not mDepartment Is Nothing Then
            mDepartment.Clear()
        End If

        mInvoiceNo = 0
        mAmount = 0
        mDepositDate = Date.Now
        mReceiptText = String.Empty
        mKid = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid object is never written; the warning carries mError, which already begins
        ' with a line break.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim sqlc As SqlCommand = SqlCon.CreateCommand
            sqlc.Parameters.AddWithValue("DepositDate", mDepositDate)
            ' Description and KID are cut to 50 characters, e.g. a 60-character description is
            ' saved as its first 50.
            sqlc.Parameters.AddWithValue("Description", Left(mDescription, 50))
            sqlc.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            sqlc.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
            sqlc.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)
            sqlc.Parameters.AddWithValue("Kid", Left(mKid, 50))
            ' SelviFenID has no linked object, so Nothing is passed alongside the raw ID.
            sqlc.Parameters.AddWithValue("SelviFenID", IsNullIDDB(Nothing, mSelviFenID))
            sqlc.Parameters.AddWithValue("Amount", mAmount)
            sqlc.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelvifenGroup, mSelviFenGroupID))
            sqlc.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            sqlc.Parameters.AddWithValue("ReceiptText", mReceiptText)
            ' An ID of 0 means no row exists yet; the insert returns the new DepositID through its
            ' output clause.
            If mID = 0 Then
                ' Insert code. Some fields should not be saved.                
                sqlc.CommandText = "Insert into Deposits (DepositDate, Description, EmployeeID, CustomerID, InvoiceNo, Kid, SelviFenID, Amount, SelviFenGroupID, DepartmentID, ReceiptText) output inserted.DepositID Values (@DepositDate, @Description, @EmployeeID, @CustomerID, @InvoiceNo, @Kid, @SelviFenID, @Amount, @SelviFenGroupID, @DepartmentID, @ReceiptText)"
                ' The new key is stored through ChangeProperty, and OnIdChanged then tells
                ' listeners that the ID changed.
                ChangeProperty(mID, Convert.ToInt32(sqlc.ExecuteScalar))
                OnIdChanged()
            Else
                ' Update code.
                sqlc.Parameters.AddWithValue("DepositID", mID)
                sqlc.CommandText = "Update Deposits set DepositDate=@DepositDate, Description=@Description, EmployeeID=@EmployeeID, CustomerID=@CustomerID, InvoiceNo=@InvoiceNo, Kid=@Kid, SelviFenID=@SelviFenID, Amount=@Amount, SelviFenGroupID=@SelviFenGroupID, DepartmentID=@DepartmentID, ReceiptText=@ReceiptText where DepositID=@DepositID"

                sqlc.ExecuteNonQuery()

            End If
            ' The payment list accepts its changes only after the deposit row has been written,
            ' and only if the list was ever created.
            SqlCon.Close()
            'Save Relation collection here.
            If Not mDepositPayments Is Nothing Then
                mDepositPayments.AcceptChanges()
            End If
        Else
            Throw New WarningException("Innskuddet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Errors are built up line by line; e.g. with neither employee nor customer set, mError
        ' holds a line break, "Medarbeider ikke valgt", a line break and "Kunde er ikke valgt",
        ' and IsValid becomes False.
        If ISNullID(mEmployee, mEmployeeID) = 0 Then
            mError = vbNewLine & "Medarbeider ikke valgt"
        End If
        If ISNullID(mCustomer, mCustomerID) = 0 Then
            mError &= (vbNewLine & "Kunde er ikke valgt")
        End If
        ' This rule fails only when all three of description, KID and invoice number are blank or
        ' zero.
        If mDescription = String.Empty AndAlso mKid = String.Empty AndAlso mInvoiceNo = 0 Then
            mError &= (vbNewLine & "Du må angi beskrivelse, kid eller fakturanr")
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region " Event Handlers "
    Protected Sub PaymentsChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' Any add, remove or edit in the payment list marks the deposit changed, sets its state to
        ' Loaded, revalidates and signals that all properties changed.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' Same as PaymentsChanged for a linked object's new ID, but without a property-change
        ' event.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
        ValidateMe()
    End Sub
#End Region

#Region " IDataErrorInfo Members "
    ' This object will be the top level object in a DataGrid.
    ' So accept the children object state. 
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            ' Returns mError, which begins with a line break whenever it is not empty.
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are always empty, so a grid shows only the row-level Error.
            Return String.Empty
        End Get
    End Property

#End Region

    Public Overrides Sub MakeCopy()
        ' Payments are copied before the base copy; reading Payments creates an empty list and
        ' attaches its handler if none existed yet.
        For Each d As DepositPayment In Me.Payments
            d.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub

    Public Overrides Sub ResetSqlConnection()
        ' As with MakeCopy, payments are handled before the base call, and the list is created if
        ' it did not exist.
        For Each d As DepositPayment In Me.Payments
            d.ResetSqlConnection()
        Next
        MyBase.ResetSqlConnection()
    End Sub

    Public Sub AddRecieptText(ByVal Value As String)
        ' Empty or Nothing values are ignored. Otherwise texts are joined with a blank line
        ' between them, e.g. "A" then "B" gives "A", two line breaks, then "B".
        If Not String.IsNullOrEmpty(Value) Then
            If String.IsNullOrEmpty(mReceiptText) Then
                mReceiptText = Value
            Else
                mReceiptText &= vbNewLine & vbNewLine & Value
            End If
            OnPropertyChange("ReceiptText")
        End If
    End Sub

End Class
