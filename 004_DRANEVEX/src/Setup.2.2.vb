' Hands out and takes back document numbers for invoices, invoice journals, cash specifications
' and web journals, and holds the settings kept in the Setup table. Each GetNext function first
' claims the lowest released number of its type from FreeNos, and only when none is left does it
' advance the matching counter column in Setup. Each Release procedure either steps that counter
' back, when the released number was the last one issued, or parks the number in FreeNos so a
' later GetNext call returns it. The rest are settings properties, some of which raise
' PropertyChanged for bound editors, plus helpers that convert values to and from database nulls
' and copy instance values into shared fields.
Imports PELLANOR
Imports DRANEVEX.Attributes
Imports System.ComponentModel
Imports DRANEVEX.BO
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports DRANEVEX.Attributes.DefaultAttribute

Partial Public Class Setup
    Implements INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Gives a web journal number back. The update matches only when NextWebJournalNo is exactly
    ''' Number+1, which means Number was the latest one issued. In that case the counter steps back
    ''' so the same number is issued again. Example: with the counter at 51, releasing 50 sets the
    ''' counter to 50. Releasing 47 while the counter is 51 affects no row, so 47 is stored in
    ''' FreeNos with type 5.
    ''' </summary>
    Public Shared Sub ReleaseWebJournalNo(ByVal Number As Integer)
        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextWebJournalNo=@Number where NextWebJournalNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                ' ExecuteNonQuery returns the number of affected rows. A result of 0 means the
                ' counter does not stand at Number+1, so the number cannot be recovered by rolling
                ' the counter back and is parked in FreeNos instead.
                If cmd.ExecuteNonQuery = 0 Then
                    ' NumberType is added only at this point because the update above needs
                    ' nothing but @Number. The same command object and its @Number parameter are
                    ' reused for the insert.
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 5
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the next cash specification number. A freed number of type 2 is reused before the
    ''' Setup counter is advanced.
    ''' </summary>
    Public Shared Function GetNextCashSpecificationNo() As Integer

        Using con As New SqlConnection(Database.CurrentDatabase)
            ' The CTE picks the lowest free number of type 2, and the DELETE removes that row and
            ' outputs its value in one statement, so two callers cannot claim the same row.
            ' READPAST makes a concurrent caller skip a row that another transaction holds locked
            ' rather than wait for it. ROWLOCK limits the lock to that single row.
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=2 order by number) delete from cte output deleted.Number", con)
                Dim NumberInDb As Integer
                con.Open()
                ' When no free number exists, OUTPUT yields no row and ExecuteScalar returns
                ' Nothing. The implicit conversion to Integer turns that into 0, which sends
                ' control to the counter branch below.
                NumberInDb = cmd.ExecuteScalar
                If NumberInDb > 0 Then : Return NumberInDb
                Else
                    ' OUTPUT deleted returns the value from before the increment, so the caller
                    ' gets the current counter and the table keeps the next one. Example: with
                    ' NextCashSpecificationNo at 200, this returns 200 and leaves 201. The update
                    ' has no WHERE clause, so it acts on the whole Setup table as a single row.
                    cmd.CommandText = "update Setup set NextCashSpecificationNo = NextCashSpecificationNo + 1 output deleted.NextCashSpecificationNo"
                    NumberInDb = cmd.ExecuteScalar
                    Return NumberInDb
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Uses the same roll-back-or-park logic as ReleaseWebJournalNo, applied to
    ''' NextCashSpecificationNo and FreeNos type 2. Type 2 is the type GetNextCashSpecificationNo
    ''' reads back.
    ''' </summary>
    Public Shared Sub ReleaseCashSpecificationNo(ByVal Number As Integer)

        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextCashSpecificationNo=@Number where NextCashSpecificationNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 2
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Works like GetNextCashSpecificationNo, except that it claims free numbers of type 4 and
    ''' otherwise advances NextInvoiceJournalNo.
    ''' </summary>
    Public Shared Function GetNextInvoiceJournalNo() As Integer

        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=4 order by number) delete from cte output deleted.Number", con)
                Dim NumberInDb As Integer
                con.Open()
                NumberInDb = cmd.ExecuteScalar
                If NumberInDb > 0 Then : Return NumberInDb
                Else
                    cmd.CommandText = "update Setup set NextInvoiceJournalNo = NextInvoiceJournalNo + 1 output deleted.NextInvoiceJournalNo"
                    NumberInDb = cmd.ExecuteScalar
                    Return NumberInDb
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Pairs with GetNextInvoiceJournalNo. It rolls NextInvoiceJournalNo back, or records the
    ''' number under FreeNos type 4 so that function hands it out again.
    ''' </summary>
    Public Shared Sub ReleaseInvoiceJournalNo(ByVal Number As Integer)

        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextInvoiceJournalNo=@Number where NextInvoiceJournalNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 4
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Example: FreeNos holds invoice numbers 12 and 15 under type 1 and NextInvoiceNo is 40.
    ''' Successive calls return 12, 15, 40 and 41, and leave the counter at 42.
    ''' </summary>
    Public Shared Function GetNextInvoiceNo() As Integer

        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=1 order by number) delete from cte output deleted.Number", con)
                Dim NumberInDb As Integer
                con.Open()
                NumberInDb = cmd.ExecuteScalar
                If NumberInDb > 0 Then : Return NumberInDb
                Else
                    cmd.CommandText = "update Setup set NextInvoiceNo = NextInvoiceNo + 1 output deleted.NextInvoiceNo"
                    NumberInDb = cmd.ExecuteScalar
                    Return NumberInDb
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Pairs with GetNextInvoiceNo. Releasing 41 while the counter is 42 resets the counter to 41.
    ''' Releasing 12 afterwards stores 12 in FreeNos with type 1, where the next GetNextInvoiceNo
    ''' call takes it before it touches the counter.
    ''' </summary>
    Public Shared Sub ReleaseInvoiceNo(ByVal Number As Integer)

        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextInvoiceNo=@Number where NextInvoiceNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 1
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using

    End Sub

#End Region

    ''' <summary>
    ''' Writes the value straight to every row of Setup and does not touch
    ''' mAccountingJournalUsername. A Setup instance already in memory therefore keeps its old value
    ''' and raises no PropertyChanged.
    ''' </summary>
    Public Shared Sub UpdateAccountingJournalUsername(ByVal value As String)
        'We want to update this property regardless of "LightVersion"-value in table Setup, so we use a SQL-update.
        Using con As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set AccountingJournalUsername=@value", con)
                cmd.Parameters.Add("value", SqlDbType.VarChar).Value = value
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the layout id directly from the database instead of from an instance. ISNULL turns a
    ''' null column into 0. If Setup has no rows, ExecuteScalar returns Nothing, which also converts
    ''' to 0.
    ''' </summary>
    Public Shared Function GetArticleLabelLayoutId() As Integer
        Dim con As New SqlConnection(Database.CurrentDatabase)
        Dim cmd As SqlCommand
        Dim Value As Integer
        con.Open()
        cmd = con.CreateCommand
        cmd.CommandText = "Select isnull(ArticleLabelLayoutId,0) from setup"
        Value = cmd.ExecuteScalar
        con.Close()
        GetArticleLabelLayoutId = Value
    End Function

    ''' <summary>
    ''' Prepares an id for a database parameter, with 0 meaning no reference. When Field is given,
    ''' its ID wins and Value is ignored, so a Field with ID 0 gives DBNull even if Value is 7.
    ''' Without Field, a Value of 7 gives 7 and a Value of 0 gives DBNull.
    ''' </summary>
    Protected Shared Function IsNullIDDb(Field As PELLANOR.ObjectBase, Value As Integer) As Object
        If Field Is Nothing Then
            If Value = 0 Then : Return DBNull.Value
            Else : Return Value
            End If
        Else
            If Field.ID = 0 Then : Return DBNull.Value
            Else : Return Field.ID
            End If
        End If

    End Function

    ''' <summary>
    ''' Works in the reverse direction to IsNullIDDb: it replaces a DBNull read from the database
    ''' with the fallback Value. Only DBNull is replaced; Nothing or any other value is returned
    ''' unchanged.
    ''' </summary>
    Protected Shared Function IsNull(Field As Object, Value As Object) As Object
        If IsDBNull(Field) Then : Return Value
        Else : Return Field
        End If
    End Function

    ''' <summary>
    ''' Copies the current instance values into the mShared fields. Those fields reflect this
    ''' instance only as of this call, and later setter calls on the instance do not reach them
    ''' until this runs again.
    ''' </summary>
    Private Sub UpdateSharedProperties()
        mSharedReducedVatName = ReducedVatName
        mSharedLicenceNo = mLicenceNo
        mSharedGiftCardArticleID = mGiftCardArticleID
        mSharedCentralizedGiftCardId = CentralizedGiftCardId
        mSharedPrePaymentArticleId = PrePaymentArticleID
        mSharedIncludeInvoiceCustomerDiscount = IncludeInvoiceCustomerDiscount
        mSharedDeliveredOrderTemplateId = DeliveredOrderTemplateId
        mSharedWaiters = mWaiters
        mSharedProVersion = mProVersion
        mSharedALTALIOService = mALTALIOService
        mSharedApproveSelvifens = ApproveSelvifens
        mSharedInitInvoiceDate = InitInvoiceDate
        mSharedName2 = mName2
        mSharedLoginName = LoginName
        mSharedSizeName = SizeName
        mSharedColorName = ColorName
        mSharedStandardLabelType = StandardLabelType
        mSharedAlternativePriceName = AlternativePriceName
        mSharedName = mName
        mSharedMailingCity = mMailingCity
        mSharedTelephone = mTelephone
        mSharedPrinter = Printer
        mSharedLabelPrinter = LabelPrinter
        mSharedLightVersion = LightVersion
        mSharedAlternativesInPlInfo = AlternativesInPlInfo
    End Sub

#Region "Access to 'Setup'-properties"
    ''' <summary>
    ''' Auto-implemented, so setting it raises no PropertyChanged. Its value reaches
    ''' mSharedLightVersion only through UpdateSharedProperties.
    ''' </summary>
    Public Property LightVersion As Boolean
    ''' <summary>
    ''' The string passed to PropertyChangedEventArgs must match the property name exactly, because
    ''' listeners of INotifyPropertyChanged identify the changed property by that name. The same
    ''' applies to every setter below that raises the event.
    ''' </summary>
    Public Property ProVersion As Boolean
        Get
            Return mProVersion
        End Get
        Set(ByVal value As Boolean)
            mProVersion = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProVersion"))
        End Set
    End Property

    Public Property Waiters As Integer
        Get
            Return mWaiters
        End Get
        Set(ByVal value As Integer)
            mWaiters = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Waiters"))
        End Set
    End Property

    Public Property ALTALIOService As Boolean
        Get
            Return mALTALIOService
        End Get
        Set(ByVal value As Boolean)
            mALTALIOService = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ALTALIOService"))
        End Set
    End Property

    ''' <summary>
    ''' This property and the other auto-implemented ones below raise no PropertyChanged, so a bound
    ''' view does not refresh when code sets them.
    ''' </summary>
    Public Property DeliveredOrderTemplateId As Integer

    Public Property BookingEodSplitBank As Boolean

    Public Property BankInterimAccount As Integer

    Public Property ExtraAccount As Integer

    Public Property ItuPassword As String

    Public Property InactivityTimer As Integer

    Public Property Gln As String

    Public Property mCash_Account As Integer

    Public Property UseInternalEmail As Boolean

    Public Property ITUPopup As Boolean

    Public Property ItuAskExtra As Boolean

    Public Property WebRegisterUrl As String

    Public Property WebRegisterVersion As WebRegisterVersionEnum

    Public Property SelfServiceOrderForm As Boolean

    ''' <summary>
    ''' Unlike the notifying setters, this one only assigns the backing field and raises no event.
    ''' The same is true of CashMachineType and the other plain backing-field properties further
    ''' down.
    ''' </summary>
    Public Property ItuDriver As ITUForm.ItuDriverEnun
        Get
            Return mItuDriver
        End Get
        Set(ByVal value As ITUForm.ItuDriverEnun)
            mItuDriver = value
        End Set
    End Property

    Public Property LocalLogo As Image
        Get
            Return mLocalLogo
        End Get
        Set(ByVal value As Image)
            mLocalLogo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LocalLogo"))
        End Set
    End Property

    Public Property SentToBookingAccount As Integer

    Public Property InvoiceFeeFreeAccount As Integer

    Public Property ItuProtocol As ITUForm.ProtocolEnum

    ''' <summary>
    ''' Private, so only code inside Setup can use it. ReleaseWebJournalNo works on the
    ''' NextWebJournalNo database column, not on this property.
    ''' </summary>
    Private Property mNextWebJournalNo As Integer

    Public Property NoEplToCount As Boolean

    Public Property IncludeInvoiceCustomerDiscount As Boolean

    Public Property InfoPageUrl As String

    ''' <summary>
    ''' Auto-implemented. UpdateSharedProperties copies it into mSharedCentralizedGiftCardId.
    ''' </summary>
    Public Property CentralizedGiftCardId As Integer

    Public Property CompanyInfo As String

    Public Property DashboardCode As String

    Public Property NoOrderdocumentsCashOrder As Boolean

    ''' <summary>
    '''What screen to show customerscreen-picture
    ''' </summary>
    Public Property CustomerScreenNo As Integer

    Public Property CustomerScreenImageCatalog As String
        Get
            Return mCustomerScreenImageCatalog
        End Get
        Set(ByVal value As String)
            mCustomerScreenImageCatalog = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomerScreenImageCatalog"))
        End Set
    End Property

    Public Property CustomerScreenInterval As Integer

    ''' <summary>
    ''' The event name is BestsellerPath, which matches the property rather than the backing field
    ''' mBestSellerPath, whose capitalisation differs.
    ''' </summary>
    Public Property BestsellerPath As String
        Get
            Return mBestSellerPath
        End Get
        Set(value As String)
            mBestSellerPath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BestsellerPath"))
        End Set
    End Property

    Public Property BestsellerServer As String

    Public Property BestSellerUsername As String

    Public Property BestSellerPassword As String

    Public Property BestSellerCatalog As String
        Get
            Return mBestSellerCatalog
        End Get
        Set(ByVal value As String)
            mBestSellerCatalog = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BestSellerCatalog"))
        End Set
    End Property

    Public Property BestSellerPort As Integer

    Public Property ApproveSelvifens As Boolean

    Public Property AutoItuReconciliation As Boolean

    Public Property ExchangeWSUrl As String

    Public Property ExchangeUser As String

    Public Property ExchangePassword As String

    Public Property WeightReadRetries As Integer

    Public Property WeightReadTimeout As Integer

    Public Property WeightSendSuffix As String
        Get
            Return mWeightSendSuffix
        End Get
        Set(value As String)
            ' Validation runs before assignment. A value that ValidHexString rejects throws
            ' WarningException, leaves the previous suffix in place and raises no PropertyChanged.
            If ValidHexString(value) = False Then
                Throw New WarningException("Ikke en gyldig HEX streng")
            End If
            mWeightSendSuffix = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WeightSendSuffix"))
        End Set
    End Property

    Public Property WeightReceiveTerminator As String
        Get
            Return mWeightReceiveTerminator
        End Get
        Set(value As String)
            ' Uses the same guard and ordering as WeightSendSuffix, so a rejected terminator
            ' leaves the stored one unchanged.
            If ValidHexString(value) = False Then
                Throw New WarningException("Ikke en gyldig HEX streng")
            End If
            mWeightReceiveTerminator = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WeightReceiveTerminator"))
        End Set
    End Property

    Public Property CashMachineType As CashMachine.CashMachineTypeEnum
        Get
            Return mCashMachineType
        End Get
        Set(ByVal value As CashMachine.CashMachineTypeEnum)
            mCashMachineType = value
        End Set
    End Property

    Public Property CashMachineConString As String
        Get
            Return mCashMachineConString
        End Get
        Set(ByVal value As String)
            mCashMachineConString = value
        End Set
    End Property

    Public Property ShippingMethodId As Integer
        Get
            Return mShippingMethodId
        End Get
        Set(ByVal value As Integer)
            mShippingMethodId = value
        End Set
    End Property

    Public Property SMSNumbersSelviFenReport As String
        Get
            Return mSMSNumbersSelviFenReport
        End Get
        Set(ByVal value As String)
            mSMSNumbersSelviFenReport = value
        End Set
    End Property

    Public Property SMSPasswordSelviFenReport As String
        Get
            Return mSMSPasswordSelviFenReport
        End Get
        Set(ByVal value As String)
            ' Trim removes surrounding whitespace, so "  abc " is stored and later returned as
            ' "abc". A Nothing value makes Trim throw before anything is stored.
            mSMSPasswordSelviFenReport = value.Trim
        End Set
    End Property

    Public Property SMSPassword As String
        Get
            Return mSMSPassword
        End Get
        Set(ByVal value As String)
            ' The value is trimmed before storing and must not be Nothing, as with
            ' SMSPasswordSelviFenReport.
            mSMSPassword = value.Trim
        End Set
    End Property

    Public Property AccountingJournalAgreementNo As String
        Get
            Return mAccountingJournalAgreementNo
        End Get
        Set(ByVal value As String)
            mAccountingJournalAgreementNo = value
        End Set
    End Property

    Public Property AccountingJournalPassword As String
        Get
            Return mAccountingJournalPassword
        End Get
        Set(ByVal value As String)
            mAccountingJournalPassword = value
        End Set
    End Property

    Public Property AccountingJournalUsername As String
        Get
            Return mAccountingJournalUsername
        End Get
        Set(ByVal value As String)
            mAccountingJournalUsername = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AccountingJournalUsername"))
        End Set
    End Property

    Public Property PostDepartment As Boolean
        Get
            Return mPostDepartment
        End Get
        Set(ByVal value As Boolean)
            mPostDepartment = value
        End Set
    End Property

    Public Property ITUOperator As Integer
        Get
            Return mITUOperator
        End Get
        Set(ByVal value As Integer)
            ' Accepts 0 through 999999 inclusive. 999999 is stored, while 1000000 or -1 throws
            ' WarningException and keeps the old value.
            If value < 0 Or value > 999999 Then
                Throw New WarningException("ITU operatør må være fra 0 til 999999")
            End If
            mITUOperator = value
        End Set
    End Property

    Public Property ReducedVatName As String

    Public Property NewSaveGetButton As Boolean
        Get
            Return mNewSaveGetButton
        End Get
        Set(ByVal value As Boolean)
            mNewSaveGetButton = value
        End Set
    End Property

    Public Property InitInvoiceDate As Boolean

    Public ReadOnly Property ArticleLabelLayout As LabelLayout
        Get
            ' The layout is built from mArticleLabelLayoutId on the first read and cached. A later
            ' change to mArticleLabelLayoutId has no effect here as long as mArticleLabelLayout
            ' stays set.
            If mArticleLabelLayout Is Nothing Then
                mArticleLabelLayout = New LabelLayout(mArticleLabelLayoutId)
            End If
            Return mArticleLabelLayout
        End Get
    End Property

    Public Property RefundNoteLimit As Decimal
        Get
            Return mRefundNoteLimit
        End Get
        Set(ByVal value As Decimal)
            mRefundNoteLimit = value
        End Set
    End Property

    Public Property AskOrderCount As Boolean
        Get
            Return mAskOrderCount
        End Get
        Set(ByVal value As Boolean)
            mAskOrderCount = value
        End Set
    End Property

    Public Property AskOrderCountOnPark As Boolean
        Get
            Return mAskOrderCountOnPark
        End Get
        Set(ByVal value As Boolean)
            mAskOrderCountOnPark = value
        End Set
    End Property

    Public Property HideSelviFenPrintButton As Boolean
        Get
            Return mHideSelviFenPrintButton
        End Get
        Set(ByVal value As Boolean)
            mHideSelviFenPrintButton = value
        End Set
    End Property

    Public Property OrderClearPassword As String
        Get
            Return mOrderClearPassword
        End Get
        Set(ByVal value As String)
            mOrderClearPassword = value
        End Set
    End Property

    Public Property PrePayedText As String
        Get
            Return mPrePayedText
        End Get
        Set(ByVal value As String)
            mPrePayedText = value
        End Set
    End Property

    Public Property PrePaymentText As String
        Get
            Return mPrePaymentText
        End Get
        Set(ByVal value As String)
            mPrePaymentText = value
        End Set
    End Property

    Public Property PrePaymentArticleID As Integer
        Get
            Return mPrePaymentArticleID
        End Get
        Set(ByVal value As Integer)
            ' UpdateSharedProperties reads this value through the getter and copies it into
            ' mSharedPrePaymentArticleId.
            mPrePaymentArticleID = value
        End Set
    End Property

    ''' <summary>
    ''' Default is 0-tax when creating or updating Alternatives
    ''' </summary>
    Public Property DefaultAlternativeTax As Boolean
        Get
            Return mDefaultAlternativeTax
        End Get
        Set(ByVal value As Boolean)
            mDefaultAlternativeTax = value
        End Set
    End Property

    Public Property DoNotShowEmployeeButtons As Boolean
        Get
            Return mDoNotShowEmployeeButtons
        End Get
        Set(ByVal value As Boolean)
            mDoNotShowEmployeeButtons = value
        End Set
    End Property

    Public Property RequireFullPayment As Boolean
        Get
            Return mRequireFullPayment
        End Get
        Set(ByVal value As Boolean)
            mRequireFullPayment = value
        End Set
    End Property

    Public Property BackupFTPServer As String
        Get
            Return mBackupFTPServer
        End Get
        Set(ByVal value As String)
            mBackupFTPServer = value
        End Set
    End Property

    Public Property BackupFTPCatalog As String
        Get
            Return mBackupFTPCatalog
        End Get
        Set(ByVal value As String)
            mBackupFTPCatalog = value
        End Set
    End Property

    Public Property BackupFTPUser As String
        Get
            Return mBackupFTPUser
        End Get
        Set(ByVal value As String)
            mBackupFTPUser = value
        End Set
    End Property

    Public Property BackupFTPPsw As String
        Get
            Return mBackupFTPPsw
        End Get
        Set(ByVal value As String)
            mBackupFTPPsw = value
        End Set
    End Property

    Public Property BackupFTPPort As Integer
        Get
            Return mBackupFTPPort
        End Get
        Set(ByVal value As Integer)
            mBackupFTPPort = value
        End Set
    End Property

    Public Property ArticlesFromCashPassword As String
        Get
            Return mArticlesFromCashPassword
        End Get
        Set(ByVal value As String)
            mArticlesFromCashPassword = value
        End Set
    End Property

    Public Property BackupAfterSelvifen As Boolean
        Get
            Return mBackupAfterSelvifen
        End Get
        Set(ByVal value As Boolean)
            mBackupAfterSelvifen = value
        End Set
    End Property

    Public Property WeightStartPos As Integer
        Get
            Return mWeightStartPos
        End Get
        Set(ByVal value As Integer)
            mWeightStartPos = value
        End Set
    End Property

    Public Property WeightLength As Integer
        Get
            Return mWeightLength
        End Get
        Set(ByVal value As Integer)
            mWeightLength = value
        End Set
    End Property

    Public Property WeightDecimalSeparator As Char
        Get
            Return mWeightDecimalSeparator
        End Get
        Set(ByVal value As Char)
            mWeightDecimalSeparator = value
        End Set
    End Property

    Public Property WeightFactor As Decimal
        Get
            Return mWeightFactor
        End Get
        Set(ByVal value As Decimal)
            mWeightFactor = value
        End Set
    End Property

    Public Property WeightCommand As String
        Get
            Return mWeightCommand
        End Get
        Set(ByVal value As String)
            mWeightCommand = value
            ' Unlike the neighbouring Weight settings, only this setter and the two hex-validated
            ' ones notify listeners of a change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WeightCommand"))
        End Set
    End Property

    ''' <summary>
    ''' Alternatives in Pl_info in Scancart
    ''' </summary>
    Public Property AlternativesInPlInfo As Boolean
        Get
            Return mAlternativesInPlInfo
        End Get
        Set(ByVal value As Boolean)
            ' Assigns the backing field without notification. The value is copied into
            ' mSharedAlternativesInPlInfo by UpdateSharedProperties.
            mAlternativesInPlInfo = value
        End Set
    End Property

    Public Property OfficeSupplyUrl As String
        Get
            Return mOfficeSupplyUrl
        End Get
        Set(ByVal value As String)
            mOfficeSupplyUrl = value
        End Set
    End Property

    Public Property ReminderUsername As String
        Get
            Return mReminderUsername
        End Get
        Set(ByVal value As String)
            mReminderUsername = value
        End Set
    End Property

    Public Property ReminderPassword As String
        Get
            Return mReminderPassword
        End Get
        Set(ByVal value As String)
            mReminderPassword = value
        End Set
    End Property

    Public Property LabelsWithNetPrice As Boolean
        Get
            Return mLabelsWithNetPrice
        End Get
        Set(ByVal value As Boolean)
            mLabelsWithNetPrice = value
        End Set
    End Property

    Public Property VerifyUpdateDepProAcObj As Boolean
        Get
            Return mVerifyUpdateDepProAcObj
        End Get
        Set(ByVal value As Boolean)
            mVerifyUpdateDepProAcObj = value
        End Set
    End Property

    Public Property ResourcesInUse As Boolean
        Get
            Return mResourcesInUse
        End Get
        Set(ByVal value As Boolean)
            mResourcesInUse = value
        End Set
    End Property

    Public Property GiftCardThreshold As Decimal
        Get
            Return mGiftCardThreshold
        End Get
        Set(ByVal value As Decimal)
            mGiftCardThreshold = value
        End Set
    End Property

#End Region

End Class
