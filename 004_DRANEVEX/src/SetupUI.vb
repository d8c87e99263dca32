' Keeps one set of back-office interface and posting settings in two forms: instance properties
' that a caller edits, and private shared copies that the static Get functions expose to the rest
' of the program. Constructing an instance runs Refresh, which fills the properties from the first
' SetupUI row, or from defaults when no row exists, and takes four values from My.Settings
' instead; it then copies everything into the shared fields. Save writes the properties back by
' insert or update, pushes the same four values to My.Settings and refreshes the shared copies.
' Until some instance has run Refresh or Save, the Get functions return the shared field
' initializers. SendAdminEmail reads the shared admin address and logs the final outcome of
' sending.
Public Class SetupUI

    ''' <summary>
    ''' Key of the SetupUI row this instance was loaded from or saved to; 0 means no row is known,
    ''' which makes Save insert instead of update.
    ''' </summary>
    Private mID As Int32

    ''' <summary>
    ''' The instance properties below are what Refresh fills and Save writes; changing them alone
    ''' does not affect the shared Get functions until Save runs.
    ''' </summary>
    Public Property CashJournalDescription As String = "KasseALTALIO"

    Public Property UseLiveCurrencyRateForGoodsReceipt As Boolean
    Public Property AlertNotInStock As Boolean
    Public Property LimitEmployeeToDep As Boolean
    Public Property HideBankPaymentButton As Boolean
    Public Property DoNotShowGiftCardSummary As Boolean
    Public Property ShowColorCode As Boolean
    Public Property ShowSCMatrix As Boolean
    Public Property DisableCountTimesArticleNo As Boolean
    Public Property ALTALIOLinkOnStartup As Boolean
    Public Property AdminEmail As String = String.Empty
    Public Property PostDepartment As Boolean
    Public Property PostProject As Boolean
    Public Property PostAcObject As Boolean

    Public Property UseCleanCash As Boolean
    Public Property CleanCashConString As String = String.Empty
    Public Property CleanCashPosId As String = String.Empty


    Public Property CashJournalType As JournalType
    Public Property InvoiceJournalType As JournalType
    Public Property WebJournalType As JournalType
    Public Property CashJournalCompact As Boolean
    Public Property CashJournalWithSelvifens As Boolean
    Public Property InvoiceJournalSpecified As Boolean

    Public Property CustomerNoStart As Int32
    Public Property CustomerNoEnd As Int32
    Public Property DisableGtin98 As Boolean

    Public Property FlagAsCustomerVoucherIfCustomerMissing As Boolean

    ''' <summary>
    ''' Shared copies read by the static Get functions; only UpdateSharedProperties writes them, so
    ''' they reflect whichever instance last completed Refresh or Save.
    ''' </summary>
    Private Shared mCashJournalDescription As String = "KasseALTALIO"
    Private Shared mUseLiveCurrencyRateForGoodsReceipt As Boolean
    Private Shared mAlertNotInStock As Boolean
    Private Shared mLimitEmployeeToDep As Boolean
    Private Shared mHideBankPaymentButton As Boolean
    Private Shared mDoNotShowGiftCardSummary As Boolean
    Private Shared mShowColorCode As Boolean
    Private Shared mShowSCMatrix As Boolean
    Private Shared mDisableCountTimesArticleNo As Boolean
    Private Shared mALTALIOLinkOnStartup As Boolean
    Private Shared mAdminEmail As String = String.Empty
    Private Shared mPostDepartment As Boolean
    Private Shared mPostProject As Boolean
    Private Shared mPostAcObject As Boolean
    Private Shared mUseCleanCash As Boolean
    Private Shared mCleanCashConString As String = String.Empty
    Private Shared mCleanCashPosId As String = String.Empty
    Private Shared mCashJournalType As JournalType = JournalType.Manual
    Private Shared mInvoiceJournalType As JournalType = JournalType.Manual
    Private Shared mWebJournalType As JournalType = JournalType.Manual
    Private Shared mCashJournalCompact As Boolean
    Private Shared mCashJournalWithSelvifens As Boolean
    Private Shared mInvoiceJournalSpecified As Boolean
    Private Shared mCustomerNoStart As Int32
    Private Shared mCustomerNoEnd As Int32
    Private Shared mDisableGtin98 As Boolean
    Private Shared mFlagAsCustomerVoucherIfCustomerMissing As Boolean

    ''' <summary>
    ''' Loads at construction, so every new instance also overwrites the shared copies with the
    ''' current stored values.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub

    Public Shared Function GetCashJournalDescription() As String
        Return mCashJournalDescription
    End Function

    Public Shared Function GetUseLiveCurrencyRateForGoodsReceipt() As Boolean
        Return mUseLiveCurrencyRateForGoodsReceipt
    End Function
    Public Shared Function GetAlertNotInStock() As Boolean
        Return mAlertNotInStock
    End Function
    Public Shared Function GetLimitEmployeeToDep() As Boolean
        Return mLimitEmployeeToDep
    End Function
    Public Shared Function GetHideBankPaymentButton() As Boolean
        Return mHideBankPaymentButton
    End Function
    Public Shared Function GetDoNotShowGiftCardSummary() As Boolean
        Return mDoNotShowGiftCardSummary
    End Function
    Public Shared Function GetShowColorCode() As Boolean
        Return mShowColorCode
    End Function
    Public Shared Function GetShowSCMatrix() As Boolean
        Return mShowSCMatrix
    End Function
    Public Shared Function GetDisableCountTimesArticleNo() As Boolean
        Return mDisableCountTimesArticleNo
    End Function
    Public Shared Function GetALTALIOLinkOnStartup() As Boolean
        Return mALTALIOLinkOnStartup
    End Function
    Public Shared Function GetAdminEmail() As String
        Return mAdminEmail
    End Function
    Public Shared Function GetPostDepartment() As Boolean
        Return mPostDepartment
    End Function
    Public Shared Function GetPostProject() As Boolean
        Return mPostProject
    End Function
    Public Shared Function GetPostAcAbject() As Boolean
        Return mPostAcObject
    End Function
    Public Shared Function GetUseCleanCash() As Boolean
        Return mUseCleanCash
    End Function
    Public Shared Function GetCleanCashConString() As String
        Return mCleanCashConString
    End Function
    Public Shared Function GetCleanCashPosId() As String
        Return mCleanCashPosId
    End Function
    Public Shared Function GetCashJournalType() As JournalType
        Return mCashJournalType
    End Function
    Public Shared Function GetInvoiceJournalType() As JournalType
        Return mInvoiceJournalType
    End Function
    Public Shared Function GetWebJournalType() As JournalType
        Return mWebJournalType
    End Function
    Public Shared Function GetCashJournalCompact() As Boolean
        Return mCashJournalCompact
    End Function
    Public Shared Function GetCashJournalWithSelvifens() As Boolean
        Return mCashJournalWithSelvifens
    End Function
    Public Shared Function GetInvoiceJournalSpecified() As Boolean
        Return mInvoiceJournalSpecified
    End Function
    ''' <summary>
    ''' Values of 0 or less count as unset and widen the range downward to 1; for example a stored 0
    ''' gives a start of 1, while a stored 1000 is returned as is.
    ''' </summary>
    Public Shared Function GetCustomerNoStart() As Int32
        If mCustomerNoStart > 0 Then
            Return mCustomerNoStart
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Values of 0 or less count as unset and return Int32.MaxValue, so start 1000 with end 0 gives
    ''' the range 1000 to 2147483647.
    ''' </summary>
    Public Shared Function GetCustomerNoEnd() As Int32
        If mCustomerNoEnd > 0 Then
            Return mCustomerNoEnd
        End If
        Return Int32.MaxValue
    End Function
    Public Shared Function GetDisableGtin98() As Boolean
        Return mDisableGtin98
    End Function
    Public Shared Function GetFlagAsCustomerVoucherIfCustomerMissing() As Boolean
        Return mFlagAsCustomerVoucherIfCustomerMissing
    End Function

    ''' <summary>
    ''' Resets to the same defaults as the shared initializers and sets mID to 0, so a later Save
    ''' inserts a new row instead of updating.
    ''' </summary>
    Private Sub Clear()
        mID = 0
        CashJournalDescription = "KasseALTALIO"
        UseLiveCurrencyRateForGoodsReceipt = False
        AlertNotInStock = False
        LimitEmployeeToDep = False
        HideBankPaymentButton = False
        DoNotShowGiftCardSummary = False
        ShowColorCode = False
        ShowSCMatrix = False
        DisableCountTimesArticleNo = False
        ALTALIOLinkOnStartup = False
        AdminEmail = String.Empty
        PostAcObject = False
        PostDepartment = False
        PostProject = False
        UseCleanCash = False
        CleanCashConString = String.Empty
        CleanCashPosId = String.Empty
        CashJournalType = JournalType.Manual
        InvoiceJournalType = JournalType.Manual
        WebJournalType = JournalType.Manual
        CashJournalCompact = False
        CashJournalWithSelvifens = False
        InvoiceJournalSpecified = False
        CustomerNoStart = 0
        CustomerNoEnd = 0
        DisableGtin98 = False
        FlagAsCustomerVoucherIfCustomerMissing = False
    End Sub

    ''' <summary>
    ''' Must run last in Refresh and Save, after the My.Settings values are applied, or the shared
    ''' copies would miss them.
    ''' </summary>
    Private Sub UpdateSharedProperties()
        mCashJournalDescription = CashJournalDescription
        mUseLiveCurrencyRateForGoodsReceipt = UseLiveCurrencyRateForGoodsReceipt
        mAlertNotInStock = AlertNotInStock
        mLimitEmployeeToDep = LimitEmployeeToDep
        mHideBankPaymentButton = HideBankPaymentButton
        mDoNotShowGiftCardSummary = DoNotShowGiftCardSummary
        mShowColorCode = ShowColorCode
        mShowSCMatrix = ShowSCMatrix
        mDisableCountTimesArticleNo = DisableCountTimesArticleNo
        mALTALIOLinkOnStartup = ALTALIOLinkOnStartup
        mAdminEmail = AdminEmail
        mPostAcObject = PostAcObject
        mPostDepartment = PostDepartment
        mPostProject = PostProject
        mUseCleanCash = UseCleanCash
        mCleanCashConString = CleanCashConString
        mCleanCashPosId = CleanCashPosId
        mCashJournalType = CashJournalType
        mInvoiceJournalType = InvoiceJournalType
        mWebJournalType = WebJournalType
        mCashJournalCompact = CashJournalCompact
        mCashJournalWithSelvifens = CashJournalWithSelvifens
        mInvoiceJournalSpecified = InvoiceJournalSpecified
        mCustomerNoStart = CustomerNoStart
        mCustomerNoEnd = CustomerNoEnd
        mDisableGtin98 = DisableGtin98
        mFlagAsCustomerVoucherIfCustomerMissing = FlagAsCustomerVoucherIfCustomerMissing
    End Sub

    ''' <summary>
    ''' Reads settings from the database, falling back to Clear when the table has no row, then
    ''' overrides four properties from My.Settings and publishes everything to the shared copies.
    ''' </summary>
    Public Sub Refresh()
        Using conn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Columns are read by position, so this select list and the indexes passed to the
            ' reader must stay in the same order. Only the isnull-wrapped columns are safe against
            ' NULL; the typed reader getters throw on NULL in the others. Missing PostAcObject,
            ' PostDepartment and PostProject values read as 1 (true), the other wrapped flags as
            ' 0.
            Dim cmd As New SqlClient.SqlCommand("Select top 1 SetupUIID, ShowColorCode, isnull(ShowSCMatrix,0), isnull(DoNotShowGiftCardSummary,0), isnull(HideBankPaymentButton,0), " &
                                                "isnull(DisableCountTimesArticleNo,0), isnull(ALTALIOLinkOnStartup,0), isnull(AdminEmail,''), isnull(PostAcObject,1), " &
                                                "isnull(PostDepartment,1), isnull(PostProject,1), UseCleanCash, CashJournalType, " &
                                                "InvoiceJournalType, WebJournalType, CashJournalCompact, InvoiceJournalSpecified, CustomerNoStart, CustomerNoEnd, DisableGtin98, CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing, " &
                                                "UseLiveCurrencyRateForGoodsReceipt, CashJournalDescription " &
                                                "from SetupUI", conn)

            conn.Open()
            Dim r As SqlClient.SqlDataReader = cmd.ExecuteReader()
            ' With no row in SetupUI the properties get defaults and mID becomes 0, so the next
            ' Save creates the row.
            If r.Read() Then
                mID = r.GetInt32(0)
                ShowColorCode = r.GetBoolean(1)
                ShowSCMatrix = r.GetBoolean(2)
                DoNotShowGiftCardSummary = r.GetBoolean(3)
                HideBankPaymentButton = r.GetBoolean(4)
                DisableCountTimesArticleNo = r.GetBoolean(5)
                ALTALIOLinkOnStartup = r.GetBoolean(6)
                AdminEmail = r.GetString(7)
                PostAcObject = r.GetBoolean(8)
                PostDepartment = r.GetBoolean(9)
                PostProject = r.GetBoolean(10)
                UseCleanCash = r.GetBoolean(11)
                ' The stored integers are cast directly to JournalType without checking that they
                ' match a defined member.
                CashJournalType = CType(r.GetInt32(12), JournalType)
                InvoiceJournalType = CType(r.GetInt32(13), JournalType)
                WebJournalType = CType(r.GetInt32(14), JournalType)
                CashJournalCompact = r.GetBoolean(15)
                InvoiceJournalSpecified = r.GetBoolean(16)
                CustomerNoStart = r.GetInt32(17)
                CustomerNoEnd = r.GetInt32(18)
                DisableGtin98 = r.GetBoolean(19)
                CashJournalWithSelvifens = r.GetBoolean(20)
                FlagAsCustomerVoucherIfCustomerMissing = r.GetBoolean(21)
                UseLiveCurrencyRateForGoodsReceipt = r.GetBoolean(22)
                CashJournalDescription = r.GetString(23)
            Else
                Clear()
            End If
            r.Close()
            conn.Close()
        End Using
        ' These four values are not stored in SetupUI; they come from My.Settings, so they can
        ' differ between machines or users sharing the same database.
        LimitEmployeeToDep = My.Settings.LimitEmployeeToDep
        CleanCashConString = My.Settings.CleanCashConString
        CleanCashPosId = My.Settings.CLeanCashPosId
        ' AlertNotInStock is kept in settings as text; CBool turns strings such as "True" or
        ' "False" into the flag, and Save writes it back with CStr.
        AlertNotInStock = CBool(My.Settings.AlertNotInStock)
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' Writes all table-backed properties in one statement, then stores the four settings-backed
    ''' values in My.Settings and republishes the shared copies.
    ''' </summary>
    Public Sub Save()
        Using conn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = conn.CreateCommand()
            ' The same parameter set serves both the insert and the update, so a new column needs
            ' its parameter here plus entries in both SQL texts and in Refresh.
            cmd.Parameters.AddWithValue("ShowColorCode", ShowColorCode)
            cmd.Parameters.AddWithValue("ShowSCMatrix", ShowSCMatrix)
            cmd.Parameters.AddWithValue("DoNotShowGiftCardSummary", DoNotShowGiftCardSummary)
            cmd.Parameters.AddWithValue("HideBankPaymentButton", HideBankPaymentButton)
            cmd.Parameters.AddWithValue("DisableCountTimesArticleNo", DisableCountTimesArticleNo)
            cmd.Parameters.AddWithValue("ALTALIOLinkOnStartup", ALTALIOLinkOnStartup)
            cmd.Parameters.AddWithValue("AdminEmail", AdminEmail)
            cmd.Parameters.AddWithValue("PostAcObject", PostAcObject)
            cmd.Parameters.AddWithValue("PostDepartment", PostDepartment)
            cmd.Parameters.AddWithValue("PostProject", PostProject)
            cmd.Parameters.AddWithValue("UseCleanCash", UseCleanCash)

            cmd.Parameters.AddWithValue("CashJournalType", CashJournalType)
            cmd.Parameters.AddWithValue("InvoiceJournalType", InvoiceJournalType)
            cmd.Parameters.AddWithValue("WebJournalType", WebJournalType)
            cmd.Parameters.AddWithValue("CashJournalCompact", CashJournalCompact)
            cmd.Parameters.AddWithValue("InvoiceJournalSpecified", InvoiceJournalSpecified)
            cmd.Parameters.AddWithValue("CustomerNoStart", CustomerNoStart)
            cmd.Parameters.AddWithValue("CustomerNoEnd", CustomerNoEnd)
            cmd.Parameters.AddWithValue("DisableGtin98", DisableGtin98)
            cmd.Parameters.AddWithValue("CashJournalWithSelvifens", CashJournalWithSelvifens)
            cmd.Parameters.AddWithValue("FlagAsCustomerVoucherIfCustomerMissing", FlagAsCustomerVoucherIfCustomerMissing)
            cmd.Parameters.AddWithValue("UseLiveCurrencyRateForGoodsReceipt", UseLiveCurrencyRateForGoodsReceipt)
            cmd.Parameters.AddWithValue("CashJournalDescription", CashJournalDescription)

            conn.Open()
            ' mID is 0 after Clear or when the table was empty at Refresh; otherwise the known row
            ' is updated.
            If mID = 0 Then
                cmd.CommandText = "Insert into SetupUI (ShowColorCode, ShowSCMatrix, DoNotShowGiftCardSummary, HideBankPaymentButton, " &
                "DisableCountTimesArticleNo, ALTALIOLinkOnStartup, AdminEmail, PostAcObject, PostDepartment, PostProject, UseCleanCash, " &
                "CashJournalType, InvoiceJournalType, WebJournalType, CashJournalCompact, " &
                "InvoiceJournalSpecified, CustomerNoStart, CustomerNoEnd, DisableGtin98, CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing, " &
                "UseLiveCurrencyRateForGoodsReceipt, CashJournalDescription) " &
                "output inserted.SetupUIID values (@ShowColorCode, @ShowSCMatrix, @DoNotShowGiftCardSummary, @HideBankPaymentButton, " &
                "@DisableCountTimesArticleNo, @ALTALIOLinkOnStartup, @AdminEmail, @PostAcObject, @PostDepartment, @PostProject, @UseCleanCash, " &
                "@CashJournalType, @InvoiceJournalType, @WebJournalType, @CashJournalCompact, " &
                "@InvoiceJournalSpecified, @CustomerNoStart, @CustomerNoEnd, @DisableGtin98, @CashJournalWithSelvifens, @FlagAsCustomerVoucherIfCustomerMissing, " &
                "@UseLiveCurrencyRateForGoodsReceipt, @CashJournalDescription)"
                ' The OUTPUT clause returns the new SetupUIID, which is kept so that a second Save
                ' on this instance updates instead of inserting again.
                mID = CInt(cmd.ExecuteScalar())
            Else
                ' The update has no WHERE clause, so it applies to every row in SetupUI; Refresh
                ' reads only the top one.
                cmd.CommandText = "Update SetupUI set ShowColorCode=@ShowColorCode, " &
                "ShowSCMatrix=@ShowSCMatrix, " &
                "DoNotShowGiftCardSummary=@DoNotShowGiftCardSummary, " &
                "HideBankPaymentButton=@HideBankPaymentButton, " &
                "DisableCountTimesArticleNo=@DisableCountTimesArticleNo, " &
                "ALTALIOLinkOnStartup=@ALTALIOLinkOnStartup, " &
                "AdminEmail=@AdminEmail, " &
                "PostAcObject=@PostAcObject, PostDepartment=@PostDepartment, PostProject=@PostProject, " &
                "UseCleanCash=@UseCleanCash, CashJournalType=@CashJournalType, " &
                "InvoiceJournalType=@InvoiceJournalType, WebJournalType=@WebJournalType, " &
                "CashJournalCompact=@CashJournalCompact, InvoiceJournalSpecified=@InvoiceJournalSpecified, " &
                "CustomerNoStart=@CustomerNoStart, CustomerNoEnd=@CustomerNoEnd, " &
                "DisableGtin98=@DisableGtin98, CashJournalWithSelvifens=@CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing=@FlagAsCustomerVoucherIfCustomerMissing, " &
                "UseLiveCurrencyRateForGoodsReceipt=@UseLiveCurrencyRateForGoodsReceipt, CashJournalDescription=@CashJournalDescription"
                cmd.ExecuteNonQuery()
            End If
            conn.Close()

        End Using
        ' These are assigned to My.Settings only; the properties in SetupUI are not involved for
        ' these four values.
        My.Settings.LimitEmployeeToDep = LimitEmployeeToDep
        My.Settings.CleanCashConString = CleanCashConString
        My.Settings.CLeanCashPosId = CleanCashPosId
        My.Settings.AlertNotInStock = CStr(AlertNotInStock)
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' Sends to the shared admin address first and, when that returns an error text, once more to
    ''' the company address; it writes a log entry only for the final attempt.
    ''' </summary>
    Public Shared Sub SendAdminEmail(subject As String, body As String)
        Dim setup As New Setup
        ' A new Setup supplies licence number, sender address, display name and addresses. The
        ' sender is DefaultEmail, or a fixed fallback address when that is empty; the display name
        ' is Name directly followed by Name2 with no separator. The recipient is the shared admin
        ' address, with DefaultEmail passed as its fallback, so an empty AdminEmail sends to
        ' DefaultEmail.
        Dim result As String = PELLANOR.Email.SendEmail(False, setup.LicenceNo, PELLANOR.ObjectBase.IsNullOrEmpty(setup.DefaultEmail, "noreply@mail.example"), setup.Name & PELLANOR.ObjectBase.IsNullOrEmpty(setup.Name2, String.Empty), PELLANOR.ObjectBase.IsNullOrEmpty(GetAdminEmail(), setup.DefaultEmail), String.Empty, String.Empty, subject, body)
        ' An empty or whitespace result is treated as success; any other text is taken as the
        ' error message.
        If String.IsNullOrWhiteSpace(result) Then
            ' The log records the address actually used, the machine and user name, the subject
            ' and body, and the machine's SelviFenGroup ID.
            Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 0, 0, PELLANOR.ObjectBase.IsNullOrEmpty(GetAdminEmail(), setup.DefaultEmail), 0, 0, subject & vbNewLine & vbNewLine & body, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Else
            ' The first error text is overwritten here and is never logged; only this retry's
            ' result decides what follows.
            result = PELLANOR.Email.SendEmail(False, setup.LicenceNo, PELLANOR.ObjectBase.IsNullOrEmpty(setup.DefaultEmail, "noreply@mail.example"), setup.Name & PELLANOR.ObjectBase.IsNullOrEmpty(setup.Name2, String.Empty), setup.CompanyEmail, String.Empty, String.Empty, subject, body)
            If String.IsNullOrWhiteSpace(result) Then
                Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 0, 0, setup.CompanyEmail, 0, 0, subject & vbNewLine & vbNewLine & body, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
            Else
                ' After both attempts fail, the entry is written with 1 in the fourth argument
                ' instead of 0, and the error text precedes the subject and body in the logged
                ' message.
                Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 1, 0, setup.CompanyEmail, 0, 0, "Feil: " & result & vbNewLine & subject & vbNewLine & vbNewLine & body, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
            End If
        End If
    End Sub
End Class
