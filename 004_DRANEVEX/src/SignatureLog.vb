' Signs orders and delivery notes into a per-register chain stored in the Signatures table,
' computes X and Z report figures and grand totals, and writes the yearly SAF-T cash register XML.
' Each new signature signs a message that begins with the previous signature of the same
' days-taking group, so signatures of one group must be created one after another, never in
' parallel. MakeFile drives the export: it reads customers, suppliers, the year's signature rows
' and the year's log, turning each signature row into a cash transaction through one of the
' GetCashTransaction overloads and each X or Z log entry into an event report through GetXreport.
' A single Basics instance is passed through all of these calls and collects every employee,
' article, VAT code, period and basic code they reference. Its arrays are therefore read only at
' the very end of MakeFile, after every transaction and event has been built.
''' <summary>
''' All members are Shared; the RSA provider is created once by the shared constructor and used by
''' both GenerateSignature overloads, and KeyVersion is written both to each Signatures row and to
''' each exported transaction.
''' </summary>
Public Class SignatureLog

    ''' <summary>
    ''' Registry of SAF-T master data for one export run: each Get method returns the ID to put into
    ''' a transaction or report and, the first time a key is seen, builds and stores the matching
    ''' master record. The matching array method (GetPeriods, GetVatCodes, GetEmployees,
    ''' GetArticles, GetBasics) then returns exactly the records that were referenced. It uses plain
    ''' dictionaries with no locking, and MakeFile creates one instance per file.
    ''' </summary>
    Private Class Basics

        ''' <summary>
        ''' Keyed by the employee's integer ID; both GetEmployeeId overloads read and fill this same
        ''' dictionary.
        ''' </summary>
        Private Employees As New Dictionary(Of Integer, SAF_T.auditfileCompanyEmployee)
        ''' <summary>
        ''' Keyed by article ID; each entry is created by GetArtId together with its article group
        ''' entry.
        ''' </summary>
        Private Articles As New Dictionary(Of Integer, SAF_T.auditfileCompanyArticle)
        ''' <summary>
        ''' Outer key is the SAF-T basic type number (4 article group, 5 line type, 8 discount, 10
        ''' raise, 11 transaction, 12 payment, 13 event); inner key is the code-specific ID, such as
        ''' an enum value, posting group ID or payment type number. GetBasics flattens both levels
        ''' into one array.
        ''' </summary>
        Private Basics As New Dictionary(Of Integer, Dictionary(Of Integer, SAF_T.auditfileCompanyBasic))
        ''' <summary>
        ''' Keyed by VAT percentage; the Decimal passed to GetVatCode is converted to this Integer
        ''' key.
        ''' </summary>
        Private Vats As New Dictionary(Of Integer, SAF_T.auditfileCompanyVatCodeDetail)
        ''' <summary>
        ''' Keyed by year * 100 + month, so each calendar month has its own entry and the same month
        ''' in different years never collides.
        ''' </summary>
        Private Periods As New Dictionary(Of Integer, SAF_T.auditfileCompanyPeriod)

        ''' <summary>
        ''' Returns the SAF-T period number for the month containing value, creating the period on
        ''' first request. Numbers are handed out in the order months are first requested, not in
        ''' calendar order: if a transaction from month 5 is processed before one from month 2,
        ''' month 5 becomes period 1 and month 2 period 2.
        ''' </summary>
        Public Function GetPeriod(ByVal value As Date) As Integer

            Dim p As SAF_T.auditfileCompanyPeriod
            If Periods.TryGetValue(value.Year * 100 + value.Month, p) Then
                Return p.periodNumber
            Else
                p = New SAF_T.auditfileCompanyPeriod
                p.periodNumber = Periods.Count + 1
                ' "MMMM" gives the full month name in the current thread culture, so the
                ' description depends on the machine running the export.
                p.periodDesc = value.ToString("MMMM")
                p.startDatePeriod = New Date(value.Year, value.Month, 1)
                p.startDatePeriodSpecified = True
                p.startTimePeriod = p.startDatePeriod
                p.startTimePeriodSpecified = True
                ' Date.DaysInMonth handles leap years, so February ends on the 29th when the year
                ' has one.
                p.endDatePeriod = New Date(value.Year, value.Month, Date.DaysInMonth(value.Year, value.Month))
                p.endDatePeriodSpecified = True
                ' Midnight after the last day minus one second, i.e. 23:59:59 on the last day of
                ' the month.
                p.endTimePeriod = p.endDatePeriod.AddDays(1).AddSeconds(-1)
                p.endTimePeriodSpecified = True
                Periods.Add(value.Year * 100 + value.Month, p)
                Return p.periodNumber
            End If

        End Function
        Public Function GetPeriods() As SAF_T.auditfileCompanyPeriod()
            Return Periods.Values.ToArray
        End Function


        ''' <summary>
        ''' Returns the SAF-T VAT code for a percentage and registers the code detail the first time
        ''' that percentage is seen. The percentage is grouped into one of four standard codes with
        ''' a Norwegian description.
        ''' </summary>
        Public Function GetVatCode(ByVal percentage As Decimal) As String

            If Vats.ContainsKey(percentage) Then
                Return Vats(percentage).vatCode
            Else
                Dim v As New SAF_T.auditfileCompanyVatCodeDetail
                ' Select Case takes the first matching case, so exactly 13 falls into "1 To 13"
                ' and gets code 33. Other examples: 15 gives 31, 25 gives 3, and 0 gives 5.
                Select Case percentage
                    Case 0
                        v.vatDesc = "Fri"
                        v.standardVatCode = 5
                        v.vatCode = 5
                    Case 1 To 13
                        v.vatDesc = "Lav sats"
                        v.standardVatCode = 33
                        v.vatCode = 33
                    Case 13 To 20
                        v.vatDesc = "Middels sats"
                        v.standardVatCode = 31
                        v.vatCode = 31
                    Case Is > 20
                        v.vatDesc = "Høy sats"
                        v.standardVatCode = 3
                        v.vatCode = 3
                End Select
                ' 0001-01-01 is used as the entry date for VAT codes, articles and employees
                ' without a first order.
                v.dateOfEntry = New Date(1, 1, 1)
                Vats.Add(percentage, v)
                Return v.vatCode
            End If

        End Function
        Public Function GetVatCodes() As SAF_T.auditfileCompanyVatCodeDetail()

            Return Vats.Values.ToArray

        End Function


        ''' <summary>
        ''' Returns the SAF-T employee ID for an Employee object and, on first sight, registers an
        ''' employee record. The ID is the employee's integer ID, so a repeat call only looks it up.
        ''' </summary>
        Public Function GetEmployeeId(ByVal e As Employee) As String

            If Employees.ContainsKey(e.ID) Then
                Return Employees(e.ID).empID
            Else
                Dim ae As New SAF_T.auditfileCompanyEmployee
                ae.empID = e.ID
                ' The date of the employee's first order serves as both entry date and entry time;
                ' when FirstOrder returns Nothing, 0001-01-01 midnight is used instead.
                Dim firstOrder = e.FirstOrder()
                If firstOrder IsNot Nothing Then
                    ae.dateOfEntry = firstOrder
                    ae.timeOfEntry = firstOrder
                Else
                    ae.dateOfEntry = New Date(1, 1, 1)
                    ae.timeOfEntry = New Date(1, 1, 1, 0, 0, 0)
                End If
                ' FullName is preferred; Name is used only when FullName is empty or whitespace.
                If String.IsNullOrWhiteSpace(e.FullName) Then
                    ae.surName = e.Name
                Else
                    ae.surName = e.FullName
                End If

                Employees.Add(e.ID, ae)
                Return ae.empID
            End If

        End Function
        ''' <summary>
        ''' Same as the Employee overload but loads the Employee from its ID first. Both overloads
        ''' share the Employees dictionary, so the record created by whichever runs first is the one
        ''' exported.
        ''' </summary>
        Public Function GetEmployeeId(ByVal id As Integer) As String

            If Employees.ContainsKey(id) Then
                Return Employees(id).empID
            Else
                Dim e As New Employee(id)
                Dim ae As New SAF_T.auditfileCompanyEmployee
                ae.empID = e.ID
                Dim firstOrder = e.FirstOrder()
                If firstOrder IsNot Nothing Then
                    ae.dateOfEntry = firstOrder
                    ae.timeOfEntry = firstOrder
                Else
                    ae.dateOfEntry = New Date(1, 1, 1)
                    ae.timeOfEntry = New Date(1, 1, 1, 0, 0, 0)
                End If
                If String.IsNullOrWhiteSpace(e.FullName) Then
                    ae.surName = e.Name
                Else
                    ae.surName = e.FullName
                End If

                Employees.Add(e.ID, ae)
                Return ae.empID
            End If

        End Function
        Public Function GetEmployees() As SAF_T.auditfileCompanyEmployee()

            Return Employees.Values.ToArray

        End Function

        ''' <summary>
        ''' Returns the SAF-T article ID (the article's integer ID) and registers the article on
        ''' first use.
        ''' </summary>
        Public Function GetArtId(ByVal value As Article) As String

            If Articles.ContainsKey(value.ID) Then
                Return Articles(value.ID).artID
            Else
                Dim a As New SAF_T.auditfileCompanyArticle
                a.artID = value.ID
                a.dateOfEntry = New Date(1, 1, 1)
                ' Calling GetArtGroupId here also registers the article's group under basic type
                ' 04, so every exported article refers to a group that exists in the basics list.
                a.artGroupID = Me.GetArtGroupId(value)
                a.artDesc = value.Name
                Articles.Add(value.ID, a)
                Return a.artID
            End If

        End Function
        Public Function GetArticles() As SAF_T.auditfileCompanyArticle()

            Return Articles.Values.ToArray

        End Function

        ''' <summary>
        ''' Returns the basic ID for a raise type (basic type 10) and registers it on first use.
        ''' basicID is the enum's numeric value turned into a string, for example Tip gives "1" and
        ''' InvoiceFee gives "2".
        ''' </summary>
        Public Function GetRaiseType(ByVal value As SignatureLog.Basics.RaiseTypeEnum) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            ' The empty Then branch is intentional: TryGetValue has already put the existing inner
            ' dictionary into d. Only a missing type gets a new dictionary. Every Get method below
            ' uses the same pattern.
            If Me.Basics.TryGetValue(10, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(10, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "10"
                b.basicID = value
                ' Only Tip maps to a predefined standard code; NegativeDiscount and InvoiceFee
                ' both fall back to 10999.
                If value = SignatureLog.Basics.RaiseTypeEnum.Tip Then
                    b.predefinedBasicID = "10001"
                Else
                    b.predefinedBasicID = "10999"
                End If
                b.basicDesc = value.ToString
                d.Add(value, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the basic ID for a discount type (basic type 08); unlike the other types, no
        ''' predefinedBasicID is set for discounts.
        ''' </summary>
        Public Function GetDiscountType(ByVal value As SignatureLog.Basics.DiscountEnum) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(8, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(8, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "08"
                b.basicID = value
                b.basicDesc = value.ToString
                d.Add(value, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the basic ID for a transaction type (basic type 11), registering it on first use
        ''' with its predefined standard code.
        ''' </summary>
        Public Function GetTransId(ByVal value As SignatureLog.Basics.TransTypeEnum) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(11, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(11, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "11"
                b.basicID = value
                ' Invoice and DeliveryReceipt share predefined code 11002 but keep separate basic
                ' IDs (1 and 2), so they appear as two entries in the basics list.
                Select Case value
                    Case SignatureLog.Basics.TransTypeEnum.CashReceipt
                        b.predefinedBasicID = "11001"
                    Case SignatureLog.Basics.TransTypeEnum.Invoice
                        b.predefinedBasicID = "11002"
                    Case SignatureLog.Basics.TransTypeEnum.DeliveryReceipt
                        b.predefinedBasicID = "11002"
                    Case SignatureLog.Basics.TransTypeEnum.ReturnReceipt
                        b.predefinedBasicID = "11006"
                    Case Else
                        b.predefinedBasicID = "11999"
                End Select
                b.basicDesc = value.ToString
                d.Add(value, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the basic ID for a line type (basic type 05); the description is the enum member
        ''' name, for example "Normal" or "Retur".
        ''' </summary>
        Public Function GetLineType(ByVal value As SignatureLog.Basics.LineTypeEnum) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(5, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(5, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "05"
                b.basicID = value
                b.basicDesc = value.ToString
                d.Add(value, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the article group ID for an article: the ID of its posting group, registered
        ''' under basic type 04 with the group's name and predefined code.
        ''' </summary>
        Public Function GetArtGroupId(ByVal value As Article) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(4, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(4, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value.PostingGroup.ID, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "04"
                b.basicID = value.PostingGroup.ID
                b.predefinedBasicID = value.PostingGroup.PredefinedBasicID
                ' A posting group without its own predefined code is exported with 04003.
                If String.IsNullOrWhiteSpace(b.predefinedBasicID) Then b.predefinedBasicID = "04003"
                b.basicDesc = value.PostingGroup.Name
                d.Add(value.PostingGroup.ID, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the placeholder article group 04999 used when a report has no article group or
        ''' price inquiry rows. It is stored under key 0 of the type-04 dictionary, the same key a
        ''' posting group with ID 0 would use, so whichever is registered first is returned by both
        ''' methods.
        ''' </summary>
        Public Function GetEmptyArtGroupId() As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(4, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(4, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(0, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "04"
                b.basicID = "04999"
                b.basicDesc = "Ingen verdi"
                d.Add(0, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the basic ID for a payment type number (basic type 12), registering it on first
        ''' use. The basic ID is the payment type number itself as a string, for example -1 gives
        ''' "-1".
        ''' </summary>
        Public Function GetPaymentType(ByVal cashPaymentType As Integer, ByVal name As String) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(12, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(12, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(cashPaymentType, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "12"
                b.basicID = cashPaymentType
                ' Cases are tested in order. Any non-negative number maps to 12002, -1 and -7 to
                ' 12001, and the listed negative numbers to their own codes. Every other negative
                ' number, including -9 if it were passed, maps to 12999.
                Select Case cashPaymentType
                    Case Is >= 0
                        b.predefinedBasicID = "12002"
                    Case -1, -7
                        b.predefinedBasicID = "12001"
                    Case -3
                        b.predefinedBasicID = "12005"
                    Case -4
                        b.predefinedBasicID = "12009"
                    Case -2
                        b.predefinedBasicID = "12010"
                    Case -13
                        b.predefinedBasicID = "12011"
                    Case Else
                        b.predefinedBasicID = "12999"
                End Select
                ' The description comes from whichever caller registers the type first; names
                ' passed in later calls for the same number are ignored.
                b.basicDesc = name
                d.Add(cashPaymentType, b)
            End If
            Return b.basicID

        End Function
        ''' <summary>
        ''' Returns the basic ID for a log entry type (basic type 13), registering it with its
        ''' predefined event code on first use.
        ''' </summary>
        Public Function GetEventType(ByVal value As LogTypeEnum) As String

            Dim d As Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
            If Me.Basics.TryGetValue(13, d) Then

            Else
                d = New Dictionary(Of Integer, SAF_T.auditfileCompanyBasic)
                Me.Basics.Add(13, d)
            End If
            Dim b As SAF_T.auditfileCompanyBasic
            If d.TryGetValue(value, b) Then

            Else
                b = New SAF_T.auditfileCompanyBasic
                b.basicType = "13"
                b.basicID = value
                ' Some log types share one predefined code: both cash drawer openings give 13005,
                ' and DepositReceipt and InvoiceAccepted both give 13018. Unlisted log types get
                ' 13999.
                Select Case value
                    Case LogTypeEnum.Xreport
                        b.predefinedBasicID = "13008"
                    Case LogTypeEnum.Zreport
                        b.predefinedBasicID = "13009"
                    Case LogTypeEnum.TemporaryCashReceipt
                        b.predefinedBasicID = "13015"
                    Case LogTypeEnum.ProgramUpdated
                        b.predefinedBasicID = "13007"
                    Case LogTypeEnum.PriceQuery
                        b.predefinedBasicID = "13022"
                    Case LogTypeEnum.PackingList
                        b.predefinedBasicID = "13016"
                    Case LogTypeEnum.ManualCashReceipt
                        b.predefinedBasicID = "13014"
                    Case LogTypeEnum.Logout
                        b.predefinedBasicID = "13002"
                    Case LogTypeEnum.Login
                        b.predefinedBasicID = "13001"
                    Case LogTypeEnum.DepositReceipt
                        b.predefinedBasicID = "13018"
                    Case LogTypeEnum.CashWithdrawal
                        b.predefinedBasicID = "13019"
                    Case LogTypeEnum.CashReceipt
                        b.predefinedBasicID = "13012"
                    Case LogTypeEnum.NoPrintCashReceipt
                        b.predefinedBasicID = "13030"
                    Case LogTypeEnum.CashDrawerOpenedByKey
                        b.predefinedBasicID = "13005"
                    Case LogTypeEnum.CashDrawerOpened
                        b.predefinedBasicID = "13005"
                    Case LogTypeEnum.ArticleChanged
                        b.predefinedBasicID = "13021"
                    Case LogTypeEnum.InvoiceAccepted
                        b.predefinedBasicID = "13018"
                    Case Else
                        b.predefinedBasicID = "13999"
                End Select
                b.basicDesc = value.ToString
                d.Add(value, b)
            End If
            Return b.basicID

        End Function

        ''' <summary>
        ''' Flattens all basic types into one array, ordered by when each type and then each code
        ''' was first registered.
        ''' </summary>
        Public Function GetBasics() As SAF_T.auditfileCompanyBasic()

            Dim bl As New List(Of SAF_T.auditfileCompanyBasic)
            For Each d In Basics.Values
                bl.AddRange(d.Values)
            Next
            Return bl.ToArray

        End Function

        ''' <summary>
        ''' The numeric values of these members are written to Signatures.SignatureType and compared
        ''' again in GenerateSignature and MakeFile. Reordering or inserting members would change
        ''' the meaning of rows already stored.
        ''' </summary>
        Enum TransTypeEnum
            CashReceipt
            Invoice
            DeliveryReceipt
            ReturnReceipt
        End Enum

        ''' <summary>
        ''' Only Normal is used by the transaction builders below.
        ''' </summary>
        Enum LineTypeEnum
            Normal
            Retur
        End Enum

        Enum DiscountEnum
            Normal
        End Enum

        ''' <summary>
        ''' The numeric value of each member becomes the raise's basicID through GetRaiseType.
        ''' </summary>
        Enum RaiseTypeEnum
            NegativeDiscount
            Tip
            InvoiceFee
        End Enum

    End Class

    ''' <summary>
    ''' Grand total pair: Sales holds the sum of positive amounts and Credit the sum of negative
    ''' ones, so Total is the net figure. For example, Sales 1000 and Credit -200 give Total 800.
    ''' </summary>
    Class GrandTotal
        Public Sub New(ByVal sales As Decimal, ByVal credit As Decimal)
            Me.Sales = sales
            Me.Credit = credit
        End Sub
        Public ReadOnly Property Sales As Decimal
        Public ReadOnly Property Credit As Decimal
        Public ReadOnly Property Total As Decimal
            Get
                Return Me.Sales + Me.Credit
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Created once by the shared constructor and used by both GenerateSignature overloads to sign
    ''' every chain message.
    ''' </summary>
    Private Shared Rsa As Security.Cryptography.RSACryptoServiceProvider
    ''' <summary>
    ''' Stored in each Signatures row and copied into every exported transaction, so each signature
    ''' can be matched to the key version it was made with.
    ''' </summary>
    Private Shared ReadOnly KeyVersion As String = "3.1"

    ''' <summary>
    ''' Runs once before the first use of any shared member. If the key cannot be loaded, the
    ''' exception surfaces as a TypeInitializationException, and every later use of SignatureLog
    ''' fails.
    ''' </summary>
    Shared Sub New()

        Rsa = MobilePayment.CryptoTools.CreateRsaProviderFromPrivateKey("<RSA_PRIVATE_KEY>")

    End Sub


    ''' <summary>
    '''     Generate and store signature in database
    ''' </summary>
    Public Shared Function GenerateSignature(ByVal o As Order) As Boolean

        ' Any exception, whether from the database, signing or parsing, is swallowed and reported
        ' only as False. The caller cannot tell whether a row was written.
        Try
            Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)

                ' Reads the newest row of the order's days-taking group by SignatureId, whatever
                ' its type. This row is the head of the chain, and its signature is prefixed to
                ' the new message.
                Using cmd As New SqlClient.SqlCommand("select top 1 Signature, ReceiptNo, SignatureType from Signatures where SelviFenGroupId=@SelvifenGroupId order by SignatureId desc", c)

                    c.Open()

                    Dim signature As String
                    ' "0" seeds the chain, so the first signature in a group signs a message that
                    ' starts with "0;".
                    signature = "0"
                    Dim receiptNo As Integer
                    receiptNo = 0
                    ' If the group has no rows yet, this keeps the enum default CashReceipt, so a
                    ' first cash order continues from receiptNo 0 and gets number 1.
                    Dim lastSignatureType As Basics.TransTypeEnum

                    ' The same parameter is used by the head query, the fallback receipt-number
                    ' query and the final insert, because all three run on this one command
                    ' object.
                    cmd.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = PELLANOR.ObjectBase.IsNullIDDB(o.SelviFenGroup, 0)

                    Using reader = cmd.ExecuteReader(CommandBehavior.SingleRow)

                        If reader.Read Then
                            signature = reader.GetString(0)
                            receiptNo = reader.GetInt32(1)
                            ' A row with no SignatureType is treated as a cash receipt, so the
                            ' number it holds is continued directly.
                            If reader.IsDBNull(2) Then
                                lastSignatureType = Basics.TransTypeEnum.CashReceipt
                            Else
                                lastSignatureType = CType(reader.GetInt32(2), Basics.TransTypeEnum)
                            End If
                        End If

                    End Using

                    If o.OrderType = OrderType.Cash Then

                        ' Added before the fallback query below because that query needs it, and
                        ' kept so the insert later stores CashReceipt as the type.
                        cmd.Parameters.AddWithValue("SignatureType", Basics.TransTypeEnum.CashReceipt)
                        ' When the head row is a cash receipt, its number is simply incremented.
                        ' Otherwise the head carries an invoice or delivery note number, so the
                        ' newest cash receipt number of the group is looked up instead. For
                        ' example, if the head is an invoice numbered 57 and the last cash receipt
                        ' was 120, the new receipt gets 121.
                        If lastSignatureType = Basics.TransTypeEnum.CashReceipt Then
                            receiptNo += 1
                        Else
                            cmd.CommandText = "select isnull((Select top 1 ReceiptNo from Signatures where SelviFenGroupId=@SelvifenGroupId and SignatureType=@SignatureType order by SignatureId desc),0)"
                            ' isnull in the query returns 0 when the group has no cash receipts,
                            ' so the first cash receipt after only invoices gets number 1.
                            receiptNo = cmd.ExecuteScalar + 1
                        End If

                    Else

                        ' Invoice-type orders use their invoice number as the chain's receipt
                        ' number instead of a running counter.
                        receiptNo = o.InvoiceNo
                        cmd.Parameters.AddWithValue("SignatureType", Basics.TransTypeEnum.Invoice)

                    End If

                    Dim message As String
                    ' The message is: previous signature;date yyyy-MM-dd;time HH:mm:ss;receipt
                    ' number;gross amount;net amount. Amounts use two decimals and invariant
                    ' culture, for example "…;121;125.00;100.00". The date is InvoiceDate, or
                    ' OrderDate when that is null.
                    message = signature & ";" & o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("yyyy-MM-dd") & ";" & o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("HH\:mm\:ss") & ";" & receiptNo.ToString & ";" & o.Amount.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) & ";" & o.NetAmount.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

                    ' SHA-1 digest signed with the shared RSA key; the base64 result becomes the
                    ' next chain head for this group.
                    Dim signed = Rsa.SignData(System.Text.Encoding.ASCII.GetBytes(message), New Security.Cryptography.SHA1CryptoServiceProvider())
                    Dim base64Signed As String
                    base64Signed = Convert.ToBase64String(signed)

                    ' Reuses the command, so SelviFenGroupId and SignatureType added earlier are
                    ' bound to the insert together with the four parameters added next.
                    cmd.CommandText = "Insert into Signatures (SelviFenGroupId, OrderId, ReceiptNo, Signature, KeyVersion, SignatureType) values (@SelvifenGroupId, @OrderId, @ReceiptNo, @Signature, @KeyVersion, @SignatureType)"
                    cmd.Parameters.Add("OrderId", Data.SqlDbType.Int).Value = o.ID
                    cmd.Parameters.Add("ReceiptNo", Data.SqlDbType.Int).Value = receiptNo
                    cmd.Parameters.Add("Signature", Data.SqlDbType.VarChar).Value = base64Signed
                    cmd.Parameters.Add("KeyVersion", Data.SqlDbType.VarChar).Value = KeyVersion

                    cmd.ExecuteNonQuery()

                    Return True

                End Using

            End Using

        Catch ex As Exception

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Returns the newest delivery note number stored for a days-taking group, or 0 when the group
    ''' has none (isnull in the query).
    ''' </summary>
    Public Shared Function GetLastDeliveryReceiptNo(ByVal DtgId As Integer) As Integer

        Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using dcmd As New SqlClient.SqlCommand("select isnull((Select top 1 ReceiptNo from Signatures where SelviFenGroupId=@SelvifenGroupId and SignatureType=@SignatureType order by SignatureId desc),0)", c)
                dcmd.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = DtgId
                dcmd.Parameters.Add("SignatureType", SqlDbType.Int).Value = Basics.TransTypeEnum.DeliveryReceipt
                c.Open()
                Return dcmd.ExecuteScalar
            End Using
        End Using


    End Function
    ''' <summary>
    '''     Generate and store signature in database
    ''' </summary>
    Public Shared Function GenerateSignature(ByVal logId As Integer, ByVal ReceiptNo As Integer, ByVal DtgId As Integer, ByVal dateTime As Date, ByVal amount As Decimal, ByVal netAmount As Decimal) As Boolean

        ' Delivery note version of GenerateSignature. The receipt number comes from the caller,
        ' and the row links to a log entry instead of an order. The chain head is still the newest
        ' row of the group of any type, so delivery notes and orders share one chain. Like the
        ' order version, it returns False on any exception.
        Try
            Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)

                Using cmd As New SqlClient.SqlCommand("select top 1 Signature from Signatures where SelviFenGroupId=@SelvifenGroupId order by SignatureId desc", c)
                    c.Open()

                    Dim signature As String
                    signature = "0"

                    cmd.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = DtgId
                    Using reader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                        If reader.Read Then
                            signature = reader.GetString(0)
                        End If
                    End Using

                    Dim message As String
                    ' Same message layout as the order version, so one verification routine can
                    ' check both kinds of rows in a chain.
                    message = signature & ";" & dateTime.ToString("yyyy-MM-dd") & ";" & dateTime.ToString("HH\:mm\:ss") & ";" & ReceiptNo.ToString & ";" & amount.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) & ";" & netAmount.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

                    Dim signed = Rsa.SignData(System.Text.Encoding.ASCII.GetBytes(message), New Security.Cryptography.SHA1CryptoServiceProvider())
                    Dim base64Signed As String
                    base64Signed = Convert.ToBase64String(signed)

                    cmd.CommandText = "Insert into Signatures (SelviFenGroupId, LogId, ReceiptNo, Signature, KeyVersion, SignatureType) values (@SelvifenGroupId, @LogId, @ReceiptNo, @Signature, @KeyVersion, @SignatureType)"
                    cmd.Parameters.Add("LogId", SqlDbType.Int).Value = logId
                    cmd.Parameters.Add("ReceiptNo", SqlDbType.Int).Value = ReceiptNo
                    cmd.Parameters.Add("Signature", SqlDbType.VarChar).Value = base64Signed
                    cmd.Parameters.Add("KeyVersion", SqlDbType.VarChar).Value = KeyVersion
                    ' Stored as DeliveryReceipt; MakeFile uses this type to rebuild the
                    ' transaction from the log entry instead of an order.
                    cmd.Parameters.Add("SignatureType", SqlDbType.Int).Value = Basics.TransTypeEnum.DeliveryReceipt

                    cmd.ExecuteNonQuery()

                    Return True

                End Using

            End Using

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    '''     Receipt no for invoice payment
    ''' </summary>
    Public Shared Function GetReceiptNo(ByVal o As Order) As Integer

        ' Returns the receipt number of the signature row written for this order. When there is
        ' none, ExecuteScalar gives Nothing, which VB converts to 0; when several rows exist, the
        ' first one returned is used.
        Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)

            Using cmd As New SqlClient.SqlCommand("select ReceiptNo from Signatures where OrderId=@OrderId", c)
                c.Open()

                cmd.Parameters.Add("OrderId", SqlDbType.Int).Value = o.ID
                Return cmd.ExecuteScalar

            End Using

        End Using

    End Function


    ''' <summary>
    '''     Create Xreport or Zreport
    ''' </summary>
    ''' <param name="logId">
    '''     If the logId points to a Xreport, return the report since last Zreport.  
    '''     If Zreport, return report for the whole day.
    ''' </param>
    Private Shared Function GetXreport(ByVal logId As Integer, ByVal myBasics As Basics, ByVal mySetup As Setup) As SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        ' Builds the X or Z report for one log entry. A Z report covers the orders of its
        ' days-taking (d.Orders); an X report covers cash orders since the previous Z report. Both
        ' call the aggregating overload, which does the counting.
        Dim l As Log.LogItem = Log.GetLogItem(logId)

        ' An unknown log ID yields an empty report rather than an exception.
        If l Is Nothing Then Return New SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        Dim r As SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        If l.LogType = LogTypeEnum.Zreport Then

            Dim d = New SelviFen(l.RefId)
            ' The previous Z report of the same group marks where this report's log range starts.
            ' If there is none, the first log entry after the previous days-taking's time is used
            ' instead.
            Dim lastXreport = Log.GetLastZreport(logId, l.DtgId)

            If lastXreport Is Nothing Then
                Dim lastDtgTime = SelviFen.GetLastSelviFenDateTime(l.DateTime, l.RefId, l.DtgId)
                lastXreport = Log.GetFirstLogAfter(lastDtgTime)
            End If

            ' The days-taking's own orders are reported, and its Balance becomes the opening
            ' change float.
            r = GetXreport(d.Orders, d.Balance, lastXreport.LogId, logId, l.DtgId, myBasics, mySetup)
            ' A Z report is identified by its cash specification number; X reports get "N/A".
            r.reportID = d.CashSpecificationNo
            r.reportType = SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportType.Zreport

        ElseIf l.LogType = LogTypeEnum.Xreport Then

            Dim lastZreport = Log.GetLastZreport(logId, l.DtgId)
            If lastZreport Is Nothing Then
                Dim lastDtgTime = SelviFen.GetLastSelviFenDateTime(l.DateTime, l.RefId, l.DtgId)
                lastZreport = Log.GetFirstLogAfter(lastDtgTime)
            End If

            ' The filter selects cash orders (OrderType=1) of the group whose InvoiceDate lies
            ' between the start marker and this X report, both ends inclusive. Times use the
            ' sortable "s" format, e.g. 2020-01-31T14:05:00, which is culture-independent.
            Dim filter = "OrderType=1 and InvoiceDate>='" & lastZreport.DateTime.ToString("s") & "' and InvoiceDate<='" & l.DateTime.ToString("s") & "' and SelviFenGroupId=" & l.DtgId
            Dim orders As New PELLANOR.SmartList(Of Order)(filter)
            ' For X reports, the amount on the log entry itself serves as the opening change
            ' float.
            r = GetXreport(orders, l.Amount, lastZreport.LogId, logId, l.DtgId, myBasics, mySetup)
            r.reportID = "N/A"
            r.reportType = SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportType.Xreport

        Else

            ' Log types other than X and Z reports produce an empty report.
            Return New SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        End If

        ' Placeholders only; MakeFile overwrites both with the company's ident and name after this
        ' returns.
        r.companyIdent = "Not filled out"
        r.companyName = "Not filled out"
        r.reportDate = l.DateTime
        r.reportTime = l.DateTime

        ' Same licence-and-group format as the registers built in MakeFile, so the report matches
        ' its register.
        r.registerID = mySetup.LicenceNo & "-" & l.DtgId

        Return r

    End Function


    ''' <summary>
    ''' Aggregates one report period. Orders and their lines feed sales, article group, payment,
    ''' tip, return and VAT totals. Log entries between fromId and toId feed counts for copies,
    ''' proforma, drawer openings, discounts, price inquiries, packing lists, credit sales and
    ''' corrections. Several SAF-T sections get a zero placeholder row when empty, so each of them
    ''' always has at least one element. Every ID written goes through myBasics, which registers the
    ''' master data the file needs.
    ''' </summary>
    Private Shared Function GetXreport(ByVal orders As PELLANOR.SmartList(Of Order), ByVal balance As Decimal, ByVal fromId As Integer, ByVal toId As Integer, dtgId As Integer, ByVal myBasics As Basics, mySetup As Setup) As SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        Dim xReport As New SAF_T.auditfileCompanyLocationCashregisterEventEventReport

        ' Salg
        xReport.reportTotalCashSales = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportTotalCashSales

        ' Summering strukturer
        Dim employeePayments As New Dictionary(Of String, Dictionary(Of String, List(Of Decimal))) ' Key employeeId, value is a dictionary with key payment type and value a list of amounts
        ' Per payment type, one entry per payment, except cash types -1 and -7, which are summed
        ' into a single first entry.
        Dim payments As New Dictionary(Of String, List(Of Decimal)) ' Key payment type, value is a list of amounts
        ' The inner key is the order ID, so several lines of one order in the same group count as
        ' one in artGroupNum while their amounts still add up.
        Dim articleSales As New Dictionary(Of String, Dictionary(Of Integer, Decimal)) ' Key artgroupid, value is a dictionary with key=orderid, value is amount
        Dim empArtSales As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Decimal))) ' Key empId, value is a dictionary with key artgroupid, value is a dictionary with key=orderid, value is amount
        Dim prepayment As New List(Of Decimal)
        Dim prepaymentReturn As New List(Of Decimal)
        Dim tip As New List(Of Decimal)
        Dim returns As New List(Of Decimal)
        ' Keyed by VAT percentage, plus two special keys: -1 pools all contribution-based lines,
        ' and 0 collects the part of net amounts that lies outside the VAT base. SortedList keeps
        ' the exported VAT rows in ascending key order.
        Dim salesVat As New SortedList(Of Decimal, VatSpecification)
        ' Starts at Date.MinValue and ends holding the latest InvoiceDate among the orders. It
        ' stays at MinValue when there are no orders, which the grand total step checks.
        Dim lowestDate As Date = New Date

        For Each o In orders

            If o.InvoiceDate > lowestDate Then lowestDate = o.InvoiceDate

            For Each l In o.OrderLines

                ' Prepayment article lines are kept out of sales and article groups entirely.
                ' Positive counts become a pay-in and negative counts a pay-out.
                If l.Article.ID = mySetup.PrePaymentArticleID Then

                    If l.Count < 0 Then

                        prepaymentReturn.Add(l.Amount)

                    Else

                        prepayment.Add(l.Amount)

                    End If

                Else

                    ' A negative count marks a returned line; its amount, usually negative, is
                    ' counted in the return totals and still added to article group sales.
                    If l.Count < 0 Then
                        returns.Add(l.Amount)
                    End If

                    Dim d As Dictionary(Of Integer, Decimal)
                    ' GetArtGroupId is evaluated for each lookup and insert, but it registers the
                    ' group only once.
                    If articleSales.TryGetValue(myBasics.GetArtGroupId(l.Article), d) Then
                        If d.ContainsKey(o.ID) Then
                            d(o.ID) += l.Amount
                        Else
                            d.Add(o.ID, l.Amount)
                        End If
                    Else
                        d = New Dictionary(Of Integer, Decimal)
                        d.Add(o.ID, l.Amount)
                        articleSales.Add(myBasics.GetArtGroupId(l.Article), d)
                    End If
                    Dim y As Dictionary(Of String, Dictionary(Of Integer, Decimal))
                    ' Grouped by the employee on the line, whereas payments below are grouped by
                    ' the employee on the order.
                    If empArtSales.TryGetValue(myBasics.GetEmployeeId(l.Employee), y) Then
                        Dim z As Dictionary(Of Integer, Decimal)
                        If y.TryGetValue(myBasics.GetArtGroupId(l.Article), z) Then
                            If z.ContainsKey(o.ID) Then
                                z(o.ID) += l.Amount
                            Else
                                z.Add(o.ID, l.Amount)
                            End If
                        Else
                            z = New Dictionary(Of Integer, Decimal)
                            z.Add(o.ID, l.Amount)
                            y.Add(myBasics.GetArtGroupId(l.Article), z)
                        End If
                    Else
                        y = New Dictionary(Of String, Dictionary(Of Integer, Decimal))
                        Dim z = New Dictionary(Of Integer, Decimal)
                        z.Add(o.ID, l.Amount)
                        y.Add(myBasics.GetArtGroupId(l.Article), z)
                        empArtSales.Add(myBasics.GetEmployeeId(l.Employee), y)
                    End If

                End If

                ' PostingGroup.GetVatBase derives the line's VAT base from its net amount, cost
                ' and base rule; for contribution-based lines this can differ from the net amount.
                Dim myVatBase = PostingGroup.GetVatBase(l.NetAmount, l.Cost, l.VatBase)
                ' All contribution-based lines go into key -1 whatever their percentage, with type
                ' NotDecuctable. The percentage shown is that of the first such line.
                If l.VatBase = VatBase.Contribution Then
                    If salesVat.ContainsKey(-1) Then
                        Dim v = salesVat(-1)
                        v.Base += myVatBase
                        v.Vat += l.VatAmount
                        v.Net += l.NetAmount
                    Else
                        salesVat.Add(-1, New VatSpecification(l.VatPercentage, myVatBase, l.VatAmount, VatTypeEnum.NotDecuctable, l.NetAmount))
                    End If
                Else
                    ' Lines with a zero base add nothing to their percentage row, but their net
                    ' amount still reaches the 0% row below.
                    If myVatBase <> 0 Then
                        If salesVat.ContainsKey(l.VatPercentage) Then
                            Dim v = salesVat(l.VatPercentage)
                            v.Base += myVatBase
                            v.Vat += l.VatAmount
                            v.Net += l.NetAmount
                        Else
                            salesVat.Add(l.VatPercentage, New VatSpecification(l.VatPercentage, myVatBase, l.VatAmount, VatTypeEnum.Normal, l.NetAmount))
                        End If
                    End If
                    ' The part of the net amount outside the base goes to the 0% row with no VAT.
                    ' For example, net 100 with base 40 at 25% puts 40 into the 25% row and 60
                    ' into the 0% row.
                    If l.NetAmount <> myVatBase Then
                        If salesVat.ContainsKey(0) Then
                            Dim v = salesVat(0)
                            v.Base += (l.NetAmount - myVatBase)
                            v.Net += (l.NetAmount - myVatBase)
                        Else
                            salesVat.Add(0, New VatSpecification(0, (l.NetAmount - myVatBase), 0, VatTypeEnum.Normal, (l.NetAmount - myVatBase)))
                        End If
                    End If
                End If

            Next

            ' The invoice fee is added to its percentage row with VAT computed here. For example,
            ' a fee of 50 at 25% adds base 50 and VAT 12.5.
            If o.InvoiceFeeAmount <> 0 Then

                If salesVat.ContainsKey(o.InvoiceFeeVat) Then
                    Dim v = salesVat(o.InvoiceFeeVat)
                    v.Base += o.InvoiceFeeAmount
                    v.Vat += (o.InvoiceFeeAmount * o.InvoiceFeeVat / 100)
                    v.Net += o.InvoiceFeeAmount
                Else
                    salesVat.Add(o.InvoiceFeeVat, New VatSpecification(o.InvoiceFeeVat, o.InvoiceFeeAmount, (o.InvoiceFeeAmount * o.InvoiceFeeVat / 100), VatTypeEnum.Normal, o.InvoiceFeeAmount))
                End If

            End If

            ' kontant tracks how much of the order is left unpaid after the recorded payments.
            ' That remainder is later counted as cash.
            Dim kontant = o.Amount
            For Each cp In o.CashPayments

                ' Tips are excluded. For example, an order of 200 with a card payment of 150 that
                ' includes a tip of 10 leaves kontant = 200 - 140 = 60.
                kontant -= (cp.Amount - cp.Tip)

                ' Type -9 entries (rounding, per GetCashTransaction) still reduce kontant above
                ' but are kept out of the payment and tip tallies.
                If cp.CashPaymentType = -9 Then

                Else

                    If cp.Tip <> 0 Then
                        tip.Add(cp.Tip)
                    End If

                    Dim a As List(Of Decimal)
                    If payments.TryGetValue(myBasics.GetPaymentType(cp.CashPaymentType, cp.Name), a) Then
                        ' Cash types -1 and -7 add into the list's first element instead of a new
                        ' one, so their paymentNum stays 1 however many cash payments occur.
                        If cp.CashPaymentType = -1 Or cp.CashPaymentType = -7 Then
                            a(0) += cp.Amount
                        Else
                            a.Add(cp.Amount)
                        End If
                    Else
                        a = New List(Of Decimal)
                        a.Add(cp.Amount)
                        payments.Add(myBasics.GetPaymentType(cp.CashPaymentType, cp.Name), a)
                    End If
                    Dim dic As Dictionary(Of String, List(Of Decimal))
                    ' Payments are attributed to the order's employee, not to the employees on the
                    ' lines.
                    If employeePayments.TryGetValue(myBasics.GetEmployeeId(o.Employee), dic) Then
                        Dim b As List(Of Decimal)
                        If dic.TryGetValue(myBasics.GetPaymentType(cp.CashPaymentType, cp.Name), b) Then
                            If cp.CashPaymentType = -1 Or cp.CashPaymentType = -7 Then
                                b(0) += cp.Amount
                            Else
                                b.Add(cp.Amount)
                            End If
                        Else
                            b = New List(Of Decimal)
                            b.Add(cp.Amount)
                            dic.Add(myBasics.GetPaymentType(cp.CashPaymentType, cp.Name), b)
                        End If
                    Else
                        Dim b As New List(Of Decimal)
                        b.Add(cp.Amount)
                        dic = New Dictionary(Of String, List(Of Decimal))
                        dic.Add(myBasics.GetPaymentType(cp.CashPaymentType, cp.Name), b)
                        employeePayments.Add(myBasics.GetEmployeeId(o.Employee), dic)
                    End If

                End If

            Next
            ' AndAlso binds tighter than OrElse, so this reads: kontant > 0, or kontant < 0 on an
            ' order that is not a refund note. A remainder of exactly zero is never added.
            If kontant > 0 OrElse kontant < 0 AndAlso Not o.RefundNote Then
                Dim a As List(Of Decimal)
                ' Uses payment type -1. If -1 was first registered with another name, that earlier
                ' name stays as the description.
                If payments.TryGetValue(myBasics.GetPaymentType(-1, "Kontant"), a) Then
                    a(0) += kontant
                Else
                    a = New List(Of Decimal)
                    a.Add(kontant)
                    payments.Add(myBasics.GetPaymentType(-1, "Kontant"), a)
                End If
                Dim dic As Dictionary(Of String, List(Of Decimal))
                If employeePayments.TryGetValue(myBasics.GetEmployeeId(o.Employee), dic) Then
                    Dim b As List(Of Decimal)
                    If dic.TryGetValue(myBasics.GetPaymentType(-1, "Kontant"), b) Then
                        b(0) += kontant
                    Else
                        b = New List(Of Decimal)
                        b.Add(kontant)
                        dic.Add(myBasics.GetPaymentType(-1, "Kontant"), b)
                    End If
                Else
                    Dim b As New List(Of Decimal)
                    b.Add(kontant)
                    dic = New Dictionary(Of String, List(Of Decimal))
                    dic.Add(myBasics.GetPaymentType(-1, "Kontant"), b)
                    employeePayments.Add(myBasics.GetEmployeeId(o.Employee), dic)
                End If
            End If

            ' Sums full order amounts, including prepayment lines and invoice fees.
            xReport.reportTotalCashSales.totalCashSaleAmnt += o.Amount

        Next


        ' Innskudd i kasse
        Dim deposits As New List(Of Deposit)
        Dim withdrawal As New List(Of Decimal)
        Dim depositCashDrawer As New List(Of Decimal)
        For Each d In New List(Of CashWithdrawal)
            If d.Amount < 0 Then
                depositCashDrawer.Add(d.Amount)
            Else
                withdrawal.Add(d.Amount)
            End If
        Next

        ' Kvitteringskopi
        Dim receiptCopy = Log.GetLogItems(fromId, toId, LogTypeEnum.ManualCashReceipt, dtgId)

        ' Proform
        Dim proforma = Log.GetLogItems(fromId, toId, LogTypeEnum.OrderCanceled, dtgId)

        ' Kasseskuff åpnet
        Dim cashDrawerOpened = Log.GetLogItems(fromId, toId, LogTypeEnum.CashDrawerOpened, dtgId)
        ' Drawer openings from both the normal and the key-operated log types are counted
        ' together.
        cashDrawerOpened.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.CashDrawerOpenedByKey, dtgId))

        ' Kvittering
        Dim receipt = Log.GetLogItems(fromId, toId, LogTypeEnum.TemporaryCashReceipt, dtgId)

        ' Rabatt/prisreduksjon
        Dim discount = Log.GetLogItems(fromId, toId, LogTypeEnum.DiscountChanged, dtgId)
        ' Three log types make up the discount count; their amounts are combined with different
        ' signs when the report is filled in.
        discount.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.PriceReduced, dtgId))
        discount.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.AmountReduced, dtgId))

        ' Prisforespørsel
        Dim d1 = New Dictionary(Of Integer, List(Of Decimal))
        ' Price queries are grouped first by article (RefId) and then rolled up to article groups
        ' below, so each article is loaded only once.
        For Each p In Log.GetLogItems(fromId, toId, LogTypeEnum.PriceQuery, dtgId)
            Dim l As List(Of Decimal)
            If d1.TryGetValue(p.RefId, l) Then
                l.Add(p.Amount)
            Else
                l = New List(Of Decimal)
                l.Add(p.Amount)
                d1.Add(p.RefId, l)
            End If
        Next
        Dim d2 As New Dictionary(Of String, List(Of Decimal))
        For Each pair In d1
            ' Loading the article by ID also lets GetArtGroupId register the group if no sale in
            ' the period used it.
            Dim a As New Article(pair.Key)
            Dim s = myBasics.GetArtGroupId(a)
            Dim l As List(Of Decimal)
            If d2.TryGetValue(s, l) Then
                l.AddRange(pair.Value)
            Else
                l = New List(Of Decimal)(pair.Value)
                d2.Add(s, l)
            End If
        Next

        ' Pakkeseddel
        Dim packingList = Log.GetLogItems(fromId, toId, LogTypeEnum.PackingList, dtgId)

        ' Kredittsalg, kreditnota
        Dim creditSales As New List(Of Decimal)
        Dim creditNotes As New List(Of Decimal)
        ' Accepted invoices are split by sign: positive amounts count as credit sales and negative
        ' ones as credit notes.
        For Each l In Log.GetLogItems(fromId, toId, LogTypeEnum.InvoiceAccepted, dtgId)
            If l.Amount < 0 Then
                creditNotes.Add(l.Amount)
            Else
                creditSales.Add(l.Amount)
            End If
        Next

        ' Totaltelleverket
        Dim grandSum As SignatureLog.GrandTotal

        ' The grand total is taken as of the latest invoice date in the period. With no orders it
        ' uses the time of the report's own log entry instead.
        If lowestDate = New Date Then
            grandSum = GetGrandTotal(dtgId, Log.GetLogItem(toId).DateTime)
        Else
            grandSum = GetGrandTotal(dtgId, lowestDate)
        End If

        ' Varegruppesalg
        Dim artGroups As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportArtGroup)
        For Each pair In articleSales
            Dim artGroupItem = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportArtGroup
            artGroupItem.artGroupID = pair.Key
            ' Counts distinct orders in the group, not lines.
            artGroupItem.artGroupNum = pair.Value.Count
            artGroupItem.artGroupAmnt = pair.Value.Sum(Function(item) item.Value)
            artGroups.Add(artGroupItem)
        Next
        ' The placeholder row uses group 04999 with zero count and amount, so reportArtGroups is
        ' never empty.
        If artGroups.Count = 0 Then
            Dim artGroupItem As New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportArtGroup
            artGroupItem.artGroupID = myBasics.GetEmptyArtGroupId
            artGroupItem.artGroupNum = Decimal.Zero
            artGroupItem.artGroupAmnt = Decimal.Zero
            artGroups.Add(artGroupItem)
        End If
        xReport.reportArtGroups = artGroups.ToArray

        ' Varegruppesalg per ansatt
        Dim empArtGroups As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup)
        For Each p In empArtSales
            For Each pair In p.Value
                Dim artGroupItem = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup
                artGroupItem.empID = p.Key
                artGroupItem.artGroupID = pair.Key
                artGroupItem.artGroupNum = pair.Value.Count
                artGroupItem.artGroupAmnt = pair.Value.Sum(Function(item) item.Value)
                empArtGroups.Add(artGroupItem)
            Next
        Next
        ' Per-employee article groups get no placeholder; the section is left out when there is
        ' nothing to report.
        If empArtGroups.Count > 0 Then

            xReport.reportEmpArtGroups = empArtGroups.ToArray

        End If

        ' Betalingsmidler
        Dim reportPayments As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayment)
        For Each p In payments
            Dim payment = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayment

            payment.paymentType = p.Key
            payment.paymentNum = p.Value.Count
            ' Payments are rounded to two decimals away from zero, so 10.005 becomes 10.01.
            payment.paymentAmnt = Math.Round(p.Value.Sum, 2, MidpointRounding.AwayFromZero)

            reportPayments.Add(payment)
        Next
        ' With no payments at all, a zero cash row (type -1, "Kontant") is written so the section
        ' is never empty.
        If reportPayments.Count = 0 Then
            Dim payment = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayment
            payment.paymentType = myBasics.GetPaymentType(-1, "Kontant")
            payment.paymentNum = 0
            payment.paymentAmnt = Decimal.Zero
            reportPayments.Add(payment)
        End If
        xReport.reportPayments = reportPayments.ToArray

        ' Betalingsmidler per ansatt
        Dim empPayments As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment)
        For Each outerPair In employeePayments
            For Each innerPair In outerPair.Value
                Dim empPayment = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment
                empPayment.empID = outerPair.Key
                empPayment.paymentType = innerPair.Key
                empPayment.paymentNum = innerPair.Value.Count
                empPayment.paymentAmnt = Math.Round(innerPair.Value.Sum, 2, MidpointRounding.AwayFromZero)
                empPayments.Add(empPayment)
            Next
        Next
        ' Per-employee payments, like per-employee article groups, are omitted instead of padded
        ' when empty.
        If empPayments.Count > 0 Then
            xReport.reportEmpPayments = empPayments.ToArray
        End If

        ' Drikkepenger
        xReport.reportTip = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportTip
        xReport.reportTip.tipNum = tip.Count
        xReport.reportTip.tipAmnt = tip.Sum

        ' MVA på salg
        Dim cashSalesVat As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat)
        ' One VAT row per key in ascending order. Negative VAT is marked D and anything else C;
        ' the amounts are copied unchanged in both cases.
        For Each p In salesVat
            Dim v = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat
            ' Keys 0 and -1 are passed to GetVatCode like any other percentage, so the 0% row gets
            ' code 5.
            v.vatCode = myBasics.GetVatCode(p.Key)
            v.vatPerc = p.Key
            If p.Value.Vat < 0 Then
                v.cashSaleAmnt = p.Value.Base
                v.vatAmnt = p.Value.Vat
                v.vatAmntTp = SAF_T.Debitcredittype.D
            Else
                v.cashSaleAmnt = p.Value.Base
                v.vatAmnt = p.Value.Vat
                v.vatAmntTp = SAF_T.Debitcredittype.C
            End If
            cashSalesVat.Add(v)
        Next
        ' With no VAT rows, a zero row at 25% is written so the section is never empty.
        If cashSalesVat.Count = 0 Then
            Dim v = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat
            v.vatCode = myBasics.GetVatCode(25)
            v.vatPerc = 25
            v.cashSaleAmnt = Decimal.Zero
            v.vatAmnt = Decimal.Zero
            v.vatAmntTp = SAF_T.Debitcredittype.D
            cashSalesVat.Add(v)
        End If
        xReport.reportCashSalesVat = cashSalesVat.ToArray

        xReport.reportOpeningChangeFloat = balance
        ' Counts orders, which here are the orders whose receipts are reported, regardless of
        ' their sign.
        xReport.reportReceiptNum = orders.Count
        xReport.reportOpenCashBoxNum = cashDrawerOpened.Count
        xReport.reportReceiptCopyNum = receiptCopy.Count
        xReport.reportReceiptCopyAmnt = receiptCopy.Sum(Function(item) item.Amount)
        ' The proforma figures come from TemporaryCashReceipt log entries collected above.
        xReport.reportReceiptProformaNum = receipt.Count
        xReport.reportReceiptProformaAmnt = receipt.Sum(Function(item) item.Amount)
        xReport.reportReturnNum = returns.Count
        xReport.reportReturnAmnt = returns.Sum
        xReport.reportDiscountNum = discount.Count
        ' DiscountChanged amounts are added as logged, while PriceReduced and AmountReduced
        ' amounts are negated before summing.
        xReport.reportDiscountAmnt = discount.Sum(Function(item) If(item.LogType = LogTypeEnum.DiscountChanged, item.Amount, -item.Amount))
        ' OrderCanceled log entries make up the void transaction figures.
        xReport.reportVoidTransNum = proforma.Count
        xReport.reportVoidTransAmnt = proforma.Sum(Function(item) item.Amount)


        ' Korrigeringslinjer
        Dim corrLines As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCorrLine)
        ' Collects the entries for the "Feilslag" row: ErrorMessage and OrderAborted items of the
        ' group, plus CashReceiptPaid items selected with the "<0" argument.
        Dim errors = Log.GetLogItems(fromId, toId, {LogTypeEnum.ErrorMessage, LogTypeEnum.OrderAborted}, 0, String.Empty, 0, 0, String.Empty, dtgId, -1, 0, Nothing, Nothing)
        errors.AddRange(Log.GetLogItems(fromId, toId, {LogTypeEnum.CashReceiptPaid}, 0, String.Empty, 0, 0, "<0", dtgId, -1, 0, Nothing, Nothing))
        Dim unpacked = Log.GetLogItems(fromId, toId, {LogTypeEnum.OrderAborted}, 0, String.Empty, 0, 0, String.Empty, dtgId, -1, -2, Nothing, Nothing)
        Dim unpackedCash = Log.GetLogItems(fromId, toId, {LogTypeEnum.ErrorMessage}, 0, String.Empty, 0, 0, String.Empty, dtgId, OrderType.Cash, -1, Nothing, Nothing)
        unpackedCash.AddRange(Log.GetLogItems(fromId, toId, {LogTypeEnum.CashReceiptPaid}, 0, String.Empty, 0, 0, "<0", dtgId, OrderType.Cash, -1, Nothing, Nothing))
        ' Each correction row is added only when it has entries; if none has any, a zero
        ' "Feilslag" row is written instead, so reportCorrLines always has at least one element.
        If errors.Count > 0 Then
            Dim corrLine = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            corrLine.corrLineType = "Feilslag"
            corrLine.corrLineNum = errors.Count
            corrLine.corrLineAmnt = errors.Sum(Function(item) item.Amount)
            corrLines.Add(corrLine)
        End If
        If unpacked.Count > 0 Then
            Dim corrLine = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            corrLine.corrLineType = "Parkert linje slettet"
            corrLine.corrLineNum = unpacked.Count
            corrLine.corrLineAmnt = unpacked.Sum(Function(item) item.Amount)
            corrLines.Add(corrLine)
        End If
        If unpackedCash.Count > 0 Then
            Dim corrLine = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            corrLine.corrLineType = "Parkert linje endra"
            corrLine.corrLineNum = unpackedCash.Count
            corrLine.corrLineAmnt = unpackedCash.Sum(Function(item) item.Amount)
            corrLines.Add(corrLine)
        End If
        If corrLines.Count = 0 Then
            Dim corrLine = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            corrLine.corrLineType = "Feilslag"
            corrLine.corrLineNum = 0
            corrLine.corrLineAmnt = Decimal.Zero
            corrLines.Add(corrLine)
        End If
        xReport.reportCorrLines = corrLines.ToArray

        ' Prisforespørsel
        Dim priceInquiries As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry)
        ' One price inquiry row per article group, counting the queries and summing their logged
        ' amounts.
        For Each pair In d2
            Dim pi = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry
            pi.priceInquiryGroup = pair.Key
            pi.priceInquiryNum = pair.Value.Count
            pi.priceInquiryAmnt = pair.Value.Sum
            priceInquiries.Add(pi)
        Next
        ' The placeholder uses the empty group 04999 with zero figures.
        If priceInquiries.Count = 0 Then
            Dim pi = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry
            pi.priceInquiryGroup = myBasics.GetEmptyArtGroupId
            pi.priceInquiryNum = 0
            pi.priceInquiryAmnt = Decimal.Zero
            priceInquiries.Add(pi)
        End If
        xReport.reportPriceInquiries = priceInquiries.ToArray

        ' Diverse korreksjoner
        xReport.reportOtherCorrs = {New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportOtherCorr}
        xReport.reportOtherCorrs(0).otherCorrType = "NONE"
        xReport.reportOtherCorrs(0).otherCorrNum = 0
        xReport.reportOtherCorrs(0).otherCorrAmnt = Decimal.Zero

        ' Packing list log entries give the delivery note count and amount.
        xReport.reportReceiptDeliveryNum = packingList.Count
        xReport.reportReceiptDeliveryAmnt = packingList.Sum(Function(item) item.Amount)

        ' Training receipts are always reported as zero.
        xReport.reportTrainingNum = 0
        xReport.reportTrainingAmnt = Decimal.Zero

        xReport.reportCreditSales = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCreditSales
        xReport.reportCreditSales.creditSalesNum = creditSales.Count
        xReport.reportCreditSales.creditSalesAmnt = creditSales.Sum

        xReport.reportCreditMemos = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportCreditMemos
        xReport.reportCreditMemos.creditMemosNum = creditNotes.Count
        xReport.reportCreditMemos.creditMemosAmnt = creditNotes.Sum

        ' The "Innskudd i kasse" (cash deposit) row is always written, even with zero entries. The
        ' invoice payment and prepayment rows appear only when they have entries.
        Dim payIns As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayIn)
        Dim payIn = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayIn
        payIn.payInType = "Innskudd i kasse"
        payIn.payInNum = depositCashDrawer.Count
        payIn.payInAmnt = depositCashDrawer.Sum
        payIns.Add(payIn)
        If deposits.Count > 0 Then
            payIn = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayIn
            payIn.payInType = "Betaling av faktura"
            payIn.payInNum = deposits.Count
            payIn.payInAmnt = deposits.Sum(Function(item) item.Amount)
            payIns.Add(payIn)
        End If
        If prepayment.Count > 0 Then
            payIn = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayIn
            payIn.payInType = "Forhåndsbetaling"
            payIn.payInNum = prepayment.Count
            payIn.payInAmnt = prepayment.Sum
            payIns.Add(payIn)
        End If
        xReport.reportPayIns = payIns.ToArray

        ' The "Uttak i kasse" (withdrawal) row is always written; the prepayment return row
        ' appears only when prepayment lines with negative counts were found.
        Dim payOuts As New List(Of SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayOut)
        Dim payOut = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayOut
        payOut.payOutType = "Uttak i kasse"
        payOut.payOutNum = withdrawal.Count
        payOut.payOutAmnt = withdrawal.Sum
        payOuts.Add(payOut)
        If prepaymentReturn.Count > 0 Then
            payOut = New SAF_T.auditfileCompanyLocationCashregisterEventEventReportReportPayOut
            payOut.payOutType = "Forhåndsbetaling"
            payOut.payOutNum = prepaymentReturn.Count
            payOut.payOutAmnt = prepaymentReturn.Sum
            payOuts.Add(payOut)
        End If
        xReport.reportPayOuts = payOuts.ToArray

        ' Totaltelleverket
        xReport.reportGrandTotalSales = grandSum.Sales
        xReport.reportGrandTotalReturn = grandSum.Credit
        xReport.reportGrandTotalSalesNet = grandSum.Total

        Return xReport

    End Function


    ''' <summary>
    ''' Computes the cumulative grand total for a group up to and including a point in time. It
    ''' combines cash order lines from the database with accepted invoice amounts from the log, and
    ''' splits each into positive (sales) and negative (returns) sums.
    ''' </summary>
    Public Shared Function GetGrandTotal(ByVal dtgId As Integer, ByVal includingDateTime As Date) As SignatureLog.GrandTotal

        Dim avoidArticleIds As New List(Of String)
        ' Configured gift card and prepayment articles are excluded from the totals; an ID of 0
        ' means the article is not configured and adds no exclusion.
        If Setup.SharedGiftCardArticleId <> 0 Then avoidArticleIds.Add(Setup.SharedGiftCardArticleId)
        If Setup.SharedCentralizedGiftCardId <> 0 Then avoidArticleIds.Add(Setup.SharedCentralizedGiftCardId)
        If Setup.SharedPrePaymentArticleId <> 0 Then avoidArticleIds.Add(Setup.SharedPrePaymentArticleId)

        ' Totaltelleverket
        Dim salesSum As Decimal = Decimal.Zero
        Dim returnSum As Decimal = Decimal.Zero

        Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Sums gross amounts of line types 0 and 3 on cash orders (ordertype 1) of the group
            ' up to includingDateTime. Only orders from the order ID returned by the subquery on
            ' signed orders onward are counted. The exclusion list is joined into an "in (…)"
            ' clause only when it has entries.
            Using cmd As New SqlClient.SqlCommand("select sum(case when grossamount>0 then grossamount else 0 end), sum(case when grossamount<0 then grossamount else 0 end) from orderlines inner join orders on orderlines.orderid=orders.orderid where SelviFenGroupId=@dtgId and InvoiceDate<=@includingDateTime and ordertype=1 and (orderlines.linetype=0 or orderlines.linetype=3) and orderlines.orderid>=(select top 1 orderid from signatures with (index(0)) where orderid is not null)" & If(avoidArticleIds.Count > 0, " and orderlines.articleid not in (" & Join(avoidArticleIds.ToArray, ",") & ")", String.Empty), c)
                cmd.Parameters.AddWithValue("dtgId", dtgId)
                cmd.Parameters.AddWithValue("includingDateTime", includingDateTime)
                ' Allows two minutes, since the query scans all order lines of the group back to
                ' the start of signing.
                cmd.CommandTimeout = 120
                c.Open()
                Using reader = cmd.ExecuteReader
                    If reader.Read Then
                        ' SUM returns NULL when no rows match, so each total stays zero in that
                        ' case.
                        If Not reader.IsDBNull(0) Then salesSum = reader.GetDecimal(0)
                        If Not reader.IsDBNull(1) Then returnSum = reader.GetDecimal(1)
                    End If
                End Using
            End Using
        End Using

        ' Accepted invoices are limited by log ID rather than by time: the upper bound is the
        ' first log entry after includingDateTime.
        Dim firstLogAfter = Log.GetFirstLogAfter(includingDateTime)
        Dim toId As Integer
        If firstLogAfter Is Nothing Then
            ' With no later log entry, every entry from ID 0 onward is included.
            toId = Integer.MaxValue
        Else
            toId = firstLogAfter.LogId
        End If

        Dim logItems = Log.GetLogItems(0, toId, LogTypeEnum.InvoiceAccepted, dtgId)

        ' Positive invoice amounts add to sales and negative ones to returns, matching the
        ' order-line split above.
        salesSum += logItems.Sum(Function(item As Log.LogItem) If(item.Amount > 0, item.Amount, 0))

        returnSum += logItems.Sum(Function(item As Log.LogItem) If(item.Amount < 0, item.Amount, 0))

        Return New SignatureLog.GrandTotal(salesSum, returnSum)

    End Function


    ''' <summary>
    ''' Raised with progress text while MakeFile runs, once per transaction and once per X or Z
    ''' report, so handlers are called many times for a large year.
    ''' </summary>
    Public Shared Event StatusChanged(ByVal text As String)

    ''' <summary>
    ''' Writes the SAF-T cash register file for one calendar year into the folder given by path. The
    ''' order of steps matters. Customers and suppliers come first, then one register per
    ''' days-taking group, filled with transactions from signature rows and events from the log. The
    ''' master data collected in myBasics along the way is read only at the end.
    ''' </summary>
    Public Shared Sub MakeFile(ByVal path As String, ByVal year As Integer)

        Dim mySetup As New Setup
        ' One timestamp serves the header date and time and the file name, so both show the same
        ' creation moment.
        Dim createdDateTime As Date = Now
        Dim myBasics As New SignatureLog.Basics


        Dim file = New SAF_T.auditfile
        file.header = New SAF_T.auditfileHeader
        file.header.fiscalYear = year
        ' The file always covers a full calendar year, from January 1 to December 31.
        file.header.startDate = New Date(year, 1, 1)
        file.header.endDate = New Date(year, 12, 31)
        file.header.curCode = SAF_T.Currencycode.NOK
        file.header.dateCreated = createdDateTime
        file.header.timeCreated = createdDateTime
        file.header.softwareDesc = "Galderel"
        file.header.softwareVersion = My.Application.Info.Version.ToString
        file.header.softwareCompanyName = "ALTALIO AS"
        file.header.auditfileVersion = "1.0"
        file.header.headerComment = "Alle kasser"

        file.company = New SAF_T.auditfileCompany
        ' Only the digits of the configured company number are kept as the company ident.
        file.company.companyIdent = UBL.GetOnlyDigits(mySetup.CompanyNo)
        file.company.companyName = mySetup.Name

        ' A company number containing "mva" in any letter case marks VAT registration; the tax ID
        ' becomes the digits followed by "MVA".
        If mySetup.CompanyNo.ToLower.Contains("mva") Then
            file.company.taxRegistrationCountry = SAF_T.Countrycode.NO
            file.company.taxRegistrationCountrySpecified = True
            file.company.taxRegIdent = file.company.companyIdent & "MVA"
        End If

        ' A street address is written only when a visiting address exists; city and zip are added
        ' only when set.
        If Not String.IsNullOrWhiteSpace(mySetup.VisitingAddress) Then
            file.company.streetAddress = {New SAF_T.auditfileCompanyStreetAddress}
            file.company.streetAddress(0).streetname = mySetup.VisitingAddress
            If Not String.IsNullOrWhiteSpace(mySetup.VisitingCity) Then file.company.streetAddress(0).city = mySetup.VisitingCity
            If Not String.IsNullOrWhiteSpace(mySetup.VisitingZip) Then file.company.streetAddress(0).postalCode = mySetup.VisitingZip
        End If

        ' The postal address element is always present, even when all of its fields are empty.
        file.company.postalAddress = {New SAF_T.auditfileCompanyPostalAddress}
        If Not String.IsNullOrWhiteSpace(mySetup.MailingAddress) Then file.company.postalAddress(0).streetname = mySetup.MailingAddress
        If Not String.IsNullOrWhiteSpace(mySetup.MailingCity) Then file.company.postalAddress(0).city = mySetup.MailingCity
        If Not String.IsNullOrWhiteSpace(mySetup.MailingZip) Then file.company.postalAddress(0).postalCode = mySetup.MailingZip


        ' Kunder (auditfile/company/customerSupplier/)
        Dim customers As New List(Of SAF_T.auditfileCompanyCustomerSupplier)

        ' The filter "status=status" holds for every row whose status is not NULL, so in effect
        ' all customers with a status are exported.
        For Each c In New PELLANOR.SmartList(Of Customer)("status=status")

            Dim customer = New SAF_T.auditfileCompanyCustomerSupplier
            ' The "C" prefix matches the custSupID that GetCashTransaction writes for orders and
            ' delivery notes, so transactions point to these entries.
            customer.custSupID = "C" & c.CustomerNo
            customer.custSupName = c.Name
            customer.custSupType = SAF_T.Custsuptype.Customer
            If Not String.IsNullOrWhiteSpace(c.Contact) Then customer.contact = c.Contact
            If Not String.IsNullOrWhiteSpace(c.Telephone) Then customer.telephone = c.Telephone
            If Not String.IsNullOrWhiteSpace(c.Telefax) Then customer.fax = c.Telefax
            ' Illegal XML characters are stripped from customer e-mail addresses, since any of
            ' them would break the serialized file.
            If Not String.IsNullOrWhiteSpace(c.Email) Then customer.eMail = PELLANOR.Tools.RemoveIllegalXMLCharacters(c.Email)

            ' The same "mva" rule as for the company: the customer's tax ID is its digits followed
            ' by "MVA".
            If c.CompanyNo.ToLower.Contains("mva") Then
                customer.taxRegistrationCountry = SAF_T.Countrycode.NO
                customer.taxRegistrationCountrySpecified = True
                customer.taxRegIdent = UBL.GetOnlyDigits(c.CompanyNo) & "MVA"
            End If

            If Not String.IsNullOrWhiteSpace(c.VisitingAddress) Then
                customer.streetAddress = {New SAF_T.auditfileCompanyCustomerSupplierStreetAddress}
                customer.streetAddress(0).streetname = c.VisitingAddress
                If Not String.IsNullOrWhiteSpace(c.VisitingCity) Then customer.streetAddress(0).city = c.VisitingCity
                If Not String.IsNullOrWhiteSpace(c.VisitingZip) Then customer.streetAddress(0).postalCode = c.VisitingZip
            End If

            ' A postal address is created when either mailing line is set; each field inside is
            ' filled only when non-empty.
            If Not String.IsNullOrWhiteSpace(c.MailingAddress & c.MailingAddress2) Then
                customer.postalAddress = {New SAF_T.auditfileCompanyCustomerSupplierPostalAddress}
                If Not String.IsNullOrWhiteSpace(c.MailingAddress) Then customer.postalAddress(0).streetname = c.MailingAddress
                If Not String.IsNullOrWhiteSpace(c.MailingAddress2) Then customer.postalAddress(0).additionalAddressDetails = c.MailingAddress2
                If Not String.IsNullOrWhiteSpace(c.MailingCity) Then customer.postalAddress(0).city = c.MailingCity
                If Not String.IsNullOrWhiteSpace(c.MailingZip) Then customer.postalAddress(0).postalCode = c.MailingZip
                ' The country is set only when the customer has a country with a positive ID whose
                ' Alpha2 code parses as a SAF_T.Countrycode member; otherwise the element is
                ' omitted.
                If c.MailingCountry.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(c.MailingCountry.Alpha2) Then
                    Dim myCounty As SAF_T.Countrycode
                    If System.Enum.TryParse(Of SAF_T.Countrycode)(c.MailingCountry.Alpha2, myCounty) Then
                        customer.postalAddress(0).country = myCounty
                        customer.postalAddress(0).countrySpecified = True
                    End If
                End If
            End If

            customers.Add(customer)

        Next


        ' Supplier
        For Each s In New PELLANOR.SmartList(Of Supplier)(True)

            ' Suppliers go into the same customersSuppliers list as customers; the "S" prefix
            ' keeps their IDs apart from customer IDs.
            Dim supplier = New SAF_T.auditfileCompanyCustomerSupplier
            supplier.custSupID = "S" & s.SupplierNo
            supplier.custSupName = s.Name
            supplier.custSupType = SAF_T.Custsuptype.Supplier
            If Not String.IsNullOrWhiteSpace(s.Contact) Then supplier.contact = s.Contact
            If Not String.IsNullOrWhiteSpace(s.Telephone) Then supplier.telephone = s.Telephone
            If Not String.IsNullOrWhiteSpace(s.Telefax) Then supplier.fax = s.Telefax
            If Not String.IsNullOrWhiteSpace(s.Email) Then supplier.eMail = s.Email
            If Not String.IsNullOrWhiteSpace(s.WebAddress) Then supplier.website = s.WebAddress

            If s.CompanyNo.ToLower.Contains("mva") Then
                supplier.taxRegistrationCountry = SAF_T.Countrycode.NO
                supplier.taxRegistrationCountrySpecified = True
                supplier.taxRegIdent = UBL.GetOnlyDigits(s.CompanyNo) & "MVA"
            End If


            If Not String.IsNullOrWhiteSpace(s.VisitingAddress) Then
                supplier.streetAddress = {New SAF_T.auditfileCompanyCustomerSupplierStreetAddress}
                supplier.streetAddress(0).streetname = s.VisitingAddress
                If Not String.IsNullOrWhiteSpace(s.VisitingCity) Then supplier.streetAddress(0).city = s.VisitingCity
                If Not String.IsNullOrWhiteSpace(s.VisitingZip) Then supplier.streetAddress(0).postalCode = s.VisitingZip
            End If

            ' Unlike customers, a supplier gets a postal address only when its first mailing line
            ' is set.
            If Not String.IsNullOrWhiteSpace(s.MailingAddress) Then
                supplier.postalAddress = {New SAF_T.auditfileCompanyCustomerSupplierPostalAddress}
                If Not String.IsNullOrWhiteSpace(s.MailingAddress) Then supplier.postalAddress(0).streetname = s.MailingAddress
                If Not String.IsNullOrWhiteSpace(s.MailingCity) Then supplier.postalAddress(0).city = s.MailingCity
                If Not String.IsNullOrWhiteSpace(s.MailingZip) Then supplier.postalAddress(0).postalCode = s.MailingZip
                If s.MailingCountry.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(s.MailingCountry.Alpha2) Then
                    Dim myCounty As SAF_T.Countrycode
                    If System.Enum.TryParse(Of SAF_T.Countrycode)(s.MailingCountry.Alpha2, myCounty) Then
                        supplier.postalAddress(0).country = myCounty
                        supplier.postalAddress(0).countrySpecified = True
                    End If
                End If

            End If

            customers.Add(supplier)
        Next


        file.company.customersSuppliers = customers.ToArray


        ' Everything is exported under one location; each days-taking group becomes one cash
        ' register within it.
        file.company.location = {New SAF_T.auditfileCompanyLocation}
        file.company.location(0).name = "Hovedlokasjon"

        ' Transactions        
        Dim cashregisters As New Dictionary(Of Integer, SAF_T.auditfileCompanyLocationCashregister)

        Using c As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            ' Selects signature rows whose order was invoiced in the year or whose log entry was
            ' written in it, with the year as a half-open range from January 1 to the next January
            ' 1. Rows are sorted by group and then by SignatureId, so each group's rows arrive
            ' together and in chain order, which the register-switching loop relies on. A missing
            ' group becomes 0.
            Using cmd As New SqlClient.SqlCommand("select isnull(Signatures.SelviFenGroupId,0), Signatures.OrderId, Signatures.ReceiptNo, Signatures.Signature, Signatures.SignatureType, Signatures.LogId from Signatures left join Orders on Orders.Orderid=Signatures.OrderId left join log on log.logid=signatures.logid where (Orders.Invoicedate>=@FromDateTime and Orders.Invoicedate<@ToDateTime) or (log.datetime>=@FromDateTime and log.datetime<@ToDateTime) order by Signatures.SelviFenGroupId, Signatures.SignatureId", c)
                cmd.Parameters.AddWithValue("FromDateTime", New Date(year, 1, 1))
                cmd.Parameters.AddWithValue("ToDateTime", New Date(year + 1, 1, 1))
                c.Open()
                Using reader = cmd.ExecuteReader

                    If reader.HasRows Then

                        ' This first register has no ID, so the first row always starts a new
                        ' register; this initial object is never stored.
                        Dim register As New SAF_T.auditfileCompanyLocationCashregister
                        Dim transactions As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransaction)


                        While reader.Read

                            ' A change in group ID closes the current register and opens the next
                            ' one. Because the rows are sorted, each group is seen once, so the
                            ' Add below never meets a duplicate key.
                            If register.registerID <> mySetup.LicenceNo & "-" & reader.GetInt32(0) Then

                                ' ToArray copies the list before Clear empties it, so the closed
                                ' register keeps its own transactions.
                                If transactions.Count > 0 Then register.cashtransaction = transactions.ToArray

                                register = New SAF_T.auditfileCompanyLocationCashregister
                                cashregisters.Add(reader.GetInt32(0), register)
                                register.registerID = mySetup.LicenceNo & "-" & reader.GetInt32(0)
                                register.regDesc = New SelviFenGroup(reader.GetInt32(0)).Name
                                transactions.Clear()

                            End If

                            Dim transaction As SAF_T.auditfileCompanyLocationCashregisterCashtransaction
                            ' Rows without a type and all types other than DeliveryReceipt are
                            ' rebuilt from their order (OrderId); delivery notes are rebuilt from
                            ' their log entry (LogId).
                            If reader.IsDBNull(4) OrElse reader.GetInt32(4) <> Basics.TransTypeEnum.DeliveryReceipt Then
                                transaction = GetCashTransaction(New Order(reader.GetInt32(1)), reader.GetInt32(2), myBasics, reader.GetString(3))
                            Else
                                transaction = GetCashTransaction(Log.GetLogItem(reader.GetInt32(5)), reader.GetInt32(2), myBasics, reader.GetString(3))
                            End If

                            transactions.Add(transaction)

                            ' Reports progress after each transaction, naming the register and the
                            ' transaction's receipt number.
                            RaiseEvent StatusChanged("Generert transaksjoner for kasse " & register.registerID & " kvitteringsid " & transaction.nr)

                        End While

                        ' The loop closes a register only when the next group starts, so the last
                        ' group's transactions are attached here.
                        If transactions.Count > 0 Then register.cashtransaction = transactions.ToArray

                    End If

                End Using
            End Using

        End Using

        ' Events:
        Dim events As New Dictionary(Of Integer, List(Of SAF_T.auditfileCompanyLocationCashregisterEvent))

        RaiseEvent StatusChanged("Genererer hendelser")
        ' Reads every log entry of the year, from January 1 to December 31 at 23:59:59, across all
        ' groups.
        For Each l In Log.ReadLog(New Date(year, 1, 1), New Date(year, 12, 31, 23, 59, 59), {}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, -1, Nothing, Nothing)

            Dim b As List(Of SAF_T.auditfileCompanyLocationCashregisterEvent)
            ' Events are first grouped by days-taking group and attached to registers after the
            ' loop.
            If Not events.TryGetValue(l.DtgId, b) Then
                b = New List(Of SAF_T.auditfileCompanyLocationCashregisterEvent)
                events.Add(l.DtgId, b)
            End If

            Dim e = New SAF_T.auditfileCompanyLocationCashregisterEvent
            e.eventID = l.LogId
            e.eventType = myBasics.GetEventType(l.LogType)

            Select Case l.LogType
                Case LogTypeEnum.CashReceipt, LogTypeEnum.ManualCashReceipt, LogTypeEnum.NoPrintCashReceipt, LogTypeEnum.InvoiceAccepted
                    ' Receipts and accepted invoices link to their transaction through RefId when
                    ' it is positive.
                    If l.RefId > 0 Then e.transID = l.RefId
                Case LogTypeEnum.PackingList
                    ' Packing lists link through the delivery note number stored in the entry's
                    ' XML. A failed deserialization is ignored and leaves the fresh LogOrder in
                    ' place, whose No is then tested.
                    If l.XmlData IsNot Nothing Then
                        Dim myLogOrder As New LogOrder
                        Dim x As New System.Xml.Serialization.XmlSerializer(GetType(LogOrder))
                        Using s As New IO.StringReader(l.XmlData)
                            Try
                                myLogOrder = x.Deserialize(s)
                            Catch ex As Exception
                            End Try
                        End Using
                        ' The "DR" prefix matches the transID written by the delivery note
                        ' overload of GetCashTransaction.
                        If myLogOrder.No > 0 Then e.transID = "DR" & myLogOrder.No
                    End If
            End Select

            ' Only positive employee IDs are looked up, so an event without an employee does not
            ' register one.
            If l.EmployeeId > 0 Then e.empID = myBasics.GetEmployeeId(l.EmployeeId)
            e.eventDate = l.DateTime
            e.eventTime = l.DateTime
            ' Log text is stripped of characters that XML cannot hold before being serialized.
            e.eventText = PELLANOR.Tools.RemoveIllegalXMLCharacters(l.Info)
            If l.LogType = LogTypeEnum.Xreport OrElse l.LogType = LogTypeEnum.Zreport Then
                RaiseEvent StatusChanged("Genererer data for x/z-rapport den " & l.DateTime.ToString("g"))
                ' Builds the X or Z figures for this entry, then replaces the report's placeholder
                ' company fields with the real company ident and name.
                e.eventReport = GetXreport(l.LogId, myBasics, mySetup)
                e.eventReport.companyIdent = file.company.companyIdent
                e.eventReport.companyName = file.company.companyName
            End If

            b.Add(e)

        Next

        ' Groups that had events but no signed transactions get a register here, with the same ID
        ' format and the group's name.
        For Each p In events
            Dim pos As SAF_T.auditfileCompanyLocationCashregister
            If Not cashregisters.TryGetValue(p.Key, pos) Then
                pos = New SAF_T.auditfileCompanyLocationCashregister
                pos.registerID = mySetup.LicenceNo & "-" & p.Key
                pos.regDesc = New SelviFenGroup(p.Key).Name
                cashregisters.Add(p.Key, pos)
            End If
            pos.[event] = p.Value.ToArray
        Next

        ' The master data arrays are read only now, because the transaction and report builders
        ' above registered employees, articles, VAT codes, periods and basics in myBasics as they
        ' ran.
        file.company.location(0).cashregister = cashregisters.Values.ToArray
        file.company.vatCodeDetails = myBasics.GetVatCodes
        file.company.periods = myBasics.GetPeriods
        file.company.employees = myBasics.GetEmployees
        file.company.articles = myBasics.GetArticles
        file.company.basics = myBasics.GetBasics

        RaiseEvent StatusChanged("Lagrer rapporten til disk")

        ' The file name contains the company number digits and the creation time, so repeated
        ' exports do not collide.
        Dim fn = "SAF-T Cash Register_" & UBL.GetOnlyDigits(mySetup.CompanyNo) & "_" & createdDateTime.ToString("yyyyMMddHHmmss") & ".xml "
        Dim x1 As New System.Xml.Serialization.XmlSerializer(GetType(SAF_T.auditfile))
        ' False means an existing file of the same name is overwritten; the file is written as
        ' UTF-8.
        Using s As New IO.StreamWriter(IO.Path.Combine(path, fn), False, Text.Encoding.UTF8)
            x1.Serialize(s, file)
        End Using

    End Sub


    ''' <summary>
    ''' Builds a SAF-T transaction for a delivery note from the LogOrder XML stored on its log
    ''' entry. Its lines, VAT specification and invoice fee mirror the order overload. There is no
    ''' payment section, and the dates come from the log entry. Deserialization errors are not
    ''' caught here and propagate out of MakeFile.
    ''' </summary>
    Private Shared Function GetCashTransaction(ByVal l As Log.LogItem, ByVal nr As String, ByVal myBasics As Basics, ByVal signature As String) As SAF_T.auditfileCompanyLocationCashregisterCashtransaction

        Dim x As New LogOrder
        Dim s2 As New System.Xml.Serialization.XmlSerializer(GetType(LogOrder))
        Using s1 As New IO.StringReader(l.XmlData)
            x = s2.Deserialize(s1)
        End Using

        Dim t As New SAF_T.auditfileCompanyLocationCashregisterCashtransaction

        t.nr = nr
        ' "DR" plus the note number identifies the transaction, matching the transID set on
        ' packing-list events.
        t.transID = "DR" & x.No
        t.transType = myBasics.GetTransId(Basics.TransTypeEnum.DeliveryReceipt)
        ' The sign of the net amount only chooses D (negative) or C; the amounts are copied
        ' unchanged in both branches.
        If x.GetNetAmount < 0 Then
            t.transAmntIn = x.GetAmount
            t.transAmntEx = x.GetNetAmount
            t.amntTp = SAF_T.Debitcredittype.D
        Else
            t.transAmntIn = x.GetAmount
            t.transAmntEx = x.GetNetAmount
            t.amntTp = SAF_T.Debitcredittype.C
        End If
        t.empID = myBasics.GetEmployeeId(l.EmployeeId)
        ' Uses the customer number stored on the log entry with the same "C" prefix as the
        ' customer list.
        t.custSupID = "C" & l.CustomerNo
        ' Registers the month of the log time as a period, if not seen before, and uses its
        ' number.
        t.periodNumber = myBasics.GetPeriod(l.DateTime)
        t.transDate = l.DateTime
        t.transTime = l.DateTime
        If Not String.IsNullOrWhiteSpace(x.Reference) Then t.refID = x.Reference

        ' Order lines
        Dim lineNo As Integer = 0
        Dim lines As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLine)
        ' Line IDs run from 1 in the order the lines appear in the LogOrder.
        For Each ol In x.OrderLines

            lineNo += 1

            Dim tl As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLine
            tl.nr = nr
            tl.lineID = lineNo
            tl.lineType = myBasics.GetLineType(Basics.LineTypeEnum.Normal)
            tl.artGroupID = myBasics.GetArtGroupId(ol.GetArticle)
            tl.artID = myBasics.GetArtId(ol.GetArticle)
            If ol.NetAmount < 0 Then
                tl.qnt = ol.Count
                tl.lineAmntIn = ol.Amount
                tl.lineAmntEx = ol.NetAmount
                tl.amntTp = SAF_T.Debitcredittype.D
            Else
                tl.qnt = ol.Count
                tl.lineAmntIn = ol.Amount
                tl.lineAmntEx = ol.NetAmount
                tl.amntTp = SAF_T.Debitcredittype.C
            End If
            tl.qntSpecified = True
            tl.empID = myBasics.GetEmployeeId(ol.EmployeeId)
            tl.cashTransLineDescr = ol.Description
            ' Every line carries the log entry's time, because the stored LogOrder lines are not
            ' dated individually.
            tl.lineDate = l.DateTime
            tl.lineDateSpecified = True
            tl.lineTime = l.DateTime
            tl.lineTimeSpecified = True
            tl.vat = New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineVat
            tl.vat.vatCode = myBasics.GetVatCode(ol.VatPercentage)
            tl.vat.vatPerc = ol.VatPercentage
            tl.vat.vatPercSpecified = True
            If ol.GetVatAmount < 0 Then
                ' The VAT base is rounded to two decimals away from zero; the VAT amount is copied
                ' unrounded.
                tl.vat.vatBasAmnt = Math.Round(ol.GetVatBase, 2, MidpointRounding.AwayFromZero)
                tl.vat.vatAmnt = ol.GetVatAmount
                tl.vat.vatAmntTp = SAF_T.Debitcredittype.D
            Else
                tl.vat.vatBasAmnt = Math.Round(ol.GetVatBase, 2, MidpointRounding.AwayFromZero)
                tl.vat.vatAmnt = ol.GetVatAmount
                tl.vat.vatAmntTp = SAF_T.Debitcredittype.C
            End If
            tl.vat.vatAmntTpSpecified = True
            tl.vat.vatBasAmntSpecified = True
            ' A positive discount is exported as a discount element; a negative one becomes a
            ' NegativeDiscount raise holding the positive amount. For example, DiscountAmount
            ' -12.345 gives raiseAmnt 12.35.
            If ol.DiscountAmount > 0 Then
                tl.discount = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount}
                tl.discount(0).dscTp = myBasics.GetDiscountType(Basics.DiscountEnum.Normal)
                tl.discount(0).dscAmnt = Math.Round(ol.DiscountAmount, 2, MidpointRounding.AwayFromZero)
                tl.discount(0).empID = myBasics.GetEmployeeId(ol.EmployeeId)
            ElseIf ol.DiscountAmount < 0 Then
                tl.raise = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineRaise}
                tl.raise(0).raiseType = myBasics.GetRaiseType(Basics.RaiseTypeEnum.NegativeDiscount)
                tl.raise(0).raiseAmnt = Math.Round(-ol.DiscountAmount, 2, MidpointRounding.AwayFromZero)
                tl.raise(0).empID = myBasics.GetEmployeeId(ol.EmployeeId)
            End If

            lines.Add(tl)

        Next
        t.ctLine = lines.ToArray

        ' Vat specification
        Dim vat As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransactionVat)
        ' One VAT row per entry of the LogOrder's VAT specification, with the same D/C rule and
        ' base rounding as the lines.
        For Each v In x.GetVatSpecification
            Dim vito As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionVat
            vito.vatCode = myBasics.GetVatCode(v.Percentage)
            vito.vatPerc = v.Percentage
            vito.vatPercSpecified = True
            If v.Vat < 0 Then
                vito.vatAmnt = v.Vat
                vito.vatAmntTp = SAF_T.Debitcredittype.D
            Else
                vito.vatAmnt = v.Vat
                vito.vatAmntTp = SAF_T.Debitcredittype.C
            End If
            vito.vatAmntTpSpecified = True
            vito.vatBasAmnt = Math.Round(v.Base, 2, MidpointRounding.AwayFromZero)
            vito.vatBasAmntSpecified = True
            vat.Add(vito)
        Next
        t.vat = vat.ToArray

        If x.InvoiceFeeAmount > 0 Then
            t.raise = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionRaise}
            t.raise(0).raiseType = myBasics.GetRaiseType(Basics.RaiseTypeEnum.InvoiceFee)
            ' The invoice fee is exported including VAT. For example, a fee of 50 at 25% gives 50
            ' * 1.25 = 62.50.
            t.raise(0).raiseAmnt = Math.Round(x.InvoiceFeeAmount * (1 + x.InvoiceFeeVatPercentage / 100), 2, MidpointRounding.AwayFromZero)
            t.raise(0).empID = myBasics.GetEmployeeId(l.EmployeeId)
        End If

        t.signature = signature
        t.keyVersion = KeyVersion
        ' A delivery note always counts as exactly one delivered receipt.
        t.receiptDeliveryNum = 1

        Return t

    End Function
    ''' <summary>
    ''' Builds a SAF-T transaction for a signed order: header, lines with VAT and discounts, VAT
    ''' specification, invoice fee, and for cash orders the payment, rounding and tip details.
    ''' Receipt counts are read from the log. The nr and signature come from the Signatures row
    ''' passed in by MakeFile.
    ''' </summary>
    Private Shared Function GetCashTransaction(o As Order, ByVal nr As String, ByVal myBasics As Basics, ByVal signature As String) As SAF_T.auditfileCompanyLocationCashregisterCashtransaction

        Dim t As New SAF_T.auditfileCompanyLocationCashregisterCashtransaction

        t.nr = nr

        ' The order ID is the transaction ID, which is also what receipt events reference through
        ' RefId.
        t.transID = o.ID
        ' Cash orders with a negative net amount are exported as return receipts; all non-cash
        ' orders are exported as invoices.
        If o.OrderType = OrderType.Cash Then
            If o.NetAmount < 0 Then
                t.transType = myBasics.GetTransId(Basics.TransTypeEnum.ReturnReceipt)
            Else
                t.transType = myBasics.GetTransId(Basics.TransTypeEnum.CashReceipt)
            End If
        Else
            t.transType = myBasics.GetTransId(Basics.TransTypeEnum.Invoice)
        End If
        If o.NetAmount < 0 Then
            t.transAmntIn = o.Amount
            t.transAmntEx = o.NetAmount
            t.amntTp = SAF_T.Debitcredittype.D
        Else
            t.transAmntIn = o.Amount
            t.transAmntEx = o.NetAmount
            t.amntTp = SAF_T.Debitcredittype.C
        End If
        t.empID = myBasics.GetEmployeeId(o.Employee)
        t.custSupID = "C" & o.GetCustomer.CustomerNo
        ' InvoiceDate, or OrderDate when it is null, decides both the period and the transaction
        ' date and time.
        t.periodNumber = myBasics.GetPeriod(o.InvoiceDate.GetValueOrDefault(o.OrderDate))
        t.transDate = o.InvoiceDate.GetValueOrDefault(o.OrderDate)
        t.transTime = o.InvoiceDate.GetValueOrDefault(o.OrderDate)
        If Not String.IsNullOrWhiteSpace(o.Reference) Then t.refID = o.Reference

        ' Order lines
        Dim lineNo As Integer = 0
        Dim lines As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLine)
        ' Lines are numbered from 1 in order-line order, and each keeps its own date from
        ' OrderLineDate.
        For Each ol In o.OrderLines

            lineNo += 1

            Dim tl As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLine
            tl.nr = nr
            tl.lineID = lineNo
            tl.lineType = myBasics.GetLineType(Basics.LineTypeEnum.Normal)
            tl.artGroupID = myBasics.GetArtGroupId(ol.Article)
            tl.artID = myBasics.GetArtId(ol.Article)
            If ol.NetAmount < 0 Then
                tl.qnt = ol.Count
                tl.lineAmntIn = ol.Amount
                tl.lineAmntEx = ol.NetAmount
                tl.amntTp = SAF_T.Debitcredittype.D
            Else
                tl.qnt = ol.Count
                tl.lineAmntIn = ol.Amount
                tl.lineAmntEx = ol.NetAmount
                tl.amntTp = SAF_T.Debitcredittype.C
            End If
            tl.qntSpecified = True
            tl.empID = myBasics.GetEmployeeId(ol.Employee)
            tl.cashTransLineDescr = ol.Description
            tl.lineDate = ol.OrderLineDate
            tl.lineDateSpecified = True
            tl.lineTime = ol.OrderLineDate
            tl.lineTimeSpecified = True
            tl.vat = New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineVat
            tl.vat.vatCode = myBasics.GetVatCode(ol.VatPercentage)
            tl.vat.vatPerc = ol.VatPercentage
            tl.vat.vatPercSpecified = True
            If ol.VatAmount < 0 Then
                ' The VAT base is derived with PostingGroup.GetVatBase, as in the report VAT rows,
                ' then rounded to two decimals.
                tl.vat.vatBasAmnt = Math.Round(PostingGroup.GetVatBase(ol.NetAmount, ol.Cost, ol.VatBase), 2, MidpointRounding.AwayFromZero)
                tl.vat.vatAmnt = ol.VatAmount
                tl.vat.vatAmntTp = SAF_T.Debitcredittype.D
            Else
                tl.vat.vatBasAmnt = Math.Round(PostingGroup.GetVatBase(ol.NetAmount, ol.Cost, ol.VatBase), 2, MidpointRounding.AwayFromZero)
                tl.vat.vatAmnt = ol.VatAmount
                tl.vat.vatAmntTp = SAF_T.Debitcredittype.C
            End If
            tl.vat.vatAmntTpSpecified = True
            tl.vat.vatBasAmntSpecified = True
            ' The discount is list price times count minus the line amount. For example, price
            ' 100, count 2 and amount 180 give a discount of 20.
            If ol.Discount > 0 Then
                tl.discount = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount}
                tl.discount(0).dscTp = myBasics.GetDiscountType(Basics.DiscountEnum.Normal)
                tl.discount(0).dscAmnt = Math.Round((ol.Price * ol.Count) - ol.Amount, 2, MidpointRounding.AwayFromZero)
                tl.discount(0).empID = myBasics.GetEmployeeId(ol.Employee)
            ElseIf ol.Discount < 0 Then
                tl.raise = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionCtLineRaise}
                tl.raise(0).raiseType = myBasics.GetRaiseType(Basics.RaiseTypeEnum.NegativeDiscount)
                ' A negative discount becomes a raise of line amount minus list value. For
                ' example, price 100, count 2 and amount 230 give a raise of 30.
                tl.raise(0).raiseAmnt = Math.Round(ol.Amount - (ol.Price * ol.Count), 2, MidpointRounding.AwayFromZero)
                tl.raise(0).empID = myBasics.GetEmployeeId(ol.Employee)
            End If

            lines.Add(tl)

        Next
        t.ctLine = lines.ToArray

        ' Vat specification
        Dim vat As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransactionVat)
        ' VAT rows come from the order's own VAT specification, not from re-summing the lines
        ' above.
        For Each v In o.VatSpecification
            Dim vito As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionVat
            vito.vatCode = myBasics.GetVatCode(v.Percentage)
            vito.vatPerc = v.Percentage
            vito.vatPercSpecified = True
            If v.Vat < 0 Then
                vito.vatAmnt = v.Vat
                vito.vatAmntTp = SAF_T.Debitcredittype.D
            Else
                vito.vatAmnt = v.Vat
                vito.vatAmntTp = SAF_T.Debitcredittype.C
            End If
            vito.vatAmntTpSpecified = True
            vito.vatBasAmnt = Math.Round(v.Base, 2, MidpointRounding.AwayFromZero)
            vito.vatBasAmntSpecified = True
            vat.Add(vito)
        Next
        t.vat = vat.ToArray


        If o.InvoiceFeeAmount > 0 Then
            t.raise = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionRaise}
            t.raise(0).raiseType = myBasics.GetRaiseType(Basics.RaiseTypeEnum.InvoiceFee)
            ' Gross invoice fee: fee times (1 + VAT% / 100), rounded to two decimals.
            t.raise(0).raiseAmnt = Math.Round(o.InvoiceFeeAmount * (1 + o.InvoiceFeeVat / 100), 2, MidpointRounding.AwayFromZero)
            t.raise(0).empID = myBasics.GetEmployeeId(o.Employee)
        End If

        ' Payments
        If o.OrderType = OrderType.Cash Then

            ' The payment section is built only for cash orders. cashPayment points to the first
            ' cash-type item so that later cash payments and any unpaid remainder can be merged
            ' into it.
            Dim payment As New List(Of SAF_T.auditfileCompanyLocationCashregisterCashtransactionPayment)
            Dim cashPayment As SAF_T.auditfileCompanyLocationCashregisterCashtransactionPayment = Nothing
            ' cash ends as the order amount minus every recorded payment's full Amount, rounding
            ' entries and tips included; the remainder is treated as cash.
            Dim cash As Decimal = o.Amount
            Dim tip As Decimal = Decimal.Zero

            For Each cp In o.CashPayments

                cash -= cp.Amount
                tip += cp.Tip

                ' Rounding entries are summed into the transaction's rounding element instead of
                ' being listed as payments.
                If cp.CashPaymentType = -9 Then ' Rounding

                    If t.rounding Is Nothing Then t.rounding = New SAF_T.auditfileCompanyLocationCashregisterCashtransactionRounding
                    t.rounding.roundingAmnt += Math.Round(cp.Amount, 2, MidpointRounding.AwayFromZero)
                    t.rounding.roundingAmntSpecified = True

                Else

                    ' After the first cash payment (type -1 or -7), further cash payments are
                    ' added to that same item instead of creating new ones.
                    If (cp.CashPaymentType = -1 OrElse cp.CashPaymentType = -7) AndAlso cashPayment IsNot Nothing Then
                        cashPayment.paidAmnt += Math.Round(cp.Amount, 2, MidpointRounding.AwayFromZero)
                    Else

                        Dim paymentItem As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionPayment

                        paymentItem.paymentType = myBasics.GetPaymentType(cp.CashPaymentType, cp.Name)
                        paymentItem.empID = myBasics.GetEmployeeId(o.Employee)

                        ' A payment counts as foreign currency only when it has a currency amount
                        ' and the currency's ISO code parses as a SAF_T.Currencycode. If the parse
                        ' fails, curCodeSpecified stays False, so no currency code is serialized.
                        If cp.CurrencyAmount = 0 OrElse Not System.Enum.TryParse(Of SAF_T.Currencycode)(cp.Currency.ISO, paymentItem.curCode) Then
                            paymentItem.paidAmnt = Math.Round(cp.Amount, 2, MidpointRounding.AwayFromZero)
                        Else
                            paymentItem.paidAmnt = Math.Round(cp.CurrencyAmount, 2, MidpointRounding.AwayFromZero)
                            paymentItem.curCodeSpecified = True
                            ' The rate is currency amount divided by the local amount. For
                            ' example, Amount 1150 with CurrencyAmount 100 gives 100 / 1150 ≈
                            ' 0.08696.
                            paymentItem.exchRt = cp.CurrencyAmount / cp.Amount
                            paymentItem.exchRtSpecified = True
                        End If

                        payment.Add(paymentItem)

                        If cp.CashPaymentType = -1 OrElse cp.CashPaymentType = -7 Then cashPayment = paymentItem

                    End If

                End If

            Next

            ' The remainder is rounded before testing, so leftovers below half an øre count as
            ' zero.
            cash = Math.Round(cash, 2, MidpointRounding.AwayFromZero)
            ' As in the report aggregation, a positive remainder is always booked as cash, and a
            ' negative one only when the order is not a refund note.
            If cash > 0 OrElse (cash < 0 AndAlso Not o.RefundNote) Then

                If cashPayment Is Nothing Then ' Rounding can then create a cash minus something and registered sum created will be negative, When returning an invoice it can be cash payments that are minus

                    Dim paymentItem As New SAF_T.auditfileCompanyLocationCashregisterCashtransactionPayment

                    paymentItem.paymentType = myBasics.GetPaymentType(-1, "Kontant")
                    paymentItem.empID = myBasics.GetEmployeeId(o.Employee)
                    paymentItem.paidAmnt = Math.Round(cash, 2, MidpointRounding.AwayFromZero)
                    payment.Add(paymentItem)

                Else
                    cashPayment.paidAmnt += Math.Round(cash, 2, MidpointRounding.AwayFromZero)
                End If

            End If

            ' Tips from all payments are summed and rounded; only a positive total produces a Tip
            ' raise.
            tip = Math.Round(tip, 2, MidpointRounding.AwayFromZero)
            If tip > 0 Then
                t.raise = {New SAF_T.auditfileCompanyLocationCashregisterCashtransactionRaise}
                t.raise(0).raiseType = myBasics.GetRaiseType(Basics.RaiseTypeEnum.Tip)
                t.raise(0).raiseAmnt = tip
                t.raise(0).empID = myBasics.GetEmployeeId(o.Employee)
            End If
            t.payment = payment.ToArray

        End If

        t.signature = signature
        t.keyVersion = KeyVersion
        ' Receipt and copy counts apply to cash orders only. Copies are the ReprintCashReceipt log
        ' entries for this order, and proforma receipts are its OrderCanceled entries.
        If o.OrderType = OrderType.Cash Then
            t.receiptNum = 1
            t.receiptCopyNum = Log.ReadLog(Nothing, Nothing, {LogTypeEnum.ReprintCashReceipt}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count
            t.receiptProformaNum = Log.ReadLog(Nothing, Nothing, {LogTypeEnum.OrderCanceled}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count
        End If
        ' The delivery receipt count is the number of OrderCreated log entries for the order and
        ' is set for every order type.
        t.receiptDeliveryNum = Log.ReadLog(Nothing, Nothing, {LogTypeEnum.OrderCreated}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count

        Return t

    End Function

End Class
