''' <summary>
''' Holds the application's user-interface and posting options, loaded from one SetupUI database row
''' plus four values kept in My.Settings. Each instance carries an editable copy in its
''' auto-properties. The Shared fields hold the last loaded or saved values, and the rest of the
''' program reads them through the Shared Get functions. The constructor calls Refresh, and both
''' Refresh and Save end with UpdateSharedProperties, so the Shared values change only when an
''' instance is created, refreshed or saved. Save inserts the row when none was loaded and updates
''' otherwise, while SendAdminEmail is a standalone helper that mails the admin address and retries
''' to the company address.
''' </summary>
Public Class SetupUI
    ''' <summary>
    ''' Key of the SetupUI row this instance was loaded from or inserted; 0 means no row exists yet,
    ''' which makes Save insert instead of update.
    ''' </summary>
    Private mID As Integer
    ''' <summary>
    ''' Shared mirrors of the instance properties, filled only by UpdateSharedProperties. Until an
    ''' instance has been created or saved they keep these initial values: False, empty strings,
    ''' JournalType.Manual and 0.
    ''' </summary>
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
    Private Shared mInvoiceJournalSpecified As Boolean
    ''' <summary>
    ''' Stored customer number bounds, where 0 or a negative value means unbounded;
    ''' GetCustomerNoStart and GetCustomerNoEnd turn that into 1 and Int32.MaxValue.
    ''' </summary>
    Private Shared mCustomerNoStart As Integer
    Private Shared mCustomerNoEnd As Integer
    Private Shared mDisableGtin98 As Boolean
    Private Shared mCashJournalWithSelvifens As Boolean
    Private Shared mFlagAsCustomerVoucherIfCustomerMissing As Boolean

    ''' <summary>
    ''' Every New SetupUI queries the database and overwrites the Shared values, so creating an
    ''' instance is how the Shared getters are brought up to date.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub

    ''' <summary>
    ''' Editable per-instance values; they reach the Shared fields and the getters only when Refresh
    ''' or Save runs on this instance.
    ''' </summary>
    Public Property UseLiveCurrencyRateForGoodsReceipt() As Boolean
    Public Property AlertNotInStock() As Boolean
    Public Property LimitEmployeeToDep() As Boolean
    Public Property HideBankPaymentButton() As Boolean
    Public Property DoNotShowGiftCardSummary() As Boolean
    Public Property ShowColorCode() As Boolean
    Public Property ShowSCMatrix() As Boolean
    Public Property DisableCountTimesArticleNo() As Boolean
    Public Property ALTALIOLinkOnStartup() As Boolean
    Public Property AdminEmail() As String = String.Empty
    Public Property PostDepartment() As Boolean
    Public Property PostProject() As Boolean
    Public Property PostAcObject() As Boolean
    Public Property UseCleanCash() As Boolean
    Public Property CleanCashConString() As String = String.Empty
    Public Property CleanCashPosId() As String = String.Empty

    Public Property CashJournalType() As JournalType
    Public Property InvoiceJournalType() As JournalType
    Public Property WebJournalType() As JournalType
    Public Property CashJournalCompact() As Boolean
    Public Property InvoiceJournalSpecified() As Boolean
    Public Property CustomerNoStart() As Integer
    Public Property CustomerNoEnd() As Integer
    Public Property DisableGtin98() As Boolean
    Public Property CashJournalWithSelvifens() As Boolean
    Public Property FlagAsCustomerVoucherIfCustomerMissing() As Boolean

    ''' <summary>
    ''' Each Shared getter returns the value stored by the most recent Refresh or Save of any
    ''' instance, not the value of an instance that has been edited but not yet saved.
    ''' </summary>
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
    ''' <summary>
    ''' Returns the value behind PostAcObject, which Refresh loads as True when the column is NULL.
    ''' </summary>
    Public Shared Function GetPostAcAbject() As Boolean
        Return mPostAcObject
    End Function

    ''' <summary>
    ''' The CleanCash flag comes from the database, while its connection string and POS id come from
    ''' My.Settings.
    ''' </summary>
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
    ''' Treats 0 or a negative value as no lower bound: a stored 0 gives 1, and a stored 500 gives
    ''' 500.
    ''' </summary>
    Public Shared Function GetCustomerNoStart() As Integer
        If mCustomerNoStart > 0 Then
            Return mCustomerNoStart
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Treats 0 or a negative value as no upper bound: a stored 0 gives Int32.MaxValue
    ''' (2147483647), and a stored 9999 gives 9999, so callers can compare against both ends without
    ''' special cases.
    ''' </summary>
    Public Shared Function GetCustomerNoEnd() As Integer
        If mCustomerNoEnd > 0 Then
            Return mCustomerNoEnd
        Else
            Return Int32.MaxValue
        End If
    End Function


    Public Shared Function GetDisableGtin98() As Boolean
        Return mDisableGtin98
    End Function

    Public Shared Function GetFlagAsCustomerVoucherIfCustomerMissing() As Boolean
        Return mFlagAsCustomerVoucherIfCustomerMissing
    End Function

    ''' <summary>
    ''' Resets every instance value to the same defaults the Shared fields start with, and sets mID
    ''' to 0 so the next Save inserts a new row. Refresh calls it only when the table has no row,
    ''' and the four My.Settings values it clears are then reloaded by Refresh.
    ''' </summary>
    Private Sub Clear()
        mID = 0
        Me.UseLiveCurrencyRateForGoodsReceipt = False
        Me.AlertNotInStock = False
        Me.LimitEmployeeToDep = False
        Me.HideBankPaymentButton = False
        Me.DoNotShowGiftCardSummary = False
        Me.ShowColorCode = False
        Me.ShowSCMatrix = False
        Me.DisableCountTimesArticleNo = False
        Me.ALTALIOLinkOnStartup = False
        Me.AdminEmail = String.Empty
        Me.PostAcObject = False
        Me.PostDepartment = False
        Me.PostProject = False
        Me.UseCleanCash = False
        Me.CleanCashConString = String.Empty
        Me.CleanCashPosId = String.Empty
        Me.CashJournalType = JournalType.Manual
        Me.InvoiceJournalType = JournalType.Manual
        Me.WebJournalType = JournalType.Manual
        Me.CashJournalCompact = False
        Me.CashJournalWithSelvifens = False
        Me.InvoiceJournalSpecified = False
        Me.CustomerNoStart = 0
        Me.CustomerNoEnd = 0
        DisableGtin98 = False
        Me.FlagAsCustomerVoucherIfCustomerMissing = False
    End Sub
    ''' <summary>
    ''' Copies each instance property into its Shared field, publishing this instance's state to
    ''' every caller of the Shared getters. Refresh and Save both call it last, after the database
    ''' and My.Settings work, so the Shared values change only once that work has finished without
    ''' an exception.
    ''' </summary>
    Private Sub UpdateSharedProperties()
        mUseLiveCurrencyRateForGoodsReceipt = Me.UseLiveCurrencyRateForGoodsReceipt
        mAlertNotInStock = Me.AlertNotInStock
        mLimitEmployeeToDep = Me.LimitEmployeeToDep
        mHideBankPaymentButton = Me.HideBankPaymentButton
        mDoNotShowGiftCardSummary = Me.DoNotShowGiftCardSummary
        mShowColorCode = Me.ShowColorCode
        mShowSCMatrix = Me.ShowSCMatrix
        mDisableCountTimesArticleNo = Me.DisableCountTimesArticleNo
        mALTALIOLinkOnStartup = Me.ALTALIOLinkOnStartup
        mAdminEmail = Me.AdminEmail
        mPostAcObject = Me.PostAcObject
        mPostDepartment = Me.PostDepartment
        mPostProject = Me.PostProject
        mUseCleanCash = Me.UseCleanCash
        mCleanCashConString = Me.CleanCashConString
        mCleanCashPosId = Me.CleanCashPosId
        mCashJournalType = Me.CashJournalType
        mInvoiceJournalType = Me.InvoiceJournalType
        mWebJournalType = Me.WebJournalType
        mCashJournalCompact = Me.CashJournalCompact
        mCashJournalWithSelvifens = Me.CashJournalWithSelvifens
        mInvoiceJournalSpecified = Me.InvoiceJournalSpecified
        mCustomerNoStart = Me.CustomerNoStart
        mCustomerNoEnd = Me.CustomerNoEnd
        mDisableGtin98 = Me.DisableGtin98
        mFlagAsCustomerVoucherIfCustomerMissing = Me.FlagAsCustomerVoucherIfCustomerMissing
    End Sub
    ''' <summary>
    ''' Reads the first SetupUI row (TOP 1 with no ORDER BY) into the instance, then takes four
    ''' values from My.Settings and publishes everything to the Shared fields.
    ''' </summary>
    Public Sub Refresh()
        Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' The reader indexes below depend on this column order, so adding or moving a column
            ' means renumbering them; for example, UseLiveCurrencyRateForGoodsReceipt is column
            ' 22. ISNULL supplies defaults for some columns: 0 for several display flags, an empty
            ' AdminEmail and 1 (True) for the three posting flags.
            Dim cmd As New SqlClient.SqlCommand("Select top 1 SetupUIID, ShowColorCode, isnull(ShowSCMatrix,0), isnull(DoNotShowGiftCardSummary,0), isnull(HideBankPaymentButton,0), isnull(DisableCountTimesArticleNo,0), isnull(ALTALIOLinkOnStartup,0), isnull(AdminEmail,''), isnull(PostAcObject,1), isnull(PostDepartment,1), isnull(PostProject,1), UseCleanCash, CashJournalType, InvoiceJournalType, WebJournalType, CashJournalCompact, InvoiceJournalSpecified, CustomerNoStart, CustomerNoEnd, DisableGtin98, CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing, UseLiveCurrencyRateForGoodsReceipt from SetupUI", cn)
            cn.Open()
            Dim rs As SqlClient.SqlDataReader = cmd.ExecuteReader
            If rs.Read Then
                mID = rs.GetInt32(0)
                Me.ShowColorCode = rs.GetBoolean(1)
                Me.ShowSCMatrix = rs.GetBoolean(2)
                Me.DoNotShowGiftCardSummary = rs.GetBoolean(3)
                Me.HideBankPaymentButton = rs.GetBoolean(4)
                Me.DisableCountTimesArticleNo = rs.GetBoolean(5)
                Me.ALTALIOLinkOnStartup = rs.GetBoolean(6)
                Me.AdminEmail = rs.GetString(7)
                Me.PostAcObject = rs.GetBoolean(8)
                Me.PostDepartment = rs.GetBoolean(9)
                Me.PostProject = rs.GetBoolean(10)
                Me.UseCleanCash = rs.GetBoolean(11)
                ' The stored integer is cast straight to JournalType; CType does not check that it
                ' matches a defined member.
                Me.CashJournalType = CType(rs.GetInt32(12), JournalType)
                Me.InvoiceJournalType = CType(rs.GetInt32(13), JournalType)
                Me.WebJournalType = CType(rs.GetInt32(14), JournalType)
                Me.CashJournalCompact = rs.GetBoolean(15)
                Me.InvoiceJournalSpecified = rs.GetBoolean(16)
                Me.CustomerNoStart = rs.GetInt32(17)
                Me.CustomerNoEnd = rs.GetInt32(18)
                Me.DisableGtin98 = rs.GetBoolean(19)
                Me.CashJournalWithSelvifens = rs.GetBoolean(20)
                Me.FlagAsCustomerVoucherIfCustomerMissing = rs.GetBoolean(21)
                Me.UseLiveCurrencyRateForGoodsReceipt = rs.GetBoolean(22)
            Else
                ' No row yet: reset to defaults with mID 0, so a later Save inserts the first row.
                Me.Clear()
            End If
            rs.Close()
            cn.Close()
        End Using

        ' These four values are not part of the SetupUI row, and they override whatever the
        ' database read or Clear set. AlertNotInStock is stored as text and converted with CBool,
        ' so it must hold a string CBool accepts, such as True or False.
        Me.LimitEmployeeToDep = My.Settings.LimitEmployeeToDep
        Me.CleanCashConString = My.Settings.CleanCashConString
        Me.CleanCashPosId = My.Settings.CLeanCashPosId
        Me.AlertNotInStock = CBool(My.Settings.AlertNotInStock)
        UpdateSharedProperties()
    End Sub
    ''' <summary>
    ''' Writes the instance values to the SetupUI table and the four local values to My.Settings,
    ''' then publishes them to the Shared fields.
    ''' </summary>
    Public Sub Save()

        Using cn As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
            ' One parameter set serves both the insert and the update, because the names match the
            ' @-placeholders in either statement. The JournalType values are passed by
            ' AddWithValue as their underlying integers.
            cmd.Parameters.AddWithValue("ShowColorCode", Me.ShowColorCode)
            cmd.Parameters.AddWithValue("ShowSCMatrix", Me.ShowSCMatrix)
            cmd.Parameters.AddWithValue("DoNotShowGiftCardSummary", Me.DoNotShowGiftCardSummary)
            cmd.Parameters.AddWithValue("HideBankPaymentButton", Me.HideBankPaymentButton)
            cmd.Parameters.AddWithValue("DisableCountTimesArticleNo", Me.DisableCountTimesArticleNo)
            cmd.Parameters.AddWithValue("ALTALIOLinkOnStartup", Me.ALTALIOLinkOnStartup)
            cmd.Parameters.AddWithValue("AdminEmail", Me.AdminEmail)
            cmd.Parameters.AddWithValue("PostAcObject", Me.PostAcObject)
            cmd.Parameters.AddWithValue("PostDepartment", Me.PostDepartment)
            cmd.Parameters.AddWithValue("PostProject", Me.PostProject)
            cmd.Parameters.AddWithValue("UseCleanCash", Me.UseCleanCash)
            cmd.Parameters.AddWithValue("CashJournalType", Me.CashJournalType)
            cmd.Parameters.AddWithValue("InvoiceJournalType", Me.InvoiceJournalType)
            cmd.Parameters.AddWithValue("WebJournalType", Me.WebJournalType)
            cmd.Parameters.AddWithValue("CashJournalCompact", Me.CashJournalCompact)
            cmd.Parameters.AddWithValue("InvoiceJournalSpecified", Me.InvoiceJournalSpecified)
            cmd.Parameters.AddWithValue("CustomerNoStart", Me.CustomerNoStart)
            cmd.Parameters.AddWithValue("CustomerNoEnd", Me.CustomerNoEnd)
            cmd.Parameters.AddWithValue("DisableGtin98", Me.DisableGtin98)
            cmd.Parameters.AddWithValue("CashJournalWithSelvifens", Me.CashJournalWithSelvifens)
            cmd.Parameters.AddWithValue("FlagAsCustomerVoucherIfCustomerMissing", Me.FlagAsCustomerVoucherIfCustomerMissing)
            cmd.Parameters.AddWithValue("UseLiveCurrencyRateForGoodsReceipt", Me.UseLiveCurrencyRateForGoodsReceipt)
            cn.Open()
            ' mID 0 means Refresh found no row, so a new one is inserted.
            If mID = 0 Then
                cmd.CommandText = "Insert into SetupUI (ShowColorCode, ShowSCMatrix, DoNotShowGiftCardSummary, HideBankPaymentButton, DisableCountTimesArticleNo, ALTALIOLinkOnStartup, AdminEmail, PostAcObject, PostDepartment, PostProject, UseCleanCash, CashJournalType, InvoiceJournalType, WebJournalType, CashJournalCompact, InvoiceJournalSpecified, CustomerNoStart, CustomerNoEnd, DisableGtin98, CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing, UseLiveCurrencyRateForGoodsReceipt) output inserted.SetupUIID values (@ShowColorCode, @ShowSCMatrix, @DoNotShowGiftCardSummary, @HideBankPaymentButton, @DisableCountTimesArticleNo, @ALTALIOLinkOnStartup, @AdminEmail, @PostAcObject, @PostDepartment, @PostProject, @UseCleanCash, @CashJournalType, @InvoiceJournalType, @WebJournalType, @CashJournalCompact, @InvoiceJournalSpecified, @CustomerNoStart, @CustomerNoEnd, @DisableGtin98, @CashJournalWithSelvifens, @FlagAsCustomerVoucherIfCustomerMissing, @UseLiveCurrencyRateForGoodsReceipt)"
                ' OUTPUT inserted.SetupUIID makes the insert return the new key, which
                ' ExecuteScalar reads. Storing it in mID makes later Save calls on this instance
                ' update instead of inserting again.
                mID = CInt(cmd.ExecuteScalar)
            Else
                ' The update has no WHERE clause, so it writes every row in SetupUI, not only the
                ' one whose key is mID.
                cmd.CommandText = "Update SetupUI set ShowColorCode=@ShowColorCode, ShowSCMatrix=@ShowSCMatrix, DoNotShowGiftCardSummary=@DoNotShowGiftCardSummary, HideBankPaymentButton=@HideBankPaymentButton, DisableCountTimesArticleNo=@DisableCountTimesArticleNo, ALTALIOLinkOnStartup=@ALTALIOLinkOnStartup, AdminEmail=@AdminEmail, PostAcObject=@PostAcObject, PostDepartment=@PostDepartment, PostProject=@PostProject, UseCleanCash=@UseCleanCash, CashJournalType=@CashJournalType, InvoiceJournalType=@InvoiceJournalType, WebJournalType=@WebJournalType, CashJournalCompact=@CashJournalCompact, InvoiceJournalSpecified=@InvoiceJournalSpecified, CustomerNoStart=@CustomerNoStart, CustomerNoEnd=@CustomerNoEnd, DisableGtin98=@DisableGtin98, CashJournalWithSelvifens=@CashJournalWithSelvifens, FlagAsCustomerVoucherIfCustomerMissing=@FlagAsCustomerVoucherIfCustomerMissing, UseLiveCurrencyRateForGoodsReceipt=@UseLiveCurrencyRateForGoodsReceipt"
                cmd.ExecuteNonQuery()
            End If
            cn.Close()
        End Using
        ' AlertNotInStock is written with CStr so that Refresh can read it back with CBool.
        My.Settings.LimitEmployeeToDep = Me.LimitEmployeeToDep
        My.Settings.CleanCashConString = Me.CleanCashConString
        My.Settings.CLeanCashPosId = Me.CleanCashPosId
        My.Settings.AlertNotInStock = CStr(Me.AlertNotInStock)
        UpdateSharedProperties()
    End Sub

    ''' <summary>
    ''' Sends a message to the admin address and, if that fails, retries to the company address,
    ''' logging the outcome either way. A null, empty or whitespace result from SendEmail counts as
    ''' success, and any other text is treated as the error message.
    ''' </summary>
    Public Shared Sub SendAdminEmail(ByVal subject As String, ByVal body As String)
        ' A new Setup supplies the licence number, the sender address and name, and the fallback
        ' addresses.
        Dim setup As New Setup
        ' The recipient comes from the Shared AdminEmail value, with setup.DefaultEmail passed as
        ' the alternative, so it reflects whatever the last Refresh or Save loaded. The sender
        ' name joins Name and Name2 with no separator.
        Dim err As String = PELLANOR.Email.SendEmail(False, setup.LicenceNo, PELLANOR.ObjectBase.IsNullOrEmpty(setup.DefaultEmail, "noreply@backoffice.example"), setup.Name & PELLANOR.ObjectBase.IsNullOrEmpty(setup.Name2, String.Empty), PELLANOR.ObjectBase.IsNullOrEmpty(GetAdminEmail(), setup.DefaultEmail), String.Empty, String.Empty, subject, body)
        If String.IsNullOrWhiteSpace(err) Then
            ' Logs the sent message with its recipient, and the log text is the subject and body
            ' separated by a blank line; the value passed after the user name is 0 here.
            Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 0, 0, PELLANOR.ObjectBase.IsNullOrEmpty(GetAdminEmail(), setup.DefaultEmail), 0, 0, subject & vbCrLf & vbCrLf & body, 0D, SelviFenGroup.MachineDtg.ID, True, Nothing)
        Else
            ' The second attempt goes to setup.CompanyEmail, with the same sender, subject and
            ' body.
            err = PELLANOR.Email.SendEmail(False, setup.LicenceNo, PELLANOR.ObjectBase.IsNullOrEmpty(setup.DefaultEmail, "noreply@backoffice.example"), setup.Name & PELLANOR.ObjectBase.IsNullOrEmpty(setup.Name2, String.Empty), setup.CompanyEmail, String.Empty, String.Empty, subject, body)
            If String.IsNullOrWhiteSpace(err) Then
                Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 0, 0, setup.CompanyEmail, 0, 0, subject & vbCrLf & vbCrLf & body, 0D, SelviFenGroup.MachineDtg.ID, True, Nothing)
            Else
                ' Both attempts failed: the log entry passes 1 instead of 0 after the user name,
                ' and the error text from the second attempt is put before the subject and body.
                Log.WriteLog(LogTypeEnum.AdminEmail, My.Computer.Name, My.User.Name, 1, 0, setup.CompanyEmail, 0, 0, "Feil: " & err & vbCrLf & subject & vbCrLf & vbCrLf & body, 0D, SelviFenGroup.MachineDtg.ID, True, Nothing)
            End If
        End If
    End Sub
End Class
