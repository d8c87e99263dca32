' Maps one supplier to a row of the Suppliers table. FetchMe loads a row, either by running its
' own SELECT or by reading the next row of a reader handed in. The property setters store edits,
' raise change notifications and re-run ValidateMe where the number, name or auto-number flag
' affects validity. SaveMe inserts or updates the row, guarding updates with RowVersion, and
' DeleteMe removes it. Zip setters look up the postal code to fill in the city, the country object
' is created on first read, and Fill limits lists to rows with null or 0 status unless the filter
' mentions status.
Imports PELLANOR
Imports System.ComponentModel
''' <summary>
''' The class implements IComparable by name, IDataErrorInfo with a single whole-object message, and
''' IActivePassive through Status.
''' </summary>
<ALTALIOClass("SupplierNo,Name,MailingCity,Telephone,Contact", ("Name"))> _
Public Class Supplier
    Inherits ObjectBase
    Implements IComparable
    Implements IDataErrorInfo
    Implements IActivePassive

#Region "Constructors"

    ''' <summary>
    ''' Starts an unsaved, blank supplier by calling the base Init.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 never queries the database. If no row has that SupplierID, the object falls back
    ''' to the same blank state as New().
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("SupplierID=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Me.New() runs first so the fields start blank before the Name setter stores the name,
    ''' notifies and revalidates.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Me.New()

        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies field by field without touching the database or raising change events. mIsValid is
    ''' set to True instead of being recomputed. mAutoNewNo and mRowVersion are not among the copied
    ''' fields, so they keep their defaults.
    ''' </summary>
    Public Sub New(ByVal Original As Supplier)
        mSqlId = "SupplierID"
        mError = String.Empty

        mIsValid = True

        mID = Original.mID
        mName = Original.mName
        mSupplierNo = Original.mSupplierNo
        mPurchaseOrderLayout = Original.mPurchaseOrderLayout
        mGLN = Original.mGLN
        mMailingAddress = Original.mMailingAddress
        mMailingCity = Original.mMailingCity
        mMailingZip = Original.mMailingZip
        mVisitingAddress = Original.mVisitingAddress
        mVisitingCity = Original.mVisitingCity
        mCompanyNo = Original.mCompanyNo
        mVisitingZip = Original.mVisitingZip
        mCustomerNo = Original.mCustomerNo
        mTelephone = Original.mTelephone
        mTelefax = Original.mTelefax
        mEmail = Original.mEmail
        mContact = Original.mContact
        mWebAddress = Original.mWebAddress
        mNotes = Original.mNotes
        mBankAccount = Original.mBankAccount
        mAttachXML = Original.mAttachXML
        mContactTelephone = Original.mContactTelephone
        mDefaultDiscount = Original.mDefaultDiscount
        mNewSupplierNo = Original.mNewSupplierNo
        mStatus = Original.mStatus

        ' A Country object is copied only for a positive id. It is a fresh copy of the original's
        ' Country when that was loaded, otherwise it comes from the Country cache when the cache
        ' is defined. Failing both, mCountry stays Nothing and MailingCountry creates it later. No
        ' IdChanged handler is attached on this path.
        mCountryId = Original.mCountryId
        If mCountryId > 0 Then
            If Original.mCountry IsNot Nothing Then
                mCountry = New Country(Original.mCountry)
            Else
                If Cache(Of Country).IsDefined() Then
                    mCountry = New Country(Cache(Of Country).GetID(mCountryId))
                End If
            End If
        End If

    End Sub
#End Region

#Region "Properties"
    <ALTALIOAttribute(PELLANOR.PropertyType.Int, "", 50, "Lev.nr")> _
    Public Property SupplierNo() As Integer
        Get
            Return mSupplierNo
        End Get
        Set(ByVal value As Integer)
            ' A new number first tries to load an existing supplier with that number. When that
            ' Fetch succeeds, nothing more is done here.
            If mSupplierNo <> value Then
                If Not Fetch("SupplierNo=" & value) Then
                    ' On a miss with DenyCreate set, the object is cleared and the typed number is
                    ' dropped.
                    If DenyCreate Then
                        Clear()
                        Return
                    End If

                    ' A loaded object (mID not 0) is cleared so the unknown number starts a new
                    ' supplier rather than renumbering the loaded one. Renumbering goes through
                    ' NewSupplierNo instead.
                    If mID <> 0 Then
                        Clear()
                    End If
                    ChangeProperty(mSupplierNo, value)
                    OnPropertyChange("SupplierNo")
                    ValidateMe()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only recorded here. SaveMe applies it after checking that no other supplier uses the number,
    ''' then resets it to 0. Zero means no renumbering is pending.
    ''' </summary>
    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 70, "Nytt lev.nr")> _
 Public Property NewSupplierNo() As Integer
        Get
            Return mNewSupplierNo
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mNewSupplierNo, value) Then
                OnPropertyChange("NewSupplierNo")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 200, "Lev.navn")> _
   Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Revalidates because an empty name makes the object invalid.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Postadresse")> _
    Public Property MailingAddress() As String
        Get
            Return mMailingAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMailingAddress, value) Then
                OnPropertyChange("MailingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 60, "Postnr")> _
    Public Property MailingZip() As String
        Get
            Return mMailingZip
        End Get
        Set(ByVal value As String)
            ' After a change, the trimmed zip is looked up in PostalCode, with single quotes
            ' doubled for the SQL literal. For example, " 0150 " is looked up as '0150'.
            If ChangeProperty(mMailingZip, value) Then
                OnPropertyChange("MailingZip")
                Dim Z As New PostalCode()
                If Z.Fetch("PostalCode='" & mMailingZip.Trim.Replace("'", "''") & "'") Then
                    ' A match overwrites MailingCity through its setter so the city change is
                    ' notified too. No match leaves the city as it is.
                    Me.MailingCity = Z.PostOffice
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Poststed")> _
    Public Property MailingCity() As String
        Get
            Return mMailingCity
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMailingCity, value) Then
                OnPropertyChange("MailingCity")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Besøksadresse")> _
   Public Property VisitingAddress() As String
        Get
            Return mVisitingAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mVisitingAddress, value) Then
                OnPropertyChange("VisitingAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Besøkspostnr")> _
  Public Property VisitingZip() As String
        Get
            Return mVisitingZip
        End Get
        Set(ByVal value As String)
            ' Same lookup as MailingZip, filling VisitingCity from the trimmed visiting zip.
            If ChangeProperty(mVisitingZip, value) Then
                OnPropertyChange("VisitingZip")
                Dim Z As New PostalCode()
                If Z.Fetch("PostalCode='" & mVisitingZip.Trim.Replace("'", "''") & "'") Then
                    Me.VisitingCity = Z.PostOffice
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Besøkssted")> _
   Public Property VisitingCity() As String
        Get
            Return mVisitingCity
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mVisitingCity, value) Then
                OnPropertyChange("VisitingCity")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not read or written by FetchMe or SaveMe. When true, a SupplierNo of 0 passes validation and
    ''' an insert takes its number from the table.
    ''' </summary>
    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 40, "Autonr")> _
 Public Property AutoNewNo() As Boolean
        Get
            Return mAutoNewNo
        End Get
        Set(ByVal value As Boolean)
            ' Assigned without ChangeProperty, so every assignment notifies and revalidates, even
            ' when the value is unchanged.
            mAutoNewNo = value
            OnPropertyChange("AutoNewNo")
            ValidateMe()
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Telefon")> _
 Public Property Telephone() As String
        Get
            Return mTelephone
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mTelephone, value) Then
                OnPropertyChange("Telephone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Telefaks")> _
  Public Property Telefax() As String
        Get
            Return mTelefax
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mTelefax, value) Then
                OnPropertyChange("Telefax")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "E-post")> _
 Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mEmail, value) Then
                OnPropertyChange("Email")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Kontakt")> _
    Public Property Contact() As String
        Get
            Return mContact
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mContact, value) Then
                OnPropertyChange("Contact")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Webadresse")> _
   Public Property WebAddress() As String
        Get
            Return mWebAddress
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mWebAddress, value) Then
                OnPropertyChange("WebAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 150, "Notater")> _
 Public Property Notes() As String
        Get
            Return mNotes
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mNotes, value) Then
                OnPropertyChange("Notes")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Bankkonto")> _
 Public Property BankAccount() As String
        Get
            Return mBankAccount
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mBankAccount, value) Then
                OnPropertyChange("BankAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Kontakt telefon")> _
 Public Property ContactTelephone() As String
        Get
            Return mContactTelephone
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mContactTelephone, value) Then
                OnPropertyChange("ContactTelephone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "GLN (ean)")> _
Public Property GLN() As String
        Get
            Return mGLN
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mGLN, value) Then
                OnPropertyChange("GLN")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ClearMe and a null column both fall back to the Norwegian layout.
    ''' </summary>
    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Best. formular")> _
Public Property PurchaseOrderLayout() As PrintPurchaseOrder.PurchaseOrderLayout
        Get
            Return mPurchaseOrderLayout
        End Get
        Set(ByVal value As PrintPurchaseOrder.PurchaseOrderLayout)
            If ChangeProperty(mPurchaseOrderLayout, value) Then
                OnPropertyChange("PurchaseOrderLayout")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Kundenr")> _
Public Property CustomerNo() As String
        Get
            Return mCustomerNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mCustomerNo, value) Then
                OnPropertyChange("CustomerNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Legg ved XML")> _
Public Property AttachXML() As Boolean
        Get
            Return mAttachXML
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mAttachXML, value) Then
                OnPropertyChange("AttachXML")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Org.nr.")> _
Public Property CompanyNo() As String
        Get
            Return mCompanyNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mCompanyNo, value) Then
                OnPropertyChange("CompanyNo")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Created from mCountryId on first read, and subscribed to IdChanged only then. Choosing
    ''' another country through this object therefore marks the supplier modified via
    ''' LinkedIdChanged. SaveMe writes the country id through IsNullIDDB(mCountry, mCountryId).
    ''' </summary>
    <ALTALIOAttribute(PELLANOR.PropertyType.Obj, "", 100, "Land")> _
 Public ReadOnly Property MailingCountry() As Country
        Get
            If mCountry Is Nothing Then
                mCountry = New Country(mCountryId)
                AddHandler mCountry.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCountry
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Std. rabatt")> _
Public Property DefaultDiscount() As Decimal
        Get
            Return mDefaultDiscount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mDefaultDiscount, value) Then
                OnPropertyChange("DefaultDiscount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fill hides rows whose status is neither null nor 0 unless its filter text mentions status.
    ''' </summary>
    Public Property Status As ActivePassivEnum Implements IActivePassive.Status
        Get
            Return mStatus
        End Get
        Set(ByVal value As ActivePassivEnum)
            If ChangeProperty(mStatus, value) Then
                OnPropertyChange("Status")
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Deletes by SupplierID alone, with no RowVersion check. The connection is opened if closed
    ''' and is closed in Finally whether or not the delete succeeds.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        SqlCmd.Parameters.AddWithValue("SupplierID", mID)
        SqlCmd.CommandText = "delete from Suppliers " & _
        "where SupplierID=@SupplierID"

        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' The error is rethrown as a WarningException naming the supplier number and the table
            ' taken from the SQL error message. Any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then 'Foreign key
                Throw New WarningException(
                    String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                        mSupplierNo, Database.GetTableNameFromError(ex.Message)), ex)
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs in two modes. With SqlReader Nothing, it builds its own SELECT, adding the filter when
    ''' it is not empty, and the reader closes the connection when closed. With a reader handed in,
    ''' it only reads that reader's next row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            ' The ordinals read below follow this column list, so adding or moving a column means
            ' changing both.
            SqlCmd.CommandText = "Select SupplierID, SupplierNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, Contact, WebAddress, Notes, BankAccount, ContactTelephone, RowVersion, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status from Suppliers"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' The previous id is kept so OnIdChanged fires only when the loaded row differs from
            ' the one held before.
            Dim LastID As Integer = mID
            mID = SqlReader(0)
            mSupplierNo = IsNull(SqlReader(1), 0)
            mName = IsNull(SqlReader(2), String.Empty)
            mMailingAddress = IsNull(SqlReader(3), String.Empty)
            mMailingZip = IsNull(SqlReader(4), String.Empty)
            mMailingCity = IsNull(SqlReader(5), String.Empty)
            mVisitingAddress = IsNull(SqlReader(6), String.Empty)
            mVisitingZip = IsNull(SqlReader(7), String.Empty)
            mVisitingCity = IsNull(SqlReader(8), String.Empty)
            mTelephone = IsNull(SqlReader(9), String.Empty)
            mTelefax = IsNull(SqlReader(10), String.Empty)
            mEmail = IsNull(SqlReader(11), String.Empty)
            mContact = IsNull(SqlReader(12), String.Empty)
            mWebAddress = IsNull(SqlReader(13), String.Empty)
            mNotes = IsNull(SqlReader(14), String.Empty)
            mBankAccount = IsNull(SqlReader(15), String.Empty)
            mContactTelephone = IsNull(SqlReader(16), String.Empty)
            ' RowVersion is kept as read, with no null fallback, because SaveMe's update must
            ' match it exactly.
            mRowVersion = SqlReader(17)
            mGLN = IsNull(SqlReader(18), String.Empty)
            mPurchaseOrderLayout = IsNull(SqlReader(19), PrintPurchaseOrder.PurchaseOrderLayout.Norwegian)
            mCustomerNo = IsNull(SqlReader(20), String.Empty)
            mAttachXML = IsNull(SqlReader(21), False)
            mCompanyNo = IsNull(SqlReader(22), String.Empty)

            mCountryId = IsNull(SqlReader(23), 0)

            mDefaultDiscount = IsNull(SqlReader(24), 0)
            mStatus = SqlReader.GetInt32(25)
            ' With CloseReader False the reader stays open so the caller can read further rows.
            ' The no-row branch always closes it.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' An existing Country object is retargeted by ID instead of replaced, keeping its
            ' IdChanged subscription. This happens before SetIsChanged(False), so the freshly
            ' loaded supplier ends unmodified.
            If mCountry IsNot Nothing Then
                mCountry.ID = mCountryId
            End If

            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Default)
            ValidateMe()

            If mID <> LastID Then
                Me.OnIdChanged()
            End If
            ' Raised with an empty name once all fields are loaded.
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function


    Protected Overrides Sub SaveMe()
        ' An invalid object throws a WarningException carrying mError, so nothing is written.
        If IsValid Then

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If


            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            ' Renumbering happens before any write. If another supplier already has the new
            ' number, a warning is thrown. Otherwise mSupplierNo takes it and the insert or update
            ' below writes it. For example, 50010 with NewSupplierNo 50020 unused saves as 50020.
            If mNewSupplierNo <> 0 AndAlso mNewSupplierNo <> mSupplierNo Then
                If New Supplier().Fetch("SupplierNo=" & mNewSupplierNo) Then
                    Throw New WarningException("Kunne ikke endre nr på " & mSupplierNo & " til " & mNewSupplierNo & vbCrLf & vbCrLf & "Nummeret eksisterer allerede")
                Else
                    mSupplierNo = mNewSupplierNo
                End If
            End If

            SqlCmd.Parameters.AddWithValue("SupplierNo", mSupplierNo)
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("MailingAddress", mMailingAddress)
            SqlCmd.Parameters.AddWithValue("MailingZip", mMailingZip)
            SqlCmd.Parameters.AddWithValue("MailingCity", mMailingCity)
            SqlCmd.Parameters.AddWithValue("VisitingAddress", mVisitingAddress)
            SqlCmd.Parameters.AddWithValue("VisitingZip", mVisitingZip)
            SqlCmd.Parameters.AddWithValue("VisitingCity", mVisitingCity)
            SqlCmd.Parameters.AddWithValue("Telephone", mTelephone)
            SqlCmd.Parameters.AddWithValue("Telefax", mTelefax)
            SqlCmd.Parameters.AddWithValue("Email", mEmail)
            SqlCmd.Parameters.AddWithValue("Contact", mContact)
            SqlCmd.Parameters.AddWithValue("WebAddress", mWebAddress)
            SqlCmd.Parameters.AddWithValue("Notes", mNotes)
            SqlCmd.Parameters.AddWithValue("BankAccount", mBankAccount)
            SqlCmd.Parameters.AddWithValue("ContactTelephone", mContactTelephone)
            SqlCmd.Parameters.AddWithValue("GLN", mGLN)
            SqlCmd.Parameters.AddWithValue("PurchaseOrderLayout", mPurchaseOrderLayout)
            SqlCmd.Parameters.AddWithValue("CustomerNo", mCustomerNo)
            SqlCmd.Parameters.AddWithValue("AttachXML", mAttachXML)
            SqlCmd.Parameters.AddWithValue("CompanyNo", mCompanyNo)

            SqlCmd.Parameters.AddWithValue("CountryId", IsNullIDDB(mCountry, mCountryId))
            SqlCmd.Parameters.AddWithValue("DefaultDiscount", mDefaultDiscount)
            SqlCmd.Parameters.Add("Status", SqlDbType.Int).Value = mStatus

            ' An mID of 0 means a new row.
            If mID = 0 Then
                ' With AutoNewNo, the SELECT over suppliers sets the number to the highest
                ' existing number plus 1, or 50000 when the table is empty, and @SupplierNo goes
                ' unused. For example, a highest number of 50123 gives 50124.
                If mAutoNewNo Then
                    SqlCmd.CommandText = "Insert into Suppliers (SupplierNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, Contact, WebAddress, Notes, BankAccount, ContactTelephone, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status) " & _
                            "output inserted.SupplierID, inserted.RowVersion, inserted.SupplierNo " & _
                            "select isnull(max(supplierno) + 1, 50000), @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @Telephone, @Telefax, @Email, @Contact, @WebAddress, @Notes, @BankAccount, @ContactTelephone, @GLN, @PurchaseOrderLayout, @CustomerNo, @AttachXML, @CompanyNo, @CountryId, @DefaultDiscount, @Status from suppliers"
                Else
                    SqlCmd.CommandText = "Insert into Suppliers (SupplierNo, Name, MailingAddress, MailingZip, MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, Contact, WebAddress, Notes, BankAccount, ContactTelephone, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status) " & _
                            "output inserted.SupplierID, inserted.RowVersion, inserted.SupplierNo " & _
                            "values (@SupplierNo, @Name, @MailingAddress, @MailingZip, @MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @Telephone, @Telefax, @Email, @Contact, @WebAddress, @Notes, @BankAccount, @ContactTelephone, @GLN, @PurchaseOrderLayout, @CustomerNo, @AttachXML, @CompanyNo, @CountryId, @DefaultDiscount, @Status)"
                End If
                ' The OUTPUT clause returns the new id, RowVersion and stored SupplierNo.
                ' SupplierNo is notified only if it differs from the value held, as after
                ' auto-numbering. OnIdChanged runs after the reader is disposed.
                Using SqlReader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader()
                    SqlReader.Read()
                    ChangeProperty(mID, SqlReader.GetInt32(0))
                    mRowVersion = SqlReader.GetValue(1)
                    If ChangeProperty(mSupplierNo, SqlReader.GetInt32(2)) Then OnPropertyChange("SupplierNo")
                End Using
                OnIdChanged()
            Else
                ' The update matches both id and RowVersion. Zero affected rows means the row was
                ' deleted or saved elsewhere since it was loaded.
                SqlCmd.Parameters.AddWithValue("SupplierID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update Suppliers set SupplierNo=@SupplierNo, Name=@Name, MailingAddress=@MailingAddress, MailingZip=@MailingZip, MailingCity=@MailingCity, VisitingAddress=@VisitingAddress, VisitingZip=@VisitingZip, VisitingCity=@VisitingCity, Telephone=@Telephone, Telefax=@Telefax, Email=@Email, Contact=@Contact, WebAddress=@WebAddress, Notes=@Notes, BankAccount=@BankAccount, ContactTelephone=@ContactTelephone, GLN=@GLN, PurchaseOrderLayout=@PurchaseOrderLayout, CustomerNo=@CustomerNo, AttachXML=@AttachXML, CompanyNo=@CompanyNo, CountryId=@CountryId, DefaultDiscount=@DefaultDiscount, Status=@Status " &
                "where SupplierID=@SupplierID and RowVersion=@RowVersion"

                If SqlCmd.ExecuteNonQuery() = 0 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                End If

                ' The new RowVersion is re-read so the next save from this object matches it.
                SqlCmd.CommandText = "Select RowVersion from Suppliers where SupplierID=@SupplierID"
                mRowVersion = SqlCmd.ExecuteScalar()
            End If
            SqlCon.Close()

            ' Clears the pending renumber only after a successful save, then refreshes all
            ' bindings.
            If mNewSupplierNo <> 0 Then
                mNewSupplierNo = 0
                OnPropertyChange("")
            End If

        Else
            Throw New WarningException("Leverandør er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Sets the key column name used for this class and starts every string field as empty rather
    ''' than Nothing. Number, flag and country fields keep their defaults.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "SupplierID"
        mName = String.Empty
        mGLN = String.Empty
        mMailingAddress = String.Empty
        mMailingCity = String.Empty
        mMailingZip = String.Empty
        mCustomerNo = String.Empty
        mVisitingAddress = String.Empty
        mVisitingCity = String.Empty
        mVisitingZip = String.Empty
        mTelephone = String.Empty
        mTelefax = String.Empty
        mCompanyNo = String.Empty
        mEmail = String.Empty
        mContact = String.Empty
        mWebAddress = String.Empty
        mNotes = String.Empty
        mBankAccount = String.Empty
        mContactTelephone = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets to a blank supplier with the Norwegian layout and Active status. mID and mAutoNewNo
    ''' are not touched here.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCountryId = 0
        ' The Country object is cleared rather than dropped, so its IdChanged subscription
        ' survives.
        If mCountry IsNot Nothing Then
            mCountry.Clear()
        End If
        mPurchaseOrderLayout = PrintPurchaseOrder.PurchaseOrderLayout.Norwegian
        mSupplierNo = 0
        mStatus = ActivePassivEnum.Active

        mName = String.Empty
        mGLN = String.Empty
        mMailingAddress = String.Empty
        mMailingCity = String.Empty
        mMailingZip = String.Empty
        mVisitingAddress = String.Empty
        mVisitingCity = String.Empty
        mCompanyNo = String.Empty
        mVisitingZip = String.Empty
        mCustomerNo = String.Empty
        mTelephone = String.Empty
        mTelefax = String.Empty
        mEmail = String.Empty
        mContact = String.Empty
        mWebAddress = String.Empty
        mNotes = String.Empty
        mBankAccount = String.Empty
        mAttachXML = False
        mContactTelephone = String.Empty
        mDefaultDiscount = Nothing
        mNewSupplierNo = Nothing
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Messages accumulate in mError. A 0 number without AutoNewNo plus an empty name gives both
    ''' messages joined by a line break. A name error alone leaves mError starting with a line
    ''' break.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mSupplierNo = 0 AndAlso Not mAutoNewNo Then
            mError = "Leverandørnr kan ikke være 0"
        End If
        If mName.Length <= 0 Then
            mError &= vbCrLf & "Navn kan ikke være blankt"
        End If

        ' Any message makes the object invalid, and SaveMe then refuses to save.
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Handles IdChanged from the linked Country, marking the supplier changed and Modified and
    ''' refreshing every property.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Modified)
        OnPropertyChange("")
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty. Validation is reported only through Error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Sorts by name with String.CompareTo. obj must be a Supplier.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return mName.CompareTo(CType(obj, Supplier).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Adds a status condition to the caller's filter unless the filter mentions status in any
    ''' letter case. For example, "Name like 'A%'" becomes "(status is null or status=0) and (Name
    ''' like 'A%')", while "Status=1" passes unchanged. An empty filter gives just the status
    ''' condition.
    ''' </summary>
    Public Overrides Function Fill(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String) As Boolean
        If Filter <> "" Then
            If Not Filter.ToLower.Contains("status") Then
                Filter = "(status is null or status=0) and (" & Filter & ")"
            End If
        Else
            Filter = "status is null or status=0"
        End If
        Return MyBase.Fill(SqlReader, Filter)
    End Function

#End Region

#Region "Member Variables"
    Private mStatus As ActivePassivEnum
    Private mDefaultDiscount As Decimal
    ''' <summary>
    ''' May be Nothing while mCountryId already holds the id. It is created by MailingCountry or
    ''' copied in the copy constructor.
    ''' </summary>
    Private mCountry As Country
    Private mCountryId As Integer
    Private mCompanyNo As String
    Private mAttachXML As Boolean
    Private mCustomerNo As String
    Private mPurchaseOrderLayout As PrintPurchaseOrder.PurchaseOrderLayout
    Private mGLN As String
    Private mTelephone As String
    Private mTelefax As String
    Private mEmail As String
    Private mContact As String
    Private mWebAddress As String
    Private mNotes As String
    Private mSupplierNo As Integer
    Private mName As String
    Private mMailingAddress As String
    Private mMailingZip As String
    Private mMailingCity As String
    Private mVisitingAddress As String
    Private mVisitingZip As String
    Private mVisitingCity As String
    Private mError As String 'validation
    ''' <summary>
    ''' Kept only in memory. FetchMe does not read it, and neither InitMe nor ClearMe resets it.
    ''' </summary>
    Private mAutoNewNo As Boolean
    Private mBankAccount As String
    Private mContactTelephone As String
    ''' <summary>
    ''' Zero means no renumber is pending. SaveMe resets it to 0 after saving.
    ''' </summary>
    Private mNewSupplierNo As Integer
#End Region

End Class
