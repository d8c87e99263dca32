' Models one deposit (a payment received) stored as a row in the Deposits table, loaded, saved,
' deleted and reset through the ObjectBase hooks FetchMe, SaveMe, DeleteMe, InitMe and ClearMe.
' Employee, customer, group and department are kept as stored IDs, and their objects are built
' lazily from those IDs. Those objects' IdChanged events, and ListChanged on the payment list,
' mark the deposit changed and rerun ValidateMe. ValidateMe collects messages in mError, which
' drives IsValid, the IDataErrorInfo Error text and SaveMe's refusal to write. Setting InvoiceNo
' looks up an invoice, or else matching orders, to fill in customer, KID, description and amount.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("DepositDate,InvoiceNo,Customer.Name,Amount,Employee.Name", "DepositDate")>  _
Public Class Deposit
  Inherits ObjectBase
  Implements IDataErrorInfo

#Region " ClassCode "


  ''' <summary>
  ''' Creates an unsaved deposit through the base class initialisation.
  ''' </summary>
  Public Sub New()
    MyBase.Init()
  End Sub

  ''' <summary>
  ''' Loads the row with this key; an ID of 0 or a key with no row falls back to Init, so the object
  ''' ends up as a blank new deposit rather than a partly filled one.
  ''' </summary>
  Public Sub New(ByVal ID As Integer)
    If ID = 0 OrElse Not FetchMe(Nothing, "DepositID=" & ID, True) Then
      Init()
    End If
  End Sub


#End Region


#Region " Deklarasjoner "
  ''' <summary>
  ''' Each linked entity is a stored ID plus an object that stays Nothing until its property is
  ''' first read; FetchMe, ClearMe, SaveMe and ValidateMe all check for Nothing before using the
  ''' object.
  ''' </summary>
  Private mDepartment As Department
  Private mDepartmentID As Integer
  Private mSelviFenGroupID As Integer
  Private mSelvifenGroup As SelviFenGroup
  Private mDescription As String
  Private mAmount As Decimal
  Private mEmployee As Employee
  Private mEmployeeID As Integer
  Private mCustomerID As Integer
  Private mCustomer As Customer
  Private mInvoiceNo As Integer
  ''' <summary>
  ''' Unlike the other IDs this one has no linked object, so SaveMe passes Nothing alongside it.
  ''' </summary>
  Private mSelviFenID As Integer
  Private mKid As String
  Private mDepositDate As DateTime
  Private mDepositPayments As SmartList(Of DepositPayment)
  Private mReceiptText As String
  ''' <summary>
  ''' Holds the validation messages, each preceded by a line break; an empty string means the
  ''' deposit is valid.
  ''' </summary>
  Private mError As String
#End Region

#Region " Properties "

  <ALTALIOAttribute(PropertyType.SubCollection, "", 100, "Betalinger")> _
  Public ReadOnly Property Payments() As SmartList(Of DepositPayment)
    Get
      ' The list and its ListChanged handler are created together on first access, so the handler
      ' is attached once and any later payment change marks this deposit changed.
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
    Set(ByVal Value As Decimal)
      ' Amount takes no part in ValidateMe, so it is not revalidated here.
      If ChangeProperty(mAmount, Value) Then
        OnPropertyChange("Amount")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Normal, "", 100, "Beskrivelse")> _
  Public Property Description() As String
    Get
      Return mDescription
    End Get
    Set(ByVal Value As String)
      ' Revalidates because ValidateMe needs at least one of description, KID or invoice number.
      If ChangeProperty(mDescription, Value) Then
        ValidateMe()
        OnPropertyChange("Description")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Medarbeider")> _
  Public ReadOnly Property Employee() As Employee
    Get
      ' The IdChanged handler lets a different employee being picked on this object mark the
      ' deposit changed and rerun validation.
      If mEmployee Is Nothing Then
        mEmployee = New Employee(mEmployeeID)
        AddHandler mEmployee.IdChanged, AddressOf LinkedIdChanged
      End If
      Return mEmployee
    End Get

  End Property

  <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Kunde")> _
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
    Set(ByVal Value As Integer)
      ' A positive number first tries an invoice, then orders of type 2 with that invoice number;
      ' if neither is found, only the number itself changes.
      If ChangeProperty(mInvoiceNo, Value) Then
        If (InvoiceNo > 0) Then
          Dim mInvoice As New Invoice
          If mInvoice.Fetch("InvoiceNo=" & mInvoiceNo) Then
            ' These fields are assigned directly, bypassing the setters' checks and notifications,
            ' so a single notification with an empty name is raised in place of one per field.
            mCustomer.CustomerNo = mInvoice.Customer.CustomerNo
            mKid = mInvoice.FirstOrder.KidCode
            mDescription = "Innbetaling i kasse"
            mAmount = mInvoice.UnpaidAmount
            ValidateMe()
            OnPropertyChange(String.Empty)
          Else
            ' Fallback when no invoice row exists: the customer and KID come from the first order,
            ' and the amount is the total of all matching orders.
            Dim mOrders As New SmartList(Of Order)("Ordertype=2 and InvoiceNo=" & mInvoiceNo)
            If (mOrders.Count > 0) Then
              mCustomer.CustomerNo = mOrders(0).Customer.CustomerNo
              mKid = mOrders(0).KidCode
              mDescription = "Innbetaling i kasse"
              ' Example: two matching orders of 100 and 250 give an amount of 350.
              mAmount = 0
              For Each mOrder As Order In mOrders
                mAmount += mOrder.Amount
              Next
              ValidateMe()
              OnPropertyChange(String.Empty)
            Else
              ValidateMe()
              OnPropertyChange("InvoiceNo")
            End If
          End If
        Else
          ' Zero or a negative number skips both lookups.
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
    Set(ByVal Value As Date)
      If ChangeProperty(mDepositDate, Value) Then
        OnPropertyChange("DepositDate")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Normal, "", 100, "Kid")> _
  Public Property Kid() As String
    Get
      Return mKid
    End Get
    Set(ByVal Value As String)
      ' The KID is accepted if it is empty, or if its last character equals CheckDigit10 or
      ' CheckDigit11 computed over the characters before it; for "12345", "1234" is checked
      ' against "5". Otherwise a WarningException is thrown and the stored KID stays unchanged.
      If (Value = String.Empty OrElse PrintInvoice.CheckDigit10(Value.Substring(0, Value.Length - 1)) = Value.Substring(Value.Length - 1) OrElse PrintInvoice.CheckDigit11(Value.Substring(0, Value.Length - 1)) = Value.Substring(Value.Length - 1)) Then
        If ChangeProperty(mKid, Value) Then
          ValidateMe()
          OnPropertyChange("Kid")
        End If
      Else
        Throw New WarningException("Ikke en gyldig KID kode")
      End If
    End Set
  End Property


  <ALTALIOAttribute(PropertyType.Normal, "", 100, "DagsoppgjørID")> _
  Public Property SelviFenID() As Integer
    Get
      Return mSelviFenID
    End Get
    Set(ByVal Value As Integer)
      If ChangeProperty(mSelviFenID, Value) Then
        OnPropertyChange("SelviFenID")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Normal, "", 100, "Kvitteringstekst")> _
  Public Property ReceiptText() As String
    Get
      Return mReceiptText
    End Get
    Set(ByVal Value As String)
      ' Replaces the whole text; AddRecieptText appends to it instead.
      If ChangeProperty(mReceiptText, Value) Then
        OnPropertyChange("ReceiptText")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.ObjectBase, "", 110, "Dagsoppgjørsgruppe")> _
  Public ReadOnly Property SelviFenGroup() As SelviFenGroup
    Get
      If mSelvifenGroup Is Nothing Then
        mSelvifenGroup = New SelviFenGroup(mSelviFenGroupID)
        AddHandler mSelvifenGroup.IdChanged, AddressOf LinkedIdChanged
      End If
      Return mSelvifenGroup
    End Get

  End Property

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

#End Region

#Region "Saving"
  ''' <summary>
  ''' Deletes by key with a parameter; the connection is opened only if closed and is closed again
  ''' in Finally on every path.
  ''' </summary>
  Protected Overrides Sub DeleteMe()
    If (SqlCon.State = ConnectionState.Closed) Then
      SqlCon.Open()
    End If
    Dim mCommand As SqlCommand = SqlCon.CreateCommand
    mCommand.Parameters.AddWithValue("DepositID", mID)
    mCommand.CommandText = "delete from Deposits where DepositID=@DepositID"
    Try
      mCommand.ExecuteNonQuery()

    Catch ex As SqlException
      ' SQL Server error 547 is a constraint conflict; it is turned into a WarningException whose
      ' localized text carries the invoice number and the table name parsed from the error
      ' message.
      If (ex.Number = 547) Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mInvoiceNo, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If

    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' With no reader supplied, builds the select with the optional filter appended as raw SQL and
  ''' opens its own reader. CloseConnection makes closing the reader also close the connection. A
  ''' caller passing its own reader with CloseReader False can read row after row. The column order
  ''' must match the ordinal reads below.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If (SqlReader Is Nothing) Then
      Dim mSqlCommand As SqlCommand = SqlCon.CreateCommand
      mSqlCommand.CommandText = "Select DepositID, DepositDate, EmployeeID, CustomerID, InvoiceNo, Kid, Description, SelviFenID, Amount, SelviFenGroupID, DepartmentID, ReceiptText from Deposits"
      If Filter <> String.Empty Then
        mSqlCommand.CommandText &= " where " & Filter
      End If

      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      SqlReader = mSqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
      mID = CInt(SqlReader.Item(0))
      ' Null database values become defaults: the current time for the date and 0 for the IDs and
      ' amount.
      mDepositDate = CDate(IsNull(SqlReader.Item(1), Now))
      mEmployeeID = CInt(IsNull(SqlReader.Item(2), 0))
      mCustomerID = CInt(IsNull(SqlReader.Item(3), 0))
      mInvoiceNo = CInt(IsNull(SqlReader.Item(4), 0))
      mKid = CStr(IsNull(SqlReader.Item(5), String.Empty))
      mDescription = CStr(IsNull(SqlReader.Item(6), 0))
      mSelviFenID = CInt(IsNull(SqlReader.Item(7), 0))
      mAmount = CDec(IsNull(SqlReader.Item(8), 0))
      mSelviFenGroupID = CInt(IsNull(SqlReader.Item(9), 0))
      mDepartmentID = CInt(IsNull(SqlReader.Item(10), 0))
      mReceiptText = CStr(IsNull(SqlReader.Item(11), String.Empty))
      If CloseReader Then SqlReader.Close()

      ' Linked objects already built are re-pointed to the loaded IDs rather than replaced, so
      ' their event handlers stay attached; the payment list is refilled for this deposit.
      If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
      If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID
      If mDepositPayments IsNot Nothing Then mDepositPayments.Fill(Me)
      If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
      If mSelvifenGroup IsNot Nothing Then mSelvifenGroup.ID = mSelviFenGroupID

      ' State and IsChanged are reset after the linked IDs are reassigned, so any LinkedIdChanged
      ' raised by that reassignment does not leave a fresh load marked as changed.
      ValidateMe()
      SetObjectState(IObjectBase.ObjectStateEnum.Old)
      SetIsChanged(False)
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' No row: the fields keep their earlier values and False is returned.
      SqlReader.Close()
      Return False
    End If
  End Function

  ''' <summary>
  ''' Sets the key column name used with the Deposits table and the defaults. Validating here marks
  ''' a new deposit invalid from the start, since it has no employee or customer.
  ''' </summary>
  Protected Overrides Sub InitMe()
    mSqlId = "DepositID"
    mDescription = String.Empty
    mDepositDate = DateTime.Now
    mKid = String.Empty
    mReceiptText = String.Empty
    ValidateMe()
  End Sub

  ''' <summary>
  ''' Linked objects that already exist are cleared in place rather than dropped, which keeps their
  ''' IdChanged handlers.
  ''' </summary>
  Protected Overrides Sub ClearMe()
    mDescription = String.Empty
    mSelviFenGroupID = 0
    mEmployeeID = 0
    If mEmployee IsNot Nothing Then mEmployee.Clear()
    If mSelvifenGroup IsNot Nothing Then mSelvifenGroup.Clear()
    mCustomerID = 0
    If mCustomer IsNot Nothing Then mCustomer.Clear()
    If mDepositPayments IsNot Nothing Then mDepositPayments.Clear()
    mDepartmentID = 0
    If Not (mDepartment Is Nothing) Then mDepartment.Clear()

    mInvoiceNo = 0
    mAmount = 0
    mDepositDate = DateTime.Now
    mReceiptText = String.Empty
    mKid = String.Empty
    ValidateMe()
  End Sub

  ''' <summary>
  ''' Writes only a valid deposit; otherwise it throws with the collected messages. Description and
  ''' KID are cut to 50 characters, and each ID is passed through IsNullIDDB with its linked object,
  ''' if built, and its stored ID.
  ''' </summary>
  Protected Overrides Sub SaveMe()
    If (IsValid) Then
      If Not (SqlCon.State <> ConnectionState.Closed) Then
        SqlCon.Open()
      End If

      Dim mSqlCommand As SqlCommand = SqlCon.CreateCommand
      mSqlCommand.Parameters.AddWithValue("DepositDate", mDepositDate)
      mSqlCommand.Parameters.AddWithValue("Description", Left(mDescription, 50))
      mSqlCommand.Parameters.AddWithValue("EmployeeID", ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
      mSqlCommand.Parameters.AddWithValue("CustomerID", ObjectBase.IsNullIDDB(mCustomer, mCustomerID))
      mSqlCommand.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)
      mSqlCommand.Parameters.AddWithValue("Kid", Left(mKid, 50))
      mSqlCommand.Parameters.AddWithValue("SelviFenID", ObjectBase.IsNullIDDB(Nothing, mSelviFenID))
      mSqlCommand.Parameters.AddWithValue("Amount", mAmount)
      mSqlCommand.Parameters.AddWithValue("SelviFenGroupID", ObjectBase.IsNullIDDB(mSelvifenGroup, mSelviFenGroupID))
      mSqlCommand.Parameters.AddWithValue("DepartmentID", ObjectBase.IsNullIDDB(mDepartment, mDepartmentID))
      mSqlCommand.Parameters.AddWithValue("ReceiptText", mReceiptText)

      ' An ID of 0 means a new row: the insert returns the generated key through its OUTPUT
      ' clause, which is stored through ChangeProperty before IdChanged is raised; otherwise the
      ' row is updated by key.
      If mID = 0 Then
        mSqlCommand.CommandText = "Insert into Deposits (DepositDate, Description, EmployeeID, CustomerID, InvoiceNo, Kid, SelviFenID, Amount, SelviFenGroupID, DepartmentID, ReceiptText) output inserted.DepositID Values (@DepositDate, @Description, @EmployeeID, @CustomerID, @InvoiceNo, @Kid, @SelviFenID, @Amount, @SelviFenGroupID, @DepartmentID, @ReceiptText)"
        Me.ChangeProperty(mID, Convert.ToInt32(mSqlCommand.ExecuteScalar))
        Me.OnIdChanged()
      Else
        mSqlCommand.Parameters.AddWithValue("DepositID", mID)
        mSqlCommand.CommandText = "Update Deposits set DepositDate=@DepositDate, Description=@Description, EmployeeID=@EmployeeID, CustomerID=@CustomerID, InvoiceNo=@InvoiceNo, Kid=@Kid, SelviFenID=@SelviFenID, Amount=@Amount, SelviFenGroupID=@SelviFenGroupID, DepartmentID=@DepartmentID, ReceiptText=@ReceiptText where DepositID=@DepositID"
        mSqlCommand.ExecuteNonQuery()
      End If
      SqlCon.Close()

      ' Once the deposit row is written, the payment list's pending changes are accepted.
      If mDepositPayments IsNot Nothing Then mDepositPayments.AcceptChanges()
    Else
      Throw New WarningException("Innskuddet er ikke gyldig" & vbCrLf & mError)
    End If

  End Sub

  ''' <summary>
  ''' Each failed rule appends one line. With no employee and no customer, for example, mError holds
  ''' two lines and IsValid becomes False.
  ''' </summary>
  Protected Sub ValidateMe()
    mError = String.Empty

    If ObjectBase.ISNullID(mEmployee, mEmployeeID) = 0 Then
      mError = vbCrLf & "Medarbeider ikke valgt"
    End If

    If ObjectBase.ISNullID(mCustomer, mCustomerID) = 0 Then
      mError &= vbCrLf & "Kunde er ikke valgt"
    End If

    If mDescription = String.Empty AndAlso mKid = String.Empty AndAlso mInvoiceNo = 0 Then
      mError &= vbCrLf & "Du må angi beskrivelse, kid eller fakturanr"
    End If

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

#End Region

#Region "Events"
  ''' <summary>
  ''' Any change to the payment list marks the deposit changed, revalidates it and raises a
  ''' notification for all properties.
  ''' </summary>
  Protected Sub PaymentsChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
    Me.SetIsChanged(True)
    Me.SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    ValidateMe()
    OnPropertyChange(String.Empty)
  End Sub

  ''' <summary>
  ''' Same as PaymentsChanged but without the property notification.
  ''' </summary>
  Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
    Me.SetIsChanged(True)
    Me.SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    ValidateMe()
  End Sub
#End Region

#Region "Interface IErrorInfoProvider & IDataErrorInfo"
  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Returns an empty string for every column, so errors are reported only through Error as a
  ''' whole.
  ''' </summary>
  Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

#Region "Copy and SqlConnection"
  ''' <summary>
  ''' Copies each payment before the base copy; reading Payments creates the list if it does not
  ''' exist yet.
  ''' </summary>
  Public Overrides Sub MakeCopy()
    For Each lDepositPayment As DepositPayment In Payments
      lDepositPayment.MakeCopy()
    Next
    MyBase.MakeCopy()
  End Sub

  Public Overrides Sub ResetSqlConnection()
    For Each lDepositPayment As DepositPayment In Payments
      lDepositPayment.ResetSqlConnection()
    Next
    MyBase.ResetSqlConnection()
  End Sub
#End Region

#Region "Add Reciept Text"
  ''' <summary>
  ''' Null or empty text is ignored, and added text is separated by a blank line. Unlike the
  ''' ReceiptText setter it assigns the field directly, so only the notification is raised and
  ''' ChangeProperty is not called.
  ''' </summary>
  Public Sub AddRecieptText(ByVal Value As String)

    If Not String.IsNullOrEmpty(Value) Then

      If String.IsNullOrEmpty(mReceiptText) Then
        mReceiptText = Value
      Else
        mReceiptText &= vbCrLf & vbCrLf & Value
      End If
      OnPropertyChange("ReceiptText")
    End If

  End Sub
#End Region

End Class
