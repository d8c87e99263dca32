' Loads, validates and saves one supplier row in the Suppliers table with ADO.NET, by overriding
' the base class's FetchMe, SaveMe, DeleteMe, InitMe and ClearMe hooks. Property setters record
' changes through ChangeProperty and raise change notifications. Several setters also re-run
' ValidateMe, which rebuilds mError and the valid flag that SaveMe checks before it writes
' anything. Setting SupplierNo also works as a lookup that loads an existing supplier, and
' changing a zip code fills in the matching city from PostalCode. A new number for an existing
' supplier is held in NewSupplierNo until SaveMe checks it and applies it, and updates use
' RowVersion to detect concurrent edits.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports PELLANOR

''' <summary>
''' Implements IDataErrorInfo so bound views can show the validation text, IComparable so
''' suppliers sort by name, and IActivePassive to expose Status, which Fill uses to hide
''' non-zero statuses.
''' </summary>
<PELLANOR.ALTALIOClass("SupplierNo,Name,MailingCity,Telephone,Contact", "Name")>
Public Class Supplier
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo, IComparable, PELLANOR.IActivePassive

    ''' <summary>
    ''' Stored as an integer in the Status column; Fill lists only rows where it is null or 0
    ''' unless the caller filters on status.
    ''' </summary>
    Dim mStatus As PELLANOR.ActivePassivEnum
    Dim mDefaultDiscount As Decimal
    ''' <summary>
    ''' Lazily created by MailingCountry, or copied in the copy constructor; Nothing until then,
    ''' so code must not assume it exists.
    ''' </summary>
    Dim mCountry As Country
    ''' <summary>
    ''' Country key as stored in the row; it is kept even when mCountry is Nothing, and FetchMe
    ''' pushes it into mCountry when that object exists.
    ''' </summary>
    Dim mCountryId As System.Int32
    Dim mCompanyNo As System.String
    Dim mAttachXML As System.Boolean
    Dim mCustomerNo As System.String
    Dim mPurchaseOrderLayout As PrintPurchaseOrder.PurchaseOrderLayout
    Dim mGLN As System.String
    Dim mTelephone As System.String
    Dim mTelefax As System.String
    Dim mEmail As System.String
    Dim mContact As System.String
    Dim mWebAddress As System.String
    Dim mNotes As System.String
    Dim mSupplierNo As System.Int32
    Dim mName As System.String
    Dim mMailingAddress As System.String
    Dim mMailingZip As System.String
    Dim mMailingCity As System.String
    Dim mVisitingAddress As System.String
    Dim mVisitingZip As System.String
    Dim mVisitingCity As System.String
    ''' <summary>
    ''' Newline-separated validation messages rebuilt by ValidateMe; empty means valid, and
    ''' SaveMe appends it to the exception it throws for an invalid supplier.
    ''' </summary>
    Dim mError As String
    ''' <summary>
    ''' Never read from or written to the database; when True, a SupplierNo of 0 passes
    ''' validation and an insert takes its number from the database.
    ''' </summary>
    Dim mAutoNewNo As Boolean
    Dim mBankAccount As System.String
    Dim mContactTelephone As System.String
    ''' <summary>
    ''' Pending renumber target for an existing supplier; 0 means no change, and SaveMe resets
    ''' it to 0 after a successful save.
    ''' </summary>
    Dim mNewSupplierNo As System.Int32

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 skips the database; an ID with no matching row also falls back to Init, so
    ''' the caller gets an empty, unsaved supplier instead of an error.
    ''' </summary>
    Public Sub New(ID As Int32)
        MyBase.New()
        If ID = 0 OrElse Not Fetch("SupplierID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Name is assigned through the property, so validation runs again, but the object stays
    ''' invalid while SupplierNo is 0 and AutoNewNo is False.
    ''' </summary>
    Public Sub New(Name As String)
        MyBase.New()
        Init()
        Me.Name = Name
    End Sub
    ''' <summary>
    ''' Copies field by field without calling Fetch; the base constructor runs implicitly,
    ''' mAutoNewNo keeps its default of False, and the validation state is set to valid directly
    ''' rather than computed.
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
        mCountryId = Original.mCountryId
        ' A country is copied only for a positive id: from the original's loaded object if it
        ' has one, else from the country cache when that is defined; otherwise mCountry stays
        ' Nothing until MailingCountry builds it.
        If mCountryId > 0 Then

            If Not Original.mCountry Is Nothing Then
                mCountry = New Country(Original.mCountry)
            ElseIf PELLANOR.Cache(Of Country).IsDefined Then
                mCountry = New Country(PELLANOR.Cache(Of Country).GetID(mCountryId))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting a number loads the supplier that already has it, because Fetch overwrites every
    ''' field from that row. If no row matches, DenyCreate clears the object; otherwise an
    ''' already-saved supplier (mID not 0) is cleared first, so the new number starts a blank
    ''' record instead of renumbering. For example, with supplier 7 loaded, typing an unused
    ''' 50020 leaves a cleared object numbered 50020. To renumber an existing supplier, use
    ''' NewSupplierNo.
    ''' </summary>
    <ALTALIO(PELLANOR.PropertyType.RequiredField, MaxLength:=50, ALTALIOCaption:="Lev.nr")>
    Public Property SupplierNo As Integer
        Get
            Return mSupplierNo
        End Get
        Set
            If Value <> mSupplierNo Then
                If Not Fetch("SupplierNo=" & Value) Then
                    If DenyCreate Then
                        Clear()
                    Else
                        If mID <> 0 Then Clear()
                        ChangeProperty(mSupplierNo, Value)
                        OnPropertyChange("SupplierNo")
                        ValidateMe()
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only recorded here; SaveMe rejects it if another supplier already has this number, and
    ''' otherwise writes it as SupplierNo.
    ''' </summary>
    <ALTALIO(PELLANOR.PropertyType.Simple, MaxLength:=70, ALTALIOCaption:="Nytt lev.nr")>
    Public Property NewSupplierNo As Integer
        Get
            Return mNewSupplierNo
        End Get
        Set
            If ChangeProperty(mNewSupplierNo, Value) Then OnPropertyChange("NewSupplierNo")
        End Set
    End Property

    ''' <summary>
    ''' Re-validates because a blank name makes the supplier invalid.
    ''' </summary>
    <ALTALIO(PELLANOR.PropertyType.Simple, MaxLength:=200, ALTALIOCaption:="Lev.navn")>
    Public Overloads Property Name As String
        Get
            Return mName
        End Get
        Set
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Postadresse")>
    Public Property MailingAddress As String
        Get
            Return mMailingAddress
        End Get
        Set
            If ChangeProperty(mMailingAddress, Value) Then OnPropertyChange("MailingAddress")
        End Set
    End Property
    <ALTALIO(MaxLength:=60, ALTALIOCaption:="Postnr")>
    Public Property MailingZip As String
        Get
            Return mMailingZip
        End Get
        Set
            ' After a real change, looks up the trimmed zip in PostalCode with single quotes
            ' doubled for the SQL literal; a match sets MailingCity through its property, so
            ' that change is also notified, and no match leaves the city unchanged.
            If ChangeProperty(mMailingZip, Value) Then
                OnPropertyChange("MailingZip")
                Dim MyPostalCode As New PostalCode
                If MyPostalCode.Fetch("PostalCode='" & mMailingZip.Trim.Replace("'", "''") & "'") Then
                    MailingCity = MyPostalCode.PostOffice
                End If
            End If
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Poststed")>
    Public Property MailingCity As String
        Get
            Return mMailingCity
        End Get
        Set
            If ChangeProperty(mMailingCity, Value) Then OnPropertyChange("MailingCity")
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Besøksadresse")>
    Public Property VisitingAddress As String
        Get
            Return mVisitingAddress
        End Get
        Set
            If ChangeProperty(mVisitingAddress, Value) Then OnPropertyChange("VisitingAddress")
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Besøkspostnr")>
    Public Property VisitingZip As String
        Get
            Return mVisitingZip
        End Get
        Set
            ' Same lookup as MailingZip, but it fills VisitingCity.
            If ChangeProperty(mVisitingZip, Value) Then
                OnPropertyChange("VisitingZip")
                Dim MyPostalCode As New PostalCode
                If MyPostalCode.Fetch("PostalCode='" & mVisitingZip.Trim.Replace("'", "''") & "'") Then
                    VisitingCity = MyPostalCode.PostOffice
                End If
            End If
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Besøkssted")>
    Public Property VisitingCity As String
        Get
            Return mVisitingCity
        End Get
        Set
            If ChangeProperty(mVisitingCity, Value) Then OnPropertyChange("VisitingCity")
        End Set
    End Property

    ''' <summary>
    ''' Assigned without ChangeProperty and always re-validated, since this flag decides whether
    ''' a SupplierNo of 0 is acceptable.
    ''' </summary>
    <ALTALIO(MaxLength:=40, ALTALIOCaption:="Autonr")>
    Public Property AutoNewNo As Boolean
        Get
            Return mAutoNewNo
        End Get
        Set
            mAutoNewNo = Value
            OnPropertyChange("AutoNewNo")
            ValidateMe()
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Telefon")>
    Public Property Telephone As String
        Get
            Return mTelephone
        End Get
        Set
            If ChangeProperty(mTelephone, Value) Then OnPropertyChange("Telephone")
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Telefaks")>
    Public Property Telefax As String
        Get
            Return mTelefax
        End Get
        Set
            If ChangeProperty(mTelefax, Value) Then OnPropertyChange("Telefax")
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="E-post")>
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set
            If ChangeProperty(mEmail, Value) Then OnPropertyChange("Email")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Kontakt")>
    Public Property Contact As String
        Get
            Return mContact
        End Get
        Set(value As String)
            If ChangeProperty(mContact, value) Then OnPropertyChange("Contact")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Webadresse")>
    Public Property WebAddress As String
        Get
            Return mWebAddress
        End Get
        Set
            If ChangeProperty(mWebAddress, Value) Then OnPropertyChange("WebAddress")
        End Set
    End Property

    <ALTALIO(MaxLength:=150, ALTALIOCaption:="Notater")>
    Public Property Notes As String
        Get
            Return mNotes
        End Get
        Set(value As String)
            If ChangeProperty(mNotes, value) Then OnPropertyChange("Notes")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Bankkonto")>
    Public Property BankAccount As String
        Get
            Return mBankAccount
        End Get
        Set
            If ChangeProperty(mBankAccount, Value) Then OnPropertyChange("BankAccount")
        End Set
    End Property
    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Kontakt telefon")>
    Public Property ContactTelephone As String
        Get
            Return mContactTelephone
        End Get
        Set
            If ChangeProperty(mContactTelephone, Value) Then OnPropertyChange("ContactTelephone")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="GLN (ean)")>
    Public Property GLN As String
        Get
            Return mGLN
        End Get
        Set
            If ChangeProperty(mGLN, Value) Then OnPropertyChange("GLN")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Best. formular")>
    Public Property PurchaseOrderLayout As PrintPurchaseOrder.PurchaseOrderLayout
        Get
            Return mPurchaseOrderLayout
        End Get
        Set
            If ChangeProperty(mPurchaseOrderLayout, Value) Then OnPropertyChange("PurchaseOrderLayout")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Kundenr")>
    Public Property CustomerNo As String
        Get
            Return mCustomerNo
        End Get
        Set(value As String)
            If ChangeProperty(mCustomerNo, value) Then OnPropertyChange("CustomerNo")
        End Set
    End Property

    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Legg ved XML")>
    Public Property AttachXML As Boolean
        Get
            Return mAttachXML
        End Get
        Set(value As Boolean)
            If ChangeProperty(mAttachXML, value) Then OnPropertyChange("AttachXML")
        End Set
    End Property


    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Org.nr.")>
    Public Property CompanyNo As String
        Get
            Return mCompanyNo
        End Get
        Set(value As String)
            If ChangeProperty(mCompanyNo, value) Then OnPropertyChange("CompanyNo")
        End Set
    End Property

    ''' <summary>
    ''' The first read builds the country from mCountryId and subscribes to its IdChanged event,
    ''' so choosing another country through this object marks the supplier dirty via
    ''' LinkedIdChanged.
    ''' </summary>
    <ALTALIO(PropertyType.LinkedObject, MaxLength:=100, ALTALIOCaption:="Land")>
    Public ReadOnly Property MailingCountry As Country
        Get
            If mCountry Is Nothing Then
                mCountry = New Country(mCountryId)
                AddHandler mCountry.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCountry
        End Get
    End Property


    <ALTALIO(MaxLength:=100, ALTALIOCaption:="Std. rabatt")>
    Public Property DefaultDiscount As Decimal
        Get
            Return mDefaultDiscount
        End Get
        Set
            If ChangeProperty(mDefaultDiscount, Value) Then OnPropertyChange("DefaultDiscount")
        End Set
    End Property
    Public Property Status As PELLANOR.ActivePassivEnum Implements PELLANOR.IActivePassive.Status
        Get
            Return mStatus
        End Get
        Set
            If ChangeProperty(mStatus, Value) Then OnPropertyChange("Status")
        End Set
    End Property
    ''' <summary>
    ''' Deletes by primary key and closes the connection in Finally on every path. SQL Server
    ''' error 547 is a constraint conflict, here a row that still references the supplier. It
    ''' becomes a WarningException that names the supplier number and the table parsed from the
    ''' server message; any other SQL error is rethrown unchanged.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand
        SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("SupplierID", mID)
        SqlCmd.CommandText = "delete from Suppliers where SupplierID=@SupplierID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mSupplierNo, PELLANOR.Database.GetTableNameFromError(ex.Message)), ex)
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Works in two modes. With no reader, it builds the select, appends Filter as raw SQL
    ''' after WHERE (callers must quote and escape values), and opens a reader that closes the
    ''' connection when the reader closes. With a reader, it takes the next row from the
    ''' caller's reader, which lets a caller walk many rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select SupplierID, SupplierNo, Name, MailingAddress, MailingZip, MailingCity, " _
                    & "VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, Contact, WebAddress, " _
                    & "Notes, BankAccount, ContactTelephone, RowVersion, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status from Suppliers"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Column ordinals below must follow the select list order exactly; a new column has to
        ' be added in both places at the same position.
        If SqlReader.Read Then
            ' The previous ID is kept so IdChanged is raised only when a different row was
            ' loaded.
            Dim oldId As Int32 = mID
            mID = CInt(SqlReader(0))
            mSupplierNo = CInt(IsNull(SqlReader(1), 0))
            mName = CStr(IsNull(SqlReader(2), String.Empty))
            mMailingAddress = CStr(IsNull(SqlReader(3), String.Empty))
            mMailingZip = CStr(IsNull(SqlReader(4), String.Empty))
            mMailingCity = CStr(IsNull(SqlReader(5), String.Empty))
            mVisitingAddress = CStr(IsNull(SqlReader(6), String.Empty))
            mVisitingZip = CStr(IsNull(SqlReader(7), String.Empty))
            mVisitingCity = CStr(IsNull(SqlReader(8), String.Empty))
            mTelephone = CStr(IsNull(SqlReader(9), String.Empty))
            mTelefax = CStr(IsNull(SqlReader(10), String.Empty))
            mEmail = CStr(IsNull(SqlReader(11), String.Empty))
            mContact = CStr(IsNull(SqlReader(12), String.Empty))
            mWebAddress = CStr(IsNull(SqlReader(13), String.Empty))
            mNotes = CStr(IsNull(SqlReader(14), String.Empty))
            mBankAccount = CStr(IsNull(SqlReader(15), String.Empty))
            mContactTelephone = CStr(IsNull(SqlReader(16), String.Empty))
            ' The row version is kept as an opaque value and sent back in the UPDATE's WHERE
            ' clause for the concurrency check.
            mRowVersion = SqlReader(17)
            mGLN = CStr(IsNull(SqlReader(18), String.Empty))
            ' A null layout becomes Norwegian, the same default ClearMe uses.
            mPurchaseOrderLayout = CType(IsNull(SqlReader(19), PrintPurchaseOrder.PurchaseOrderLayout.Norwegian), PrintPurchaseOrder.PurchaseOrderLayout)
            mCustomerNo = CStr(IsNull(SqlReader(20), String.Empty))
            mAttachXML = CBool(IsNull(SqlReader(21), False))
            mCompanyNo = CStr(IsNull(SqlReader(22), String.Empty))
            mCountryId = CInt(IsNull(SqlReader(23), 0))
            mDefaultDiscount = CDec(IsNull(SqlReader(24), 0))
            ' Rows read here need a non-null Status, because GetInt32 is used without the
            ' IsNull fallback the other columns have.
            mStatus = CType(SqlReader.GetInt32(25), PELLANOR.ActivePassivEnum)
            ' With CloseReader False the caller's reader stays open for further rows.
            If CloseReader Then SqlReader.Close()
            ' Keeps an already created country object in step with the loaded key; when it is
            ' Nothing, MailingCountry builds it from mCountryId later.
            If Not mCountry Is Nothing Then mCountry.ID = mCountryId
            ' The object is marked unchanged and clean before validation and events run, so
            ' listeners see a freshly loaded state.
            SetIsChanged(False)
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Clean)
            ValidateMe()
            If mID <> oldId Then OnIdChanged()
            ' Raised with an empty property name after a full load, since every field may have
            ' changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row: the reader is closed and False is returned, leaving every field as it
            ' was.
            SqlReader.Close()
            Return False
        End If
    End Function
    ''' <summary>
    ''' An invalid supplier is never written; the else branch throws with the collected
    ''' messages. A pending renumber is checked against existing rows with a separate Supplier
    ''' object before any write. A clash throws, and otherwise the new number replaces
    ''' mSupplierNo so the INSERT or UPDATE below stores it.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            If mNewSupplierNo <> 0 AndAlso mNewSupplierNo <> mSupplierNo Then
                Dim MySupplier As New Supplier()
                If MySupplier.Fetch("SupplierNo=" & mNewSupplierNo) Then
                    Throw New WarningException("Kunne ikke endre nr på " & mSupplierNo & " til " & mNewSupplierNo & vbNewLine & vbNewLine & "Nummeret eksisterer allerede")
                Else
                    mSupplierNo = mNewSupplierNo
                End If
            End If
            ' AddWithValue infers the SQL type from each value; Status is added with an
            ' explicit Int type because it is an enum.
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
            SqlCmd.Parameters.Add("Status", System.Data.SqlDbType.Int).Value = mStatus

            ' An ID of 0 means the row does not exist yet, so it is inserted; otherwise the
            ' existing row is updated.
            If mID = 0 Then
                ' INSERT … SELECT with an ungrouped MAX always yields exactly one row. The
                ' number is the highest existing SupplierNo plus one, or 50000 when the table
                ' is empty and MAX is null. For example, a highest number of 50012 gives
                ' 50013. The @SupplierNo parameter is not used in this form.
                If mAutoNewNo Then
                    SqlCmd.CommandText = "Insert into Suppliers (SupplierNo, Name, MailingAddress, MailingZip, " _
                                      & "MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, " _
                                      & "Contact, WebAddress, Notes, BankAccount, ContactTelephone, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status) output inserted.SupplierID, inserted.RowVersion, inserted.SupplierNo " _
                                      & "select isnull(max(supplierno) + 1, 50000), @Name, @MailingAddress, @MailingZip, " _
                                      & "@MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @Telephone, @Telefax, @Email, " _
                                      & "@Contact, @WebAddress, @Notes, @BankAccount, @ContactTelephone, @GLN, @PurchaseOrderLayout, @CustomerNo, @AttachXML, @CompanyNo, @CountryId, @DefaultDiscount, @Status from suppliers"
                Else
                    ' Inserts the caller's SupplierNo as given.
                    SqlCmd.CommandText = "Insert into Suppliers (SupplierNo, Name, MailingAddress, MailingZip, " _
                                      & "MailingCity, VisitingAddress, VisitingZip, VisitingCity, Telephone, Telefax, Email, " _
                                      & "Contact, WebAddress, Notes, BankAccount, ContactTelephone, GLN, PurchaseOrderLayout, CustomerNo, AttachXML, CompanyNo, CountryId, DefaultDiscount, Status) output inserted.SupplierID, inserted.RowVersion, inserted.SupplierNo " _
                                      & "values (@SupplierNo, @Name, @MailingAddress, @MailingZip, " _
                                      & "@MailingCity, @VisitingAddress, @VisitingZip, @VisitingCity, @Telephone, @Telefax, @Email, " _
                                      & "@Contact, @WebAddress, @Notes, @BankAccount, @ContactTelephone, @GLN, @PurchaseOrderLayout, @CustomerNo, @AttachXML, @CompanyNo, @CountryId, @DefaultDiscount, @Status)"
                End If
                ' The OUTPUT clause returns one row with the new ID, the row version and the
                ' number actually stored, which matters when the number was generated.
                Using dr As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                    dr.Read()
                    ChangeProperty(mID, dr.GetInt32(0))
                    mRowVersion = dr.GetValue(1)
                    If ChangeProperty(mSupplierNo, dr.GetInt32(2)) Then
                        OnPropertyChange("SupplierNo")
                    End If
                End Using
                ' Raised after the new ID is stored so listeners see the saved key.
                OnIdChanged()
            Else
                ' The update matches on both ID and row version; if no row is affected,
                ' another user changed or deleted the supplier since it was loaded.
                SqlCmd.Parameters.AddWithValue("SupplierID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update Suppliers set SupplierNo=@SupplierNo, Name=@Name, " _
                & "MailingAddress=@MailingAddress, MailingZip=@MailingZip, MailingCity=@MailingCity, " _
                & "VisitingAddress=@VisitingAddress, VisitingZip=@VisitingZip, VisitingCity=@VisitingCity, " _
                & "Telephone=@Telephone, Telefax=@Telefax, Email=@Email, Contact=@Contact, " _
                & "WebAddress=@WebAddress, Notes=@Notes, BankAccount=@BankAccount, " _
                & "ContactTelephone=@ContactTelephone, GLN=@GLN, " _
                & "PurchaseOrderLayout=@PurchaseOrderLayout, CustomerNo=@CustomerNo, AttachXML=@AttachXML, CompanyNo=@CompanyNo, CountryId=@CountryId, DefaultDiscount=@DefaultDiscount, Status=@Status " _
                & "where SupplierID=@SupplierID and RowVersion=@RowVersion"
                If SqlCmd.ExecuteNonQuery = 0 Then
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                End If
                ' The new row version is read back so the next save from this object passes
                ' the concurrency check.
                SqlCmd.CommandText = "Select RowVersion from Suppliers where SupplierID=@SupplierID"
                mRowVersion = SqlCmd.ExecuteScalar
            End If
            SqlCon.Close()
            ' After a successful save the pending renumber is cleared and all bindings are
            ' refreshed.
            If mNewSupplierNo <> 0 Then
                mNewSupplierNo = 0
                OnPropertyChange(String.Empty)
            End If
        Else
            Throw New WarningException("Leverandør er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub
    ''' <summary>
    ''' Strings start empty rather than Nothing, because ValidateMe reads mName.Length and the
    ''' zip setters call Trim. Numeric and enum fields keep their default values. The validation
    ''' that runs at the end leaves a new supplier invalid until it has a name and either a
    ''' number or AutoNewNo.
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
    ''' Resets every persisted field to its empty state. It leaves mAutoNewNo unchanged, and it
    ''' clears the country object instead of dropping it, so its IdChanged subscription stays in
    ''' place. The layout goes back to Norwegian, matching FetchMe's null default.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCountryId = 0
        If Not mCountry Is Nothing Then mCountry.Clear()
        mPurchaseOrderLayout = PrintPurchaseOrder.PurchaseOrderLayout.Norwegian
        mSupplierNo = 0
        mStatus = CType(0, PELLANOR.ActivePassivEnum)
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
        mDefaultDiscount = 0
        mNewSupplierNo = 0
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Builds messages in a fixed order; the name message always starts with a newline. For
    ''' example, with SupplierNo 0, AutoNewNo False and Name "", mError holds the number
    ''' message, a newline and the name message, and the object is marked invalid. With only the
    ''' name blank, mError begins with a newline.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mSupplierNo = 0 AndAlso Not mAutoNewNo Then mError = "Leverandørnr kan ikke være 0"
        If mName.Length <= 0 Then mError &= vbNewLine & "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    ''' <summary>
    ''' Handler for the linked country's IdChanged event: a new country changes the supplier, so
    ''' it is marked changed and dirty and all bindings are refreshed.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Dirty)
        OnPropertyChange(String.Empty)
    End Sub
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so per-field errors never show; all messages
    ''' come through Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Orders by name with String.CompareTo, which is culture-sensitive. obj must be a
    ''' Supplier: another type makes CType throw, and Nothing fails when Other.mName is read.
    ''' </summary>
    Public Overloads Function CompareTo(obj As Object) As Int32 Implements IComparable.CompareTo
        Dim Other As Supplier = CType(obj, Supplier)
        Return mName.CompareTo(Other.mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Unless the caller's filter mentions "status" in any letter case, only rows with a null
    ''' or 0 status are returned. For example, "Name like 'A%'" becomes "(status is null or
    ''' status=0) and (Name like 'A%')". The parentheses stop an OR in the caller's filter from
    ''' bypassing the status test. Any filter text containing "status", even inside another word
    ''' or value, turns this restriction off.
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

End Class
