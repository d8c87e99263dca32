' Exposes the Setup record's configuration in two ways: instance properties that hold loaded
' values, and Shared read-only properties that return either copies taken by
' UpdateSharedProperties or user settings read directly through My.Settings. It also hands out and
' takes back sequential numbers for invoices, invoice journals, cash specifications, cash journals
' and web journals. The FreeNos table serves as a pool of returned numbers, and a counter column
' in Setup supplies new ones. A number from a GetNext function that ends up unused should go to
' the matching Release sub so it can be issued again. Some setters raise PropertyChanged for data
' binding, and a few validate input before storing it.
Imports System.Data.SqlClient
Imports PELLANOR

Partial Public Class Setup
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Reads the user-scoped setting directly, unlike the SMSNumbersSelviFenReport instance
    ''' property, which returns its own backing field, so the two can hold different values.
    ''' </summary>
    Public Shared Function GetSMSNumbersSelviFenReport() As String
        Return My.Settings.SMSNumbersSelviFenReport
    End Function

    ''' <summary>
    ''' Returns the copy taken by the last UpdateSharedProperties call, not the live InitInvoiceDate
    ''' of any instance.
    ''' </summary>
    Public Shared ReadOnly Property SharedInitInvoiceDate() As Boolean
        Get
            Return mSharedInitInvoiceDate
        End Get
    End Property

    ''' <summary>
    ''' Maps the numeric Language setting to a culture name: 0 gives an empty string, 3 gives en-GB,
    ''' 4 gives sv-SE, and 1 or any unlisted value gives nb-NO. For example, settings of 2 and 7
    ''' both return nb-NO.
    ''' </summary>
    Public Shared ReadOnly Property SharedCultureSpecificLanguage() As String
        Get
            Select Case My.Settings.Language
                Case 0
                    Return String.Empty
                Case 3
                    Return "en-GB"
                Case 1
                    Return "nb-NO"
                Case 4
                    Return "sv-SE"
                Case Else
                    Return "nb-NO"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Shared properties that read My.Settings on every call follow the current user settings
    ''' rather than the Setup instance, and they need no UpdateSharedProperties call to be current.
    ''' </summary>
    Public Shared ReadOnly Property SharedDoNotShowEmployeeButtons() As Boolean
        Get
            Return My.Settings.DoNotShowEmployeeButtons
        End Get
    End Property

    Public Shared ReadOnly Property SharedLabelsWithNetPrice() As Boolean
        Get
            Return My.Settings.LabelsWithNetPrice
        End Get
    End Property

    ''' <summary>
    ''' Like the other Shared getters backed by mShared fields, this returns a snapshot copied by
    ''' UpdateSharedProperties, so it lags behind the instance until that method runs again.
    ''' </summary>
    Public Shared ReadOnly Property SharedGiftCardArticleId() As Integer
        Get
            Return mSharedGiftCardArticleID
        End Get
    End Property

    Public Shared ReadOnly Property SharedSizeName() As String
        Get
            Return mSharedSizeName
        End Get
    End Property

    Public Shared ReadOnly Property SharedColorName() As String
        Get
            Return mSharedColorName
        End Get
    End Property

    Public Shared ReadOnly Property SharedStandardLabelType() As ArticleLabelType
        Get
            Return mSharedStandardLabelType
        End Get
    End Property

    Public Shared ReadOnly Property SharedLicenceNo() As String
        Get
            Return mSharedLicenceNo
        End Get
    End Property

    Public Shared ReadOnly Property SharedReducedVatName() As String
        Get
            Return mSharedReducedVatName
        End Get
    End Property

    Public Shared ReadOnly Property SharedAlternativePriceName() As String
        Get
            Return mSharedAlternativePriceName
        End Get
    End Property

    ''' <summary>
    ''' Typed as Object, so callers receive the setting boxed and must convert it themselves.
    ''' </summary>
    Public Shared ReadOnly Property ShowPickingListCommentCurrentValue() As Object
        Get
            Return My.Settings.ShowPickingListComment
        End Get
    End Property

    Public Shared ReadOnly Property SharedName() As String
        Get
            Return mSharedName
        End Get
    End Property

    Public Shared ReadOnly Property SharedName2() As String
        Get
            Return mSharedName2
        End Get
    End Property

    ''' <summary>
    ''' Backed by mSharedTelephone, which UpdateSharedProperties fills from mTelephone.
    ''' </summary>
    Public Shared ReadOnly Property SharedPhone() As String
        Get
            Return mSharedTelephone
        End Get
    End Property

    Public Shared ReadOnly Property SharedMailingCity() As String
        Get
            Return mSharedMailingCity
        End Get
    End Property

    Public Shared ReadOnly Property SharedLoginName() As String
        Get
            Return mSharedLoginName
        End Get
    End Property

    ''' <summary>
    ''' Reads the cash printer from user settings, whereas SharedPrinter and SharedLabelPrinter
    ''' return snapshots of the instance's Printer and LabelPrinter.
    ''' </summary>
    Public Shared ReadOnly Property SharedCashPrinter() As String
        Get
            Return My.Settings.CashPrinter
        End Get
    End Property

    Public Shared ReadOnly Property SharedPrinter() As String
        Get
            Return mSharedPrinter
        End Get
    End Property

    Public Shared ReadOnly Property SharedLabelPrinter() As String
        Get
            Return mSharedLabelPrinter
        End Get
    End Property

    Public Shared ReadOnly Property SharedAlternativesInPlInfo() As Boolean
        Get
            Return mSharedAlternativesInPlInfo
        End Get
    End Property

    ''' <summary>
    ''' Raises PropertyChanged after storing so bound controls redraw the logo; no comparison is
    ''' made, so the event fires even when the same image is assigned again.
    ''' </summary>
    Public Property Logo() As Image
        Get
            Return mLogo
        End Get
        Set(value As Image)
            mLogo = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Logo"))
        End Set
    End Property

    Public Shared Function GetStaticPassword() As String
        Return "STATIC_PASSWORD_PLACEHOLDER"
    End Function

    ''' <summary>
    ''' Builds a string that changes with the date: the literal 22, then day plus month, then month,
    ''' with no padding. For example, on 5 March it gives 22 &amp; 8 &amp; 3 = 2283, and on 30
    ''' December it gives 22 &amp; 42 &amp; 12 = 224212, so the length varies.
    ''' </summary>
    Public Shared Function GetDynamicPassword() As String
        Return "22" & CStr(Now.Day + Now.Month) & CStr(Now.Month)
    End Function

    ''' <summary>
    ''' Takes the lowest type 3 number from the FreeNos pool and deletes it in the same statement,
    ''' so no other caller can receive it. READPAST makes a concurrent caller skip a row another
    ''' session has locked instead of waiting, and ROWLOCK keeps the lock to that row.
    ''' </summary>
    Public Shared Function GetNextCashJournalNo() As Integer
        Dim NextNo As Integer
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=3 order by number) delete from cte output deleted.Number", con)
                con.Open()
                ' When the pool is empty, ExecuteScalar returns Nothing, which CInt turns into 0,
                ' so control falls through to the Setup counter.
                NextNo = CInt(cmd.ExecuteScalar())
                If NextNo > 0 Then Return NextNo
                ' OUTPUT deleted returns the counter's value from before the increment, so the
                ' caller gets the stored next number and the column moves one ahead. For example,
                ' with NextCashJournalNo = 120 this returns 120 and leaves 121.
                cmd.CommandText = "update Setup set NextCashJournalNo = NextCashJournalNo + 1 output deleted.NextCashJournalNo"
                NextNo = CInt(cmd.ExecuteScalar())
                Return NextNo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same pool-first allocation as GetNextCashJournalNo, but using number type 5 and the
    ''' NextWebJournalNo counter.
    ''' </summary>
    Public Shared Function GetNextWebJournalNo() As Integer
        Dim NextNo As Integer
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=5 order by number) delete from cte output deleted.Number", con)
                con.Open()
                NextNo = CInt(cmd.ExecuteScalar())
                If NextNo > 0 Then Return NextNo
                cmd.CommandText = "update Setup set NextWebJournalNo = NextWebJournalNo + 1 output deleted.NextWebJournalNo"
                NextNo = CInt(cmd.ExecuteScalar())
                Return NextNo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gives a cash journal number back. If it was the last one issued from the counter, meaning
    ''' NextCashJournalNo equals Number + 1, the counter moves back to Number. Otherwise the number
    ''' is stored in FreeNos as type 3, where GetNextCashJournalNo takes it first. Example: with the
    ''' counter at 121, releasing 120 sets the counter to 120, while releasing 117 adds a FreeNos
    ''' row.
    ''' </summary>
    Public Shared Sub ReleaseCashJournalNo(Number As Integer)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextCashJournalNo=@Number where NextCashJournalNo=@Number+1", con)
                ' The Number parameter stays on the command and is reused by the insert below,
                ' which adds only NumberType.
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                ' Zero rows updated means the counter has already moved past this number, and
                ' rolling it back would reissue later numbers that are still in use. Parking the
                ' number in the pool avoids those duplicates.
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 3
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Web journal counterpart of ReleaseCashJournalNo, using the NextWebJournalNo counter and pool
    ''' type 5.
    ''' </summary>
    Public Shared Sub ReleaseWebJournalNo(Number As Integer)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextWebJournalNo=@Number where NextWebJournalNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 5
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Cash specification numbers come from FreeNos type 2 first, then from the
    ''' NextCashSpecificationNo counter, using the same before-increment output.
    ''' </summary>
    Public Shared Function GetNextCashSpecificationNo() As Integer
        Dim NextNo As Integer
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=2 order by number) delete from cte output deleted.Number", con)
                con.Open()
                NextNo = CInt(cmd.ExecuteScalar())
                If NextNo > 0 Then Return NextNo
                cmd.CommandText = "update Setup set NextCashSpecificationNo = NextCashSpecificationNo + 1 output deleted.NextCashSpecificationNo"
                NextNo = CInt(cmd.ExecuteScalar())
                Return NextNo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns a cash specification number to the counter when it is the latest issued, and
    ''' otherwise to the type 2 pool.
    ''' </summary>
    Public Shared Sub ReleaseCashSpecificationNo(Number As Integer)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextCashSpecificationNo=@Number where NextCashSpecificationNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 2
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Invoice journal numbers use pool type 4 and the NextInvoiceJournalNo counter, in the same
    ''' pool-first order.
    ''' </summary>
    Public Shared Function GetNextInvoiceJournalNo() As Integer
        Dim NextNo As Integer
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=4 order by number) delete from cte output deleted.Number", con)
                con.Open()
                NextNo = CInt(cmd.ExecuteScalar())
                If NextNo > 0 Then Return NextNo
                cmd.CommandText = "update Setup set NextInvoiceJournalNo = NextInvoiceJournalNo + 1 output deleted.NextInvoiceJournalNo"
                NextNo = CInt(cmd.ExecuteScalar())
                Return NextNo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rolls NextInvoiceJournalNo back only when Number is the latest issued; any other number goes
    ''' into the type 4 pool.
    ''' </summary>
    Public Shared Sub ReleaseInvoiceJournalNo(Number As Integer)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextInvoiceJournalNo=@Number where NextInvoiceJournalNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 4
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Invoice numbers come from pool type 1 before the NextInvoiceNo counter, so a released number
    ''' is reissued before any new one. For example, with 57 in the pool and the counter at 60, the
    ''' next call returns 57 and the one after returns 60.
    ''' </summary>
    Public Shared Function GetNextInvoiceNo() As Integer
        Dim NextNo As Integer
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("with cte as (select top(1) number from freenos with (rowlock, readpast) where numbertype=1 order by number) delete from cte output deleted.Number", con)
                con.Open()
                NextNo = CInt(cmd.ExecuteScalar())
                If NextNo > 0 Then Return NextNo
                cmd.CommandText = "update Setup set NextInvoiceNo = NextInvoiceNo + 1 output deleted.NextInvoiceNo"
                NextNo = CInt(cmd.ExecuteScalar())
                Return NextNo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Mirrors the other Release subs: the counter moves back only when NextInvoiceNo equals Number
    ''' + 1, and otherwise the number is added to pool type 1.
    ''' </summary>
    Public Shared Sub ReleaseInvoiceNo(Number As Integer)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set NextInvoiceNo=@Number where NextInvoiceNo=@Number+1", con)
                cmd.Parameters.Add("Number", SqlDbType.Int).Value = Number
                con.Open()
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.Parameters.Add("NumberType", SqlDbType.Int).Value = 1
                    cmd.CommandText = "Insert into FreeNos (Number, NumberType) values (@Number, @NumberType)"
                    cmd.ExecuteNonQuery()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes the username straight to the database. The statement has no WHERE clause, so every
    ''' Setup row receives it. It leaves the AccountingJournalUsername instance property untouched
    ''' and raises no PropertyChanged.
    ''' </summary>
    Public Shared Sub UpdateAccountingJournalUsername(value As String)
        Using con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using cmd As New SqlCommand("update setup set AccountingJournalUsername=@value", con)
                cmd.Parameters.Add("value", SqlDbType.VarChar).Value = value
                con.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Queries the database on every call. ISNULL maps a NULL column to 0, and an empty Setup table
    ''' makes ExecuteScalar return Nothing, which CInt also turns into 0, so callers see 0 in both
    ''' cases.
    ''' </summary>
    Public Shared Function GetArticleLabelLayoutId() As Integer
        Dim con As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        con.Open()
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Select isnull(ArticleLabelLayoutId,0) from setup"
        Dim LayoutId As Integer = CInt(cmd.ExecuteScalar())
        con.Close()
        Return LayoutId
    End Function

    ''' <summary>
    ''' Turns a referenced object or a raw id into a parameter value, with 0 becoming DBNull. When
    ''' Field is set, its ID wins and Value is ignored. For example, Field with ID 0 and Value 9
    ''' gives DBNull, and Field Nothing with Value 9 gives 9.
    ''' </summary>
    Protected Shared Function IsNullIDDb(Field As ObjectBase, Value As Integer) As Object
        If Field Is Nothing Then
            If Value = 0 Then
                Return DBNull.Value
            Else
                Return Value
            End If
        Else
            If Field.ID = 0 Then
                Return DBNull.Value
            Else
                Return Field.ID
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces a DBNull read from the database with the given default. Any other value, including
    ''' Nothing, is returned unchanged, because IsDBNull is False for Nothing.
    ''' </summary>
    Protected Shared Function IsNull(Field As Object, Value As Object) As Object
        If IsDBNull(Field) Then
            Return Value
        Else
            Return Field
        End If
    End Function

    ''' <summary>
    ''' Copies the instance's current values into the Shared fields behind the Shared properties, so
    ''' code without a Setup instance can read them. Later changes to the instance reach those
    ''' properties only after this runs again.
    ''' </summary>
    Private Sub UpdateSharedProperties()
        mSharedReducedVatName = ReducedVatName
        mSharedLicenceNo = mLicenceNo
        mSharedGiftCardArticleID = mGiftCardArticleID
        mSharedCentralizedGiftCardId = CentralizedGiftCardId
        mSharedPrePaymentArticleId = PrePaymentArticleID
        mSharedIncludeInvoiceCustomerDiscount = Me.IncludeInvoiceCustomerDiscount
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
        mSharedLightVersion = Me.LightVersion
        mSharedAlternativesInPlInfo = Me.AlternativesInPlInfo
    End Sub

    ''' <summary>
    ''' Has no change notification; UpdateSharedProperties copies its value into
    ''' mSharedLightVersion.
    ''' </summary>
    Private _LightVersion As Boolean
    Public Property LightVersion() As Boolean
        Get
            Return _LightVersion
        End Get
        Set(value As Boolean)
            _LightVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged, unlike LightVersion, so bound editors refresh; the Shared copy still
    ''' changes only through UpdateSharedProperties.
    ''' </summary>
    Public Property ProVersion() As Boolean
        Get
            Return mProVersion
        End Get
        Set(value As Boolean)
            mProVersion = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProVersion"))
        End Set
    End Property

    ''' <summary>
    ''' Copied to mSharedWaiters by UpdateSharedProperties, and raises PropertyChanged so a bound
    ''' counter updates.
    ''' </summary>
    Public Property Waiters() As Integer
        Get
            Return mWaiters
        End Get
        Set(value As Integer)
            mWaiters = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Waiters"))
        End Set
    End Property

    Public Property ALTALIOService() As Boolean
        Get
            Return mALTALIOService
        End Get
        Set(value As Boolean)
            mALTALIOService = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ALTALIOService"))
        End Set
    End Property


    ''' <summary>
    ''' Properties backed by underscore fields, from here on, raise no PropertyChanged, so a bound
    ''' control is not told when code assigns them.
    ''' </summary>
    Private _SurchargeArticleID As Integer
    Public Property SurchargeArticleID() As Integer
        Get
            Return _SurchargeArticleID
        End Get
        Set(value As Integer)
            _SurchargeArticleID = value
        End Set
    End Property

    Private _DeliveredOrderTemplateId As Integer
    ''' <summary>
    ''' Copied to mSharedDeliveredOrderTemplateId by UpdateSharedProperties.
    ''' </summary>
    Public Property DeliveredOrderTemplateId() As Integer
        Get
            Return _DeliveredOrderTemplateId
        End Get
        Set(value As Integer)
            _DeliveredOrderTemplateId = value
        End Set
    End Property

    Private _BookingEodSplitBank As Boolean

    Public Property BookingEodSplitBank() As Boolean
        Get
            Return _BookingEodSplitBank
        End Get
        Set(value As Boolean)
            _BookingEodSplitBank = value
        End Set
    End Property

    Private _BankInterimAccount As Integer

    Public Property BankInterimAccount() As Integer
        Get
            Return _BankInterimAccount
        End Get
        Set(value As Integer)
            _BankInterimAccount = value
        End Set
    End Property

    Private _ExtraAccount As Integer

    Public Property ExtraAccount() As Integer
        Get
            Return _ExtraAccount
        End Get
        Set(value As Integer)
            _ExtraAccount = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given, with no trimming, unlike SMSPassword and SMSPasswordSelviFenReport.
    ''' </summary>
    Private _ItuPassword As String

    Public Property ItuPassword() As String
        Get
            Return _ItuPassword
        End Get
        Set(value As String)
            _ItuPassword = value
        End Set
    End Property

    Private _InactivityTimer As Integer

    Public Property InactivityTimer() As Integer
        Get
            Return _InactivityTimer
        End Get
        Set(value As Integer)
            _InactivityTimer = value
        End Set
    End Property

    Private _Gln As String

    Public Property Gln() As String
        Get
            Return _Gln
        End Get
        Set(value As String)
            _Gln = value
        End Set
    End Property

    Private _mCash_Account As Integer

    Public Property mCash_Account() As Integer
        Get
            Return _mCash_Account
        End Get
        Set(value As Integer)
            _mCash_Account = value
        End Set
    End Property

    Private _UseInternalEmail As Boolean

    Public Property UseInternalEmail() As Boolean
        Get
            Return _UseInternalEmail
        End Get
        Set(value As Boolean)
            _UseInternalEmail = value
        End Set
    End Property

    Private _ITUPopup As Boolean

    Public Property ITUPopup() As Boolean
        Get
            Return _ITUPopup
        End Get
        Set(value As Boolean)
            _ITUPopup = value
        End Set
    End Property

    Private _ItuAskExtra As Boolean

    Public Property ItuAskExtra() As Boolean
        Get
            Return _ItuAskExtra
        End Get
        Set(value As Boolean)
            _ItuAskExtra = value
        End Set
    End Property

	Private _WebRegisterUrl As String
	Public Property WebRegisterUrl() As String
		Get
			Return _WebRegisterUrl
		End Get
		Set(value As String)
			_WebRegisterUrl = value
		End Set
	End Property

	Private _WebRegisterVersion As WebRegisterVersionEnum
	Public Property WebRegisterVersion() As WebRegisterVersionEnum
		Get
			Return _WebRegisterVersion
		End Get
		Set(value As WebRegisterVersionEnum)
			_WebRegisterVersion = value
		End Set
	End Property

	Private _SelfServiceOrderForm As Boolean
	Public Property SelfServiceOrderForm() As Boolean
		Get
			Return _SelfServiceOrderForm
		End Get
		Set(value As Boolean)
			_SelfServiceOrderForm = value
		End Set
	End Property

	''' <summary>
	''' Reads and writes mItuDriver without raising PropertyChanged.
	''' </summary>
	Public Property ItuDriver As ITUForm.ItuDriverEnun
		Get
			Return mItuDriver
		End Get
		Set(value As ITUForm.ItuDriverEnun)
			mItuDriver = value
		End Set
	End Property

	''' <summary>
	''' Kept separate from Logo, with its own field and event name, so setting one never changes the
	''' other.
	''' </summary>
	Public Property LocalLogo() As Image
		Get
			Return mLocalLogo
		End Get
		Set(value As Image)
			mLocalLogo = value
			RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LocalLogo"))
		End Set
	End Property

	Private _SentToBookingAccount As Integer
	Public Property SentToBookingAccount() As Integer
		Get
			Return _SentToBookingAccount
		End Get
		Set(value As Integer)
			_SentToBookingAccount = value
		End Set
	End Property

	Private _InvoiceFeeFreeAccount As Integer
	Public Property InvoiceFeeFreeAccount() As Integer
		Get
			Return _InvoiceFeeFreeAccount
		End Get
		Set(value As Integer)
			_InvoiceFeeFreeAccount = value
		End Set
	End Property

	Private _ItuProtocol As ITUForm.ProtocolEnum
	Public Property ItuProtocol() As ITUForm.ProtocolEnum
		Get
			Return _ItuProtocol
		End Get
		Set(value As ITUForm.ProtocolEnum)
			_ItuProtocol = value
		End Set
	End Property

	Private _NoEplToCount As Boolean

    Public Property NoEplToCount() As Boolean
        Get
            Return _NoEplToCount
        End Get
        Set(value As Boolean)
            _NoEplToCount = value
        End Set
    End Property

    Private _IncludeInvoiceCustomerDiscount As Boolean

    ''' <summary>
    ''' Copied to mSharedIncludeInvoiceCustomerDiscount by UpdateSharedProperties.
    ''' </summary>
    Public Property IncludeInvoiceCustomerDiscount() As Boolean
        Get
            Return _IncludeInvoiceCustomerDiscount
        End Get
        Set(value As Boolean)
            _IncludeInvoiceCustomerDiscount = value
        End Set
    End Property

    Private _InfoPageUrl As String

    Public Property InfoPageUrl() As String
        Get
            Return _InfoPageUrl
        End Get
        Set(value As String)
            _InfoPageUrl = value
        End Set
    End Property

    Private _CentralizedGiftCardId As Integer

    ''' <summary>
    ''' Copied to mSharedCentralizedGiftCardId by UpdateSharedProperties.
    ''' </summary>
    Public Property CentralizedGiftCardId() As Integer
        Get
            Return _CentralizedGiftCardId
        End Get
        Set(value As Integer)
            _CentralizedGiftCardId = value
        End Set
    End Property

    Private _CompanyInfo As String

    Public Property CompanyInfo() As String
        Get
            Return _CompanyInfo
        End Get
        Set(value As String)
            _CompanyInfo = value
        End Set
    End Property

    Private _DashboardCode As String

    Public Property DashboardCode() As String
        Get
            Return _DashboardCode
        End Get
        Set(value As String)
            _DashboardCode = value
        End Set
    End Property

    Private _NoOrderdocumentsCashOrder As Boolean

    Public Property NoOrderdocumentsCashOrder() As Boolean
        Get
            Return _NoOrderdocumentsCashOrder
        End Get
        Set(value As Boolean)
            _NoOrderdocumentsCashOrder = value
        End Set
    End Property

    Private _CustomerScreenNo As Integer

    Public Property CustomerScreenNo() As Integer
        Get
            Return _CustomerScreenNo
        End Get
        Set(value As Integer)
            _CustomerScreenNo = value
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged under its own name so a bound folder field refreshes.
    ''' </summary>
    Public Property CustomerScreenImageCatalog() As String
        Get
            Return mCustomerScreenImageCatalog
        End Get
        Set(value As String)
            mCustomerScreenImageCatalog = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CustomerScreenImageCatalog"))
        End Set
    End Property

    Private _CustomerScreenInterval As Integer

    Public Property CustomerScreenInterval() As Integer
        Get
            Return _CustomerScreenInterval
        End Get
        Set(value As Integer)
            _CustomerScreenInterval = value
        End Set
    End Property

    ''' <summary>
    ''' The event name must match the property name BestsellerPath for binding to pick it up, even
    ''' though the backing field is spelled mBestSellerPath.
    ''' </summary>
    Public Property BestsellerPath() As String
        Get
            Return mBestSellerPath
        End Get
        Set(value As String)
            mBestSellerPath = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BestsellerPath"))
        End Set
    End Property

    Private _BestsellerServer As String

    Public Property BestsellerServer() As String
        Get
            Return _BestsellerServer
        End Get
        Set(value As String)
            _BestsellerServer = value
        End Set
    End Property

    Private _BestSellerUsername As String

    Public Property BestSellerUsername() As String
        Get
            Return _BestSellerUsername
        End Get
        Set(value As String)
            _BestSellerUsername = value
        End Set
    End Property

    Private _BestSellerPassword As String

    Public Property BestSellerPassword() As String
        Get
            Return _BestSellerPassword
        End Get
        Set(value As String)
            _BestSellerPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Notifies with the name BestSellerCatalog, matching this property's exact spelling.
    ''' </summary>
    Public Property BestSellerCatalog() As String
        Get
            Return mBestSellerCatalog
        End Get
        Set(value As String)
            mBestSellerCatalog = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("BestSellerCatalog"))
        End Set
    End Property

    Private _BestSellerPort As Integer

    Public Property BestSellerPort() As Integer
        Get
            Return _BestSellerPort
        End Get
        Set(value As Integer)
            _BestSellerPort = value
        End Set
    End Property

    Private _ApproveSelvifens As Boolean

    ''' <summary>
    ''' Copied to mSharedApproveSelvifens by UpdateSharedProperties.
    ''' </summary>
    Public Property ApproveSelvifens() As Boolean
        Get
            Return _ApproveSelvifens
        End Get
        Set(value As Boolean)
            _ApproveSelvifens = value
        End Set
    End Property

    Private _AutoItuReconciliation As Boolean
    Public Property AutoItuReconciliation() As Boolean
        Get
            Return _AutoItuReconciliation
        End Get
        Set(value As Boolean)
            _AutoItuReconciliation = value
        End Set
    End Property


    Private _ExchangeWSUrl As String

    Public Property ExchangeWSUrl() As String
        Get
            Return _ExchangeWSUrl
        End Get
        Set(value As String)
            _ExchangeWSUrl = value
        End Set
    End Property

    Private _ExchangeUser As String

    Public Property ExchangeUser() As String
        Get
            Return _ExchangeUser
        End Get
        Set(value As String)
            _ExchangeUser = value
        End Set
    End Property

    Private _ExchangePassword As String

    Public Property ExchangePassword() As String
        Get
            Return _ExchangePassword
        End Get
        Set(value As String)
            _ExchangePassword = value
        End Set
    End Property

    Private _WeightReadRetries As Integer

    Public Property WeightReadRetries() As Integer
        Get
            Return _WeightReadRetries
        End Get
        Set(value As Integer)
            _WeightReadRetries = value
        End Set
    End Property

    Private _WeightReadTimeout As Integer

    Public Property WeightReadTimeout() As Integer
        Get
            Return _WeightReadTimeout
        End Get
        Set(value As Integer)
            _WeightReadTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' ValidHexString checks the value before anything is stored. A rejected value throws
    ''' WarningException, which leaves the old suffix in place and raises no event.
    ''' </summary>
    Public Property WeightSendSuffix() As String
        Get
            Return mWeightSendSuffix
        End Get
        Set(value As String)
            If Not ValidHexString(value) Then
                Throw New System.ComponentModel.WarningException("Ikke en gyldig HEX streng")
            End If
            mWeightSendSuffix = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("WeightSendSuffix"))
        End Set
    End Property

    ''' <summary>
    ''' Same validation as WeightSendSuffix; because the check runs before the assignment, a failed
    ''' set changes nothing.
    ''' </summary>
    Public Property WeightReceiveTerminator() As String
        Get
            Return mWeightReceiveTerminator
        End Get
        Set(value As String)
            If Not ValidHexString(value) Then
                Throw New System.ComponentModel.WarningException("Ikke en gyldig HEX streng")
            End If
            mWeightReceiveTerminator = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("WeightReceiveTerminator"))
        End Set
    End Property

    ''' <summary>
    ''' CashMachineType and CashMachineConString are stored as given, with no validation or
    ''' notification.
    ''' </summary>
    Public Property CashMachineType() As CashMachine.CashMachineTypeEnum
        Get
            Return mCashMachineType
        End Get
        Set(value As CashMachine.CashMachineTypeEnum)
            mCashMachineType = value
        End Set
    End Property

    Public Property CashMachineConString() As String
        Get
            Return mCashMachineConString
        End Get
        Set(value As String)
            mCashMachineConString = value
        End Set
    End Property

    Public Property ShippingMethodId() As Integer
        Get
            Return mShippingMethodId
        End Get
        Set(value As Integer)
            mShippingMethodId = value
        End Set
    End Property

    ''' <summary>
    ''' Has its own field, while the Shared GetSMSNumbersSelviFenReport reads My.Settings, so
    ''' setting this does not change what that function returns.
    ''' </summary>
    Public Property SMSNumbersSelviFenReport() As String
        Get
            Return mSMSNumbersSelviFenReport
        End Get
        Set(value As String)
            mSMSNumbersSelviFenReport = value
        End Set
    End Property

    ''' <summary>
    ''' Trims surrounding whitespace before storing. A Nothing value throws NullReferenceException,
    ''' because Trim is called on it.
    ''' </summary>
    Public Property SMSPasswordSelviFenReport() As String
        Get
            Return mSMSPasswordSelviFenReport
        End Get
        Set(value As String)
            mSMSPasswordSelviFenReport = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Trims like SMSPasswordSelviFenReport, so " abc " is stored as "abc"; Nothing is not
    ''' accepted.
    ''' </summary>
    Public Property SMSPassword() As String
        Get
            Return mSMSPassword
        End Get
        Set(value As String)
            mSMSPassword = value.Trim()
        End Set
    End Property

    Public Property AccountingJournalAgreementNo() As String
        Get
            Return mAccountingJournalAgreementNo
        End Get
        Set(value As String)
            mAccountingJournalAgreementNo = value
        End Set
    End Property

    Public Property AccountingJournalPassword() As String
        Get
            Return mAccountingJournalPassword
        End Get
        Set(value As String)
            mAccountingJournalPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Raises PropertyChanged but writes nothing to the database; UpdateAccountingJournalUsername
    ''' does that separately.
    ''' </summary>
    Public Property AccountingJournalUsername() As String
        Get
            Return mAccountingJournalUsername
        End Get
        Set(value As String)
            mAccountingJournalUsername = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AccountingJournalUsername"))
        End Set
    End Property

    Public Property PostDepartment() As Boolean
        Get
            Return mPostDepartment
        End Get
        Set(value As Boolean)
            mPostDepartment = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts 0 to 999999 inclusive: 999999 is stored, while -1 or 1000000 throw WarningException
    ''' and leave the old value.
    ''' </summary>
    Public Property ITUOperator() As Integer
        Get
            Return mITUOperator
        End Get
        Set(value As Integer)
            If value < 0 OrElse value > 999999 Then
                Throw New System.ComponentModel.WarningException("ITU operatør må være fra 0 til 999999")
            End If
            mITUOperator = value
        End Set
    End Property

    Private _ReducedVatName As String
    ''' <summary>
    ''' Copied into mSharedReducedVatName, which SharedReducedVatName returns.
    ''' </summary>
    Public Property ReducedVatName() As String
        Get
            Return _ReducedVatName
        End Get
        Set(value As String)
            _ReducedVatName = value
        End Set
    End Property

    Public Property NewSaveGetButton() As Boolean
        Get
            Return mNewSaveGetButton
        End Get
        Set(value As Boolean)
            mNewSaveGetButton = value
        End Set
    End Property

    Private _InitInvoiceDate As Boolean
    ''' <summary>
    ''' Copied into mSharedInitInvoiceDate, which SharedInitInvoiceDate returns.
    ''' </summary>
    Public Property InitInvoiceDate() As Boolean
        Get
            Return _InitInvoiceDate
        End Get
        Set(value As Boolean)
            _InitInvoiceDate = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the LabelLayout from mArticleLabelLayoutId on the first read and returns that same
    ''' object afterwards. Changing the id field later does not rebuild it while mArticleLabelLayout
    ''' still holds an object.
    ''' </summary>
    Public ReadOnly Property ArticleLabelLayout() As LabelLayout
        Get
            If mArticleLabelLayout Is Nothing Then
                mArticleLabelLayout = New LabelLayout(mArticleLabelLayoutId)
            End If
            Return mArticleLabelLayout
        End Get
    End Property

End Class
