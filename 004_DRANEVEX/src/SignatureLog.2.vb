' Builds and stores a chain of RSA signatures for cash receipts, invoices and log-based delivery
' receipts, and writes a yearly cash-register audit XML file from them. Both GenerateSignature
' overloads read the newest Signatures row of a register group. Each joins that row's signature
' with the new date, time, receipt number and amounts, signs the text and inserts a new row, so
' every row depends on the one before it. MakeFile reads the year's Signatures rows and turns each
' into a cash transaction through GetCashTransaction, adds log events and uses GetXreport for X
' and Z reports. All of these register codes in one shared Basics instance, whose collected master
' data is written last.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports PELLANOR
Imports MobilePayment
Imports DRANEVEX.SAF_T

''' <summary>
''' Holds only shared members plus nested types, so the RSA provider and key version are shared by
''' every caller in the process.
''' </summary>
Public Class SignatureLog

    ''' <summary>
    ''' Written both into each new Signatures row and into every exported cash transaction. The
    ''' export uses this constant rather than reading the KeyVersion column back, so it must
    ''' describe the key loaded into Rsa.
    ''' </summary>
    Private Shared ReadOnly KeyVersion As String = "3.1"
    ''' <summary>
    ''' Created once, the first time the class is used, and used by both GenerateSignature
    ''' overloads. If this initializer throws, .NET reports a type initialization failure on every
    ''' later use of SignatureLog, not only on signing.
    ''' </summary>
    Shared Rsa As RSACryptoServiceProvider = CryptoTools.CreateRsaProviderFromPrivateKey("<RSA_PRIVATE_KEY>")

    ''' <summary>
    ''' Signs one order and inserts its Signatures row. Cash orders take the next number in the
    ''' group's cash-receipt sequence, and all other order types use their InvoiceNo. Any exception,
    ''' from the connection, the reader, signing or the insert, is caught and turned into False, so
    ''' callers must check the result to know whether a row was written.
    ''' </summary>
    Public Shared Function GenerateSignature(o As Order) As Boolean

        Try
            Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
                ' One chain per SelviFenGroup. The newest row of any type, ordered by
                ' SignatureId, is the predecessor, so cash receipts, invoices and delivery
                ' receipts share one chain.
                Using q = New SqlClient.SqlCommand("select top 1 Signature, ReceiptNo, SignatureType from Signatures where SelviFenGroupId=@SelvifenGroupId order by SignatureId desc", c)
                    c.Open()
                    ' Starting values for a group with no Signatures rows yet: the signed text
                    ' then begins with "0;", and the first cash receipt gets number 0 + 1 = 1.
                    Dim prevSign As String = "0"
                    Dim prevReceiptNo As Integer = 0

                    ' An enum local starts at 0, which is CashReceipt. When no row exists, the
                    ' cash branch below therefore takes the quick path and uses prevReceiptNo + 1.
                    Dim lastSignatureType As Basics.TransTypeEnum

                    q.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = o.SelviFenGroup.IsNullIDDB(0)

                    ' SingleRow fits the query, which asks only for the top row ordered by
                    ' SignatureId descending. At most one row is read, and it is the chain
                    ' predecessor.
                    Using dr = q.ExecuteReader(CommandBehavior.SingleRow)
                        If dr.Read Then
                            prevSign = dr.GetString(0)
                            prevReceiptNo = dr.GetInt32(1)
                            ' Rows with no SignatureType count as cash receipts, so their
                            ' ReceiptNo continues the cash sequence directly.
                            If dr.IsDBNull(2) Then
                                lastSignatureType = Basics.TransTypeEnum.CashReceipt
                            Else
                                ' Assigns an Int32 straight to the enum, which compiles only
                                ' because implicit conversions are allowed in this project. The
                                ' stored numbers must stay equal to the TransTypeEnum values.
                                lastSignatureType = dr.GetInt32(2)
                            End If
                        End If
                    End Using

                    Dim ReceiptNo As Integer

                    If o.OrderType = OrderType.Cash Then
                        ' The command is reused for every statement, so parameters accumulate.
                        ' SignatureType is added here so the lookup in the Else branch can use it.
                        ' It stays on the command, together with SelviFenGroupId, for the insert
                        ' below.
                        q.Parameters.AddWithValue("SignatureType", Basics.TransTypeEnum.CashReceipt)
                        ' When the predecessor is itself a cash receipt, its ReceiptNo is already
                        ' the latest cash number and no second query is needed. For example, a
                        ' previous row with ReceiptNo 41 gives 42.
                        If lastSignatureType = 0 Then
                            ReceiptNo = prevReceiptNo + 1
                        Else
                            ' Otherwise the predecessor is an invoice or delivery receipt, whose
                            ' number belongs to another sequence, so the newest cash-type row is
                            ' looked up instead. For example, a newest row that is invoice 1007
                            ' and a newest cash row of 41 give 42. isnull turns "no cash row yet"
                            ' into 0, so the first cash receipt is 1.
                            q.CommandText = "select isnull((Select top 1 ReceiptNo from Signatures where SelviFenGroupId=@SelvifenGroupId and SignatureType=@SignatureType order by SignatureId desc),0)"
                            ' ExecuteScalar returns Object. The + 1 relies on late-bound
                            ' conversion, which works because isnull always yields a number here.
                            ReceiptNo = q.ExecuteScalar + 1
                        End If
                    Else
                        ' Every non-cash order is signed as an Invoice and numbered by its own
                        ' InvoiceNo. This branch never advances the cash-receipt counter.
                        ReceiptNo = o.InvoiceNo
                        q.Parameters.AddWithValue("SignatureType", Basics.TransTypeEnum.Invoice)
                    End If

                    ' The signed text is previous signature;yyyy-MM-dd;HH:mm:ss;receipt
                    ' number;gross;net. The date and time come from InvoiceDate, or from OrderDate
                    ' when InvoiceDate is empty. The escaped colons keep the culture's time
                    ' separator out. The amounts use the invariant culture with two decimals, so
                    ' 125.5 and 100.4 become "125.50" and "100.40". For receipt 7 the tail reads
                    ' ";7;125.50;100.40".
                    Dim s As String = prevSign & ";" & o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("yyyy-MM-dd") & ";" & o.InvoiceDate.GetValueOrDefault(o.OrderDate).ToString("HH\:mm\:ss") & ";" & ReceiptNo.ToString() & ";" & o.Amount.ToString("F2", Globalization.CultureInfo.InvariantCulture) & ";" & o.NetAmount.ToString("F2", Globalization.CultureInfo.InvariantCulture)
                    ' Every character in the text is ASCII (Base64 from the previous signature,
                    ' digits, '-', ':', ';', '.'), so ASCII encoding loses nothing. The text is
                    ' hashed with SHA-1 and signed with the shared key. The Base64 result is
                    ' stored and becomes the first field of the next row's signed text, which is
                    ' what links the chain.
                    Dim sign As String = Convert.ToBase64String(Rsa.SignData(Text.Encoding.ASCII.GetBytes(s), New SHA1CryptoServiceProvider))

                    ' Runs on the same command, so the group and SignatureType parameters added
                    ' earlier are still bound. Only the four new parameters are added. LogId stays
                    ' NULL for order-based rows, and GetReceiptNo looks these rows up by OrderId.
                    q.CommandText = "Insert into Signatures (SelviFenGroupId, OrderId, ReceiptNo, Signature, KeyVersion, SignatureType) values (@SelvifenGroupId, @OrderId, @ReceiptNo, @Signature, @KeyVersion, @SignatureType)"
                    q.Parameters.Add("OrderId", SqlDbType.Int).Value = o.ID
                    q.Parameters.Add("ReceiptNo", SqlDbType.Int).Value = ReceiptNo
                    q.Parameters.Add("Signature", SqlDbType.VarChar).Value = sign
                    q.Parameters.Add("KeyVersion", SqlDbType.VarChar).Value = KeyVersion
                    q.ExecuteNonQuery()
                    ' Returning from inside both Using blocks still disposes the command and
                    ' closes the connection.
                    Return True
                End Using
            End Using

        Catch ex As Exception
            ' The exception is dropped without logging. False is the caller's only signal that no
            ' signature exists for this order.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' An immutable pair of running totals. Credit holds the sum of negative amounts, so Total adds
    ''' the two to get the net figure: Sales 1000 and Credit -150 give Total 850.
    ''' </summary>
    Public Class GrandTotal
        Private _Sales As Decimal
        Private _Credit As Decimal

        Sub New(sales As Decimal, credit As Decimal)
            Me._Sales = sales
            Me._Credit = credit
        End Sub

        Public ReadOnly Property Sales As Decimal
            Get
                Return Me._Sales
            End Get
        End Property

        Public ReadOnly Property Credit As Decimal
            Get
                Return Me._Credit
            End Get
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                Return Me.Sales + Me.Credit
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A per-export registry of master data. Each Get... method creates a record the first time a
    ''' key is asked for and returns the same id afterwards. The plural getters return everything
    ''' registered so far, so MakeFile must read them only after all transactions and events have
    ''' been built.
    ''' </summary>
    Private Class Basics
        Enum DiscountEnum
            Normal = 0
        End Enum

        Enum LineTypeEnum
            Normal = 0
            Retur = 1
        End Enum

        Enum RaiseTypeEnum
            NegativeDiscount = 0
            Tip = 1
            InvoiceFee = 2
        End Enum

        ''' <summary>
        ''' These numbers are stored in Signatures.SignatureType and compared with it in queries.
        ''' Changing them would misread existing rows and break the cash-receipt sequence lookup in
        ''' GenerateSignature.
        ''' </summary>
        Enum TransTypeEnum
            CashReceipt = 0
            Invoice = 1
            DeliveryReceipt = 2
            ReturnReceipt = 3
        End Enum

        ''' <summary>
        ''' Caches of exported records keyed by database id, or by rounded VAT percentage for Vats.
        ''' Each key is added once, and repeated lookups return the first record.
        ''' </summary>
        Private Employees As New Generic.Dictionary(Of Integer, auditfileCompanyEmployee)
        Private Articles As New Generic.Dictionary(Of Integer, auditfileCompanyArticle)
        ''' <summary>
        ''' Outer key is the two-digit basic type number (4, 5, 8, 10, 11, 12, 13); the inner
        ''' dictionary holds that type's records keyed by their id.
        ''' </summary>
        Private BasicGroups As New Generic.Dictionary(Of Integer, Generic.Dictionary(Of Integer, auditfileCompanyBasic))
        Private Vats As New Generic.Dictionary(Of Integer, auditfileCompanyVatCodeDetail)
        Private Periods As New Generic.Dictionary(Of Integer, auditfileCompanyPeriod)

        ''' <summary>
        ''' Period numbers are handed out in the order months are first seen, not in calendar order.
        ''' The key is year * 100 + month, so month 3 of year Y is Y*100+3. If that month is
        ''' requested before any other, it becomes period 1.
        ''' </summary>
        Public Function GetPeriod(value As DateTime) As Integer
            Dim period As auditfileCompanyPeriod
            If Periods.TryGetValue(value.Year * 100 + value.Month, period) Then
                Return period.periodNumber
            Else
                period = New auditfileCompanyPeriod
                period.periodNumber = Periods.Count + 1
                ' The month name comes from the current thread culture, so the description depends
                ' on the machine that runs the export.
                period.periodDesc = value.ToString("MMMM")
                period.startDatePeriod = New DateTime(value.Year, value.Month, 1)
                period.startDatePeriodSpecified = True
                period.startTimePeriod = period.startDatePeriod
                period.startTimePeriodSpecified = True
                period.endDatePeriod = New DateTime(value.Year, value.Month, DateTime.DaysInMonth(value.Year, value.Month))
                period.endDatePeriodSpecified = True
                ' The end time is midnight after the last day minus one second, which is the last
                ' second of the month. The end date stays at midnight of the last day.
                period.endTimePeriod = period.endDatePeriod.AddDays(1).AddSeconds(-1)
                period.endTimePeriodSpecified = True
                Periods.Add(value.Year * 100 + value.Month, period)
                Return period.periodNumber
            End If
        End Function

        Public Function GetPeriods() As auditfileCompanyPeriod()
            Return Periods.Values.ToArray
        End Function

        ''' <summary>
        ''' The cache key is Convert.ToInt32 of the percentage, which rounds to the nearest even
        ''' number on a tie. So 12.5 shares key 12 with 11.6 to 12.4, and the first caller's
        ''' percentage decides the code for the whole key.
        ''' </summary>
        Public Function GetVatCode(percentage As Decimal) As String
            If Vats.ContainsKey(Convert.ToInt32(percentage)) Then
                Return Vats(Convert.ToInt32(percentage)).vatCode
            Else
                Dim vat As auditfileCompanyVatCodeDetail = New auditfileCompanyVatCodeDetail
                ' Select Case takes the first range that matches. A rate of exactly 13 therefore
                ' lands in the 1 To 13 band, and only values above 13 up to 20 reach the middle
                ' band.
                Select Case percentage
                    Case 0
                        vat.vatDesc = "Fri"
                        vat.standardVatCode = 5
                        vat.vatCode = 5
                    Case 1 To 13
                        vat.vatDesc = "Lav sats"
                        vat.standardVatCode = 33
                        vat.vatCode = 33
                    Case 13 To 20
                        vat.vatDesc = "Middels sats"
                        vat.standardVatCode = 31
                        vat.vatCode = 31
                    Case Is > 20
                        vat.vatDesc = "Høy sats"
                        vat.standardVatCode = 3
                        vat.vatCode = 3
                End Select
                ' Uses the earliest date the type can hold, because no real entry date is known.
                vat.dateOfEntry = New Date(1, 1, 1)

                Vats.Add(Convert.ToInt32(percentage), vat)
                Return vat.vatCode
            End If
        End Function

        Public Function GetVatCodes() As auditfileCompanyVatCodeDetail()
            Return Vats.Values.ToArray
        End Function

        ''' <summary>
        ''' Registers an employee already loaded by the caller. The entry date is the employee's
        ''' first order, or the earliest possible date when there is none. The surname falls back
        ''' from FullName to Name when FullName is blank.
        ''' </summary>
        Public Function GetEmployeeId(e As Employee) As String
            If Employees.ContainsKey(e.ID) Then
                Return Employees(e.ID).empID
            Else
                Dim emp As auditfileCompanyEmployee = New auditfileCompanyEmployee
                emp.empID = e.ID


                Dim d As Date? = e.FirstOrder()
                If d.HasValue = True Then
                    emp.dateOfEntry = d.Value
                    emp.timeOfEntry = d.Value
                Else
                    emp.dateOfEntry = New Date(1, 1, 1)
                    emp.timeOfEntry = New DateTime(1, 1, 1, 0, 0, 0)
                End If


                If String.IsNullOrWhiteSpace(e.FullName) Then
                    emp.surName = e.Name
                Else
                    emp.surName = e.FullName
                End If

                Employees.Add(e.ID, emp)
                Return emp.empID
            End If
        End Function

        ''' <summary>
        ''' Same record shape as the Employee overload and the same cache. The Employee is only
        ''' built from its id on a cache miss, so later calls with that id cost nothing.
        ''' </summary>
        Public Function GetEmployeeId(id As Integer) As String
            If Employees.ContainsKey(id) Then
                Return Employees(id).empID
            Else
                Dim e As New Employee(id)
                Dim emp As auditfileCompanyEmployee = New auditfileCompanyEmployee
                emp.empID = e.ID


                Dim d As Date? = e.FirstOrder()
                If d.HasValue = True Then
                    emp.dateOfEntry = d.Value
                    emp.timeOfEntry = d.Value
                Else
                    emp.dateOfEntry = New Date(1, 1, 1)
                    emp.timeOfEntry = New DateTime(1, 1, 1, 0, 0, 0)
                End If


                If String.IsNullOrWhiteSpace(e.FullName) Then
                    emp.surName = e.Name
                Else
                    emp.surName = e.FullName
                End If

                Employees.Add(e.ID, emp)
                Return emp.empID
            End If
        End Function

        Public Function GetEmployees() As auditfileCompanyEmployee()
            Return Employees.Values.ToArray
        End Function

        ''' <summary>
        ''' Registering an article also registers its posting group as a type 04 basic through
        ''' GetArtGroupId, so every exported article has a matching group entry.
        ''' </summary>
        Public Function GetArtId(value As Article) As String
            If Articles.ContainsKey(value.ID) Then
                Return Articles(value.ID).artID
            Else
                Dim art As auditfileCompanyArticle = New auditfileCompanyArticle
                art.artID = value.ID
                art.dateOfEntry = New Date(1, 1, 1)
                ' Uses the group id returned by GetArtGroupId. The first article seen for a
                ' posting group fixes that group's description.
                art.artGroupID = GetArtGroupId(value)
                art.artDesc = value.Name
                Articles.Add(value.ID, art)
                Return art.artID
            End If
        End Function

        Public Function GetArticles() As auditfileCompanyArticle()
            Return Articles.Values.ToArray
        End Function

        ''' <summary>
        ''' Raise types form basic type 10 with the enum's number as basicID. Tip gets the
        ''' predefined id "10001"; NegativeDiscount and InvoiceFee both get "10999".
        ''' </summary>
        Public Function GetRaiseType(value As RaiseTypeEnum) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(10, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(10, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "10"
                basic.basicID = value
                If value = RaiseTypeEnum.Tip Then
                    basic.predefinedBasicID = "10001"
                Else
                    basic.predefinedBasicID = "10999"
                End If

                basic.basicDesc = value.ToString
                b.Add(value, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Discount types form basic type 08 and carry no predefined id. Only DiscountEnum.Normal
        ''' is used in this class.
        ''' </summary>
        Public Function GetDiscountType(value As DiscountEnum) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(8, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(8, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "08"
                basic.basicID = value
                basic.basicDesc = value.ToString
                b.Add(value, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Transaction types form basic type 11. Invoice and DeliveryReceipt share predefined id
        ''' "11002" but keep distinct basicIDs 1 and 2. Case Else covers numbers outside the four
        ''' named members.
        ''' </summary>
        Public Function GetTransId(value As TransTypeEnum) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(11, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(11, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "11"
                basic.basicID = value
                Select Case value
                    Case TransTypeEnum.CashReceipt
                        basic.predefinedBasicID = "11001"

                    Case TransTypeEnum.Invoice
                        basic.predefinedBasicID = "11002"

                    Case TransTypeEnum.DeliveryReceipt
                        basic.predefinedBasicID = "11002"

                    Case TransTypeEnum.ReturnReceipt
                        basic.predefinedBasicID = "11006"

                    Case Else
                        basic.predefinedBasicID = "11999"
                End Select
                basic.basicDesc = value.ToString
                b.Add(value, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Line types form basic type 05 and carry no predefined id. Both GetCashTransaction
        ''' overloads request only Normal.
        ''' </summary>
        Public Function GetLineType(value As LineTypeEnum) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(5, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(5, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "05"
                basic.basicID = value
                basic.basicDesc = value.ToString
                b.Add(value, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Article groups are keyed by posting group ID inside basic type 04. The posting group's
        ''' own predefined id is used when present, otherwise "04003". Name and predefined id are
        ''' taken from the first article seen for that group.
        ''' </summary>
        Public Function GetArtGroupId(value As Article) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(4, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(4, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value.PostingGroup.ID, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "04"
                basic.basicID = value.PostingGroup.ID
                basic.predefinedBasicID = value.PostingGroup.PredefinedBasicID
                If String.IsNullOrWhiteSpace(basic.predefinedBasicID) Then
                    basic.predefinedBasicID = "04003" 'Plattformmat
                End If
                basic.basicDesc = value.PostingGroup.Name
                b.Add(value.PostingGroup.ID, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Placeholder group for reports that have no article-group rows. It shares key 0 with
        ''' GetArtGroupId, so whichever registers key 0 first decides what both return for it.
        ''' </summary>
        Public Function GetEmptyArtGroupId() As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(4, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(4, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(0, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "04"
                basic.basicID = "04999"
                basic.basicDesc = "Ingen verdi"
                b.Add(0, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Payment types form basic type 12, keyed by the raw payment type number. Every
        ''' non-negative number maps to "12002", a few negative numbers to specific ids, and the
        ''' rest to "12999". The name is only used on first registration, so the first caller's text
        ''' becomes the description.
        ''' </summary>
        Public Function GetPaymentType(cashPaymentType As Integer, name As String) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(12, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(12, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(cashPaymentType, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "12"
                basic.basicID = cashPaymentType
                Select Case cashPaymentType
                    Case Is >= 0
                        basic.predefinedBasicID = "12002"

                    Case -1, -7
                        basic.predefinedBasicID = "12001"

                    Case -3
                        basic.predefinedBasicID = "12005"

                    Case -4
                        basic.predefinedBasicID = "12009"

                    Case -2
                        basic.predefinedBasicID = "12010"

                    Case -13
                        basic.predefinedBasicID = "12011"

                    Case Else
                        basic.predefinedBasicID = "12999"
                End Select
                basic.basicDesc = name
                b.Add(cashPaymentType, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Event types form basic type 13, keyed by log type number. CashDrawerOpened and
        ''' CashDrawerOpenedByKey share "13005", and DepositReceipt and InvoiceAccepted share
        ''' "13018". Any log type not listed gets "13999".
        ''' </summary>
        Public Function GetEventType(value As LogTypeEnum) As String
            Dim b As Generic.Dictionary(Of Integer, auditfileCompanyBasic)
            If Not Me.BasicGroups.TryGetValue(13, b) Then
                b = New Generic.Dictionary(Of Integer, auditfileCompanyBasic)
                Me.BasicGroups.Add(13, b)
            End If

            Dim basic As auditfileCompanyBasic
            If Not b.TryGetValue(value, basic) Then
                basic = New auditfileCompanyBasic
                basic.basicType = "13"
                basic.basicID = value
                Select Case value
                    Case LogTypeEnum.Xreport
                        basic.predefinedBasicID = "13008"

                    Case LogTypeEnum.Zreport
                        basic.predefinedBasicID = "13009"

                    Case LogTypeEnum.TemporaryCashReceipt
                        basic.predefinedBasicID = "13015"

                    Case LogTypeEnum.ProgramUpdated
                        basic.predefinedBasicID = "13007"

                    Case LogTypeEnum.PriceQuery
                        basic.predefinedBasicID = "13022"

                    Case LogTypeEnum.PackingList
                        basic.predefinedBasicID = "13016"

                    Case LogTypeEnum.ManualCashReceipt
                        basic.predefinedBasicID = "13014"

                    Case LogTypeEnum.Logout
                        basic.predefinedBasicID = "13002"

                    Case LogTypeEnum.Login
                        basic.predefinedBasicID = "13001"

                    Case LogTypeEnum.DepositReceipt
                        basic.predefinedBasicID = "13018"

                    Case LogTypeEnum.CashWithdrawal
                        basic.predefinedBasicID = "13019"

                    Case LogTypeEnum.CashReceipt
                        basic.predefinedBasicID = "13012"

                    Case LogTypeEnum.NoPrintCashReceipt
                        basic.predefinedBasicID = "13030"

                    Case LogTypeEnum.CashDrawerOpenedByKey
                        basic.predefinedBasicID = "13005"

                    Case LogTypeEnum.CashDrawerOpened
                        basic.predefinedBasicID = "13005"

                    Case LogTypeEnum.ArticleChanged
                        basic.predefinedBasicID = "13021"

                    Case LogTypeEnum.InvoiceAccepted 'Benyttes til innbetaling pr vipps hittil
                        basic.predefinedBasicID = "13018"

                    Case Else
                        basic.predefinedBasicID = "13999"
                End Select
                basic.basicDesc = value.ToString
                b.Add(value, basic)
            End If

            Return basic.basicID
        End Function

        ''' <summary>
        ''' Flattens every basic type group into one array for the file. It includes only what
        ''' earlier calls registered.
        ''' </summary>
        Public Function GetBasics() As auditfileCompanyBasic()
            Dim l As New List(Of auditfileCompanyBasic)

            For Each g In Me.BasicGroups.Values
                l.AddRange(g.Values)
            Next

            Return l.ToArray
        End Function
    End Class

    ''' <summary>
    ''' Returns an empty report when the log item is missing or is neither an X nor a Z report. A Z
    ''' report takes its orders and opening balance from the SelviFen record its RefId points to,
    ''' and an X report queries cash orders directly. Both start from the previous Z report, or
    ''' failing that from the first log item after the last SelviFen time.
    ''' </summary>
    Private Shared Function GetXreport(logId As Integer, basics As Basics, setup As DRANEVEX.Setup) As auditfileCompanyLocationCashregisterEventEventReport
        Dim l As Log.LogItem = Log.GetLogItem(logId)
        If l Is Nothing Then
            Return New auditfileCompanyLocationCashregisterEventEventReport
        Else
            Dim r As auditfileCompanyLocationCashregisterEventEventReport
            If l.LogType = LogTypeEnum.Zreport Then
                Dim dt As New SelviFen(l.RefId)
                Dim pl As Log.LogItem = Log.GetLastZreport(logId, l.DtgId) 'Inkludert forrige Z-rapport
                ' One of the two lookups must find an item. Otherwise pl.LogId below throws a
                ' NullReferenceException, which is not caught here and stops MakeFile.
                If pl Is Nothing Then
                    pl = Log.GetFirstLogAfter(SelviFen.GetLastSelviFenDateTime(l.DateTime, l.RefId, l.DtgId))
                End If

                ' The range of log ids runs from the previous Z report, which is itself included,
                ' up to this report. All correction counts in the overload below use that range.
                r = GetXreport(dt.Orders, dt.Balance, pl.LogId, logId, l.DtgId, basics, setup)
                r.reportID = dt.CashSpecificationNo
                r.reportType = auditfileCompanyLocationCashregisterEventEventReportReportType.Zreport
            ElseIf l.LogType = LogTypeEnum.Xreport Then
                Dim pl As Log.LogItem = Log.GetLastZreport(logId, l.DtgId) 'Inkludert forrige Z-rapport
                If pl Is Nothing Then
                    pl = Log.GetFirstLogAfter(SelviFen.GetLastSelviFenDateTime(l.DateTime, l.RefId, l.DtgId))
                End If

                ' Selects cash orders (OrderType=1) of the same group whose InvoiceDate lies
                ' between the previous Z report and this X report, inclusive at both ends. The
                ' dates use the sortable "s" format so the text comparison in SQL works regardless
                ' of culture. The X report's log amount serves as the opening float.
                r = GetXreport(New SmartList(Of Order)("OrderType=1 and InvoiceDate>='" & pl.DateTime.ToString("s") & "' and InvoiceDate<='" & l.DateTime.ToString("s") & "' and SelviFenGroupId=" & l.DtgId), l.Amount, pl.LogId, logId, l.DtgId, basics, setup)
                r.reportID = "N/A"
                r.reportType = auditfileCompanyLocationCashregisterEventEventReportReportType.Xreport
            Else
                Return New auditfileCompanyLocationCashregisterEventEventReport
            End If

            ' Placeholders only; MakeFile overwrites both with the real company values after this
            ' returns.
            r.companyIdent = "Not filled out"
            r.companyName = "Not filled out"
            r.reportDate = l.DateTime
            r.reportTime = l.DateTime

            ' Built the same way as the register ids in MakeFile, so the report names the register
            ' it belongs to.
            r.registerID = setup.LicenceNo & "-" & l.DtgId
            Return r
        End If
    End Function

    ''' <summary>
    ''' Folds a set of orders into one X/Z report. Order lines become article-group, employee and
    ''' VAT totals. Payments become payment-type, employee and tip totals. Log items between fromId
    ''' and toId supply the counts of copies, cancellations, drawer openings, discounts, price
    ''' queries and corrections. The grand totals come from GetGrandTotal, cut off at the last
    ''' invoice date seen.
    ''' </summary>
    Private Shared Function GetXreport(orders As SmartList(Of Order), balance As Decimal, fromId As Integer, toId As Integer, dtgId As Integer, basics As Basics, setup As DRANEVEX.Setup) As auditfileCompanyLocationCashregisterEventEventReport
        Dim r As New auditfileCompanyLocationCashregisterEventEventReport
        r.reportTotalCashSales = New auditfileCompanyLocationCashregisterEventEventReportReportTotalCashSales
        ' Each list of decimals is one counted item per element: Count gives the number reported
        ' and Sum the amount. For cash-type payments the first element is added to instead of
        ' appending, so they count as one payment.
        Dim empTotals As New Generic.Dictionary(Of String, Generic.Dictionary(Of String, Generic.List(Of Decimal)))
        Dim totals As New Generic.Dictionary(Of String, Generic.List(Of Decimal))
        ' The inner dictionary is keyed by order id, so an article group counts once per order
        ' however many lines it has. Two lines of 30 and 20 in one order give one entry of 50 and
        ' a count of 1.
        Dim artGroupTotals As New Generic.Dictionary(Of String, Generic.Dictionary(Of Integer, Decimal))
        Dim empArtGroupTotals As New Generic.Dictionary(Of String, Generic.Dictionary(Of String, Generic.Dictionary(Of Integer, Decimal)))
        Dim payInTotals As New Generic.List(Of Decimal)
        Dim payOutTotals As New Generic.List(Of Decimal)
        Dim tipTotals As New Generic.List(Of Decimal)
        Dim returnTotals As New Generic.List(Of Decimal)

        ' Keyed by VAT percentage and kept sorted. Key -1 collects all contribution-based lines,
        ' and key 0 collects the part of each line's net amount that lies outside its VAT base.
        Dim vatTotalBasics As New Generic.SortedList(Of Decimal, VatSpecification)

        ' Nothing here is the earliest date, so any invoice date replaces it. If it is still
        ' Nothing after the loop, no orders were seen and the cut-off below uses the report's own
        ' log time.
        Dim lastInvoiceDate As Date = Nothing
        For Each o As Order In orders
            If o.InvoiceDate > lastInvoiceDate Then
                lastInvoiceDate = o.InvoiceDate
            End If

            For Each l As OrderLine In o.OrderLines
                ' Prepayment article lines are kept out of sales and article groups. A negative
                ' count makes them a pay-out and any other count a pay-in. Among ordinary lines, a
                ' negative count also records the line amount as a return.
                If l.Article.ID <> setup.PrePaymentArticleID Then
                    If l.Count < 0 Then
                        returnTotals.Add(l.Amount)
                    End If

                    Dim artGroupOrderTotals As Generic.Dictionary(Of Integer, Decimal)
                    ' GetArtGroupId registers the group in basics as a side effect, so the group
                    ' id used here also appears in the file's basics.
                    If artGroupTotals.TryGetValue(basics.GetArtGroupId(l.Article), artGroupOrderTotals) Then
                        If artGroupOrderTotals.ContainsKey(o.ID) Then
                            artGroupOrderTotals(o.ID) += l.Amount 'Here to prevent duplicates
                        Else
                            artGroupOrderTotals.Add(o.ID, l.Amount)
                        End If
                    Else
                        artGroupOrderTotals = New Generic.Dictionary(Of Integer, Decimal)
                        artGroupOrderTotals.Add(o.ID, l.Amount)
                        artGroupTotals.Add(basics.GetArtGroupId(l.Article), artGroupOrderTotals)
                    End If

                    Dim empArtGroupOrderTotals As Generic.Dictionary(Of String, Generic.Dictionary(Of Integer, Decimal))
                    ' Employee-by-group totals use the line's employee, while the payment totals
                    ' further down use the order's employee.
                    If empArtGroupTotals.TryGetValue(basics.GetEmployeeId(l.Employee), empArtGroupOrderTotals) Then
                        If empArtGroupOrderTotals.TryGetValue(basics.GetArtGroupId(l.Article), artGroupOrderTotals) Then
                            If artGroupOrderTotals.ContainsKey(o.ID) Then
                                artGroupOrderTotals(o.ID) += l.Amount 'Here to prevent duplicates
                            Else
                                artGroupOrderTotals.Add(o.ID, l.Amount)
                            End If
                        Else
                            artGroupOrderTotals = New Generic.Dictionary(Of Integer, Decimal)
                            artGroupOrderTotals.Add(o.ID, l.Amount)
                            empArtGroupOrderTotals.Add(basics.GetArtGroupId(l.Article), artGroupOrderTotals)
                        End If
                    Else
                        empArtGroupOrderTotals = New Generic.Dictionary(Of String, Generic.Dictionary(Of Integer, Decimal))
                        artGroupOrderTotals = New Generic.Dictionary(Of Integer, Decimal)
                        artGroupOrderTotals.Add(o.ID, l.Amount)
                        empArtGroupOrderTotals.Add(basics.GetArtGroupId(l.Article), artGroupOrderTotals)
                        empArtGroupTotals.Add(basics.GetEmployeeId(l.Employee), empArtGroupOrderTotals)
                    End If
                Else
                    If l.Count < 0 Then
                        payOutTotals.Add(l.Amount)
                    Else
                        payInTotals.Add(l.Amount)
                    End If
                End If

                ' GetVatBase decides from the line's VatBase setting how much of the net amount is
                ' taxable. The rest is reported at 0% below.
                Dim lineVatBase As Decimal = PostingGroup.GetVatBase(l.NetAmount, l.Cost, l.VatBase)
                ' All contribution-based lines share key -1 whatever their rate. The first such
                ' line fixes the percentage stored in the specification, and the type is
                ' NotDecuctable.
                If l.VatBase = VatBase.Contribution Then
                    If vatTotalBasics.ContainsKey(-1) Then
                        vatTotalBasics(-1).Base += lineVatBase
                        vatTotalBasics(-1).Vat += l.VatAmount
                        vatTotalBasics(-1).Net += l.NetAmount
                    Else
                        vatTotalBasics(-1) = New VatSpecification(l.VatPercentage, lineVatBase, l.VatAmount, VatTypeEnum.NotDecuctable, l.NetAmount)
                    End If
                Else
                    ' Net 100 with a VAT base of 80 at 25% adds base 80 and the line VAT under key
                    ' 25, then base 20 under key 0 in the step below. A zero base adds nothing
                    ' under the rate key.
                    If lineVatBase <> 0 Then
                        If vatTotalBasics.ContainsKey(l.VatPercentage) Then
                            vatTotalBasics(l.VatPercentage).Base += lineVatBase
                            vatTotalBasics(l.VatPercentage).Vat += l.VatAmount
                            vatTotalBasics(l.VatPercentage).Net += l.NetAmount
                        Else
                            vatTotalBasics(l.VatPercentage) = New VatSpecification(l.VatPercentage, lineVatBase, l.VatAmount, VatTypeEnum.Normal, l.NetAmount)
                        End If
                    End If

                    If l.NetAmount <> lineVatBase Then
                        If vatTotalBasics.ContainsKey(0) Then
                            vatTotalBasics(0).Base += l.NetAmount - lineVatBase
                            vatTotalBasics(0).Net += l.NetAmount - lineVatBase
                        Else
                            vatTotalBasics(0) = New VatSpecification(0, l.NetAmount - lineVatBase, 0, VatTypeEnum.Normal, l.NetAmount - lineVatBase)
                        End If
                    End If
                End If
            Next

            ' The invoice fee is added under its own VAT rate, with VAT computed as fee * rate /
            ' 100. A fee of 50 at 25 adds base 50 and VAT 12.5.
            If o.InvoiceFeeAmount <> 0 Then
                If vatTotalBasics.ContainsKey(o.InvoiceFeeVat) Then
                    vatTotalBasics(o.InvoiceFeeVat).Base += o.InvoiceFeeAmount
                    vatTotalBasics(o.InvoiceFeeVat).Vat += o.InvoiceFeeAmount * o.InvoiceFeeVat / 100
                    vatTotalBasics(o.InvoiceFeeVat).Net += o.InvoiceFeeAmount
                Else
                    vatTotalBasics(o.InvoiceFeeVat) = New VatSpecification(o.InvoiceFeeVat, o.InvoiceFeeAmount, o.InvoiceFeeAmount * o.InvoiceFeeVat / 100, VatTypeEnum.Normal, o.InvoiceFeeAmount)
                End If
            End If

            ' Starts from the order total and takes off each payment minus its tip, since tips do
            ' not settle the bill. Rounding payments are subtracted too, even though they are left
            ' out of the payment totals. Whatever remains is booked as cash after the loop.
            Dim cash As Decimal = o.Amount
            For Each p As CashPayment In o.CashPayments
                cash -= (p.Amount - p.Tip)

                ' Rounding payments count towards settling the order but never appear as a payment
                ' type or tip.
                If p.CashPaymentType <> CashPayment.TypeEnum.Rounding Then
                    If p.Tip <> 0 Then     'Funker ikke hvis tips er konvertert til kontant.
                        tipTotals.Add(p.Tip)
                    End If

                    Dim paymentTotals As Generic.List(Of Decimal)
                    If totals.TryGetValue(basics.GetPaymentType(p.CashPaymentType, p.Name), paymentTotals) Then
                        ' Kontant and VoucherReimburst add into the first element, so each reports
                        ' count 1 with the summed amount. Cash of 100, 50 and 20 gives one entry
                        ' of 170. Every other type appends one entry per payment.
                        If p.CashPaymentType = CashPayment.TypeEnum.Kontant OrElse p.CashPaymentType = CashPayment.TypeEnum.VoucherReimburst Then
                            paymentTotals(0) += p.Amount
                        Else
                            paymentTotals.Add(p.Amount)
                        End If
                    Else
                        paymentTotals = New Generic.List(Of Decimal)
                        paymentTotals.Add(p.Amount)
                        totals.Add(basics.GetPaymentType(p.CashPaymentType, p.Name), paymentTotals)
                    End If

                    Dim empPaymentTotals As Generic.Dictionary(Of String, Generic.List(Of Decimal))
                    ' Mirrors the totals above per employee, keyed by the order's employee and
                    ' then by payment type. The same merge rule applies to cash-type payments.
                    If empTotals.TryGetValue(basics.GetEmployeeId(o.Employee), empPaymentTotals) Then
                        If empPaymentTotals.TryGetValue(basics.GetPaymentType(p.CashPaymentType, p.Name), paymentTotals) Then
                            If p.CashPaymentType = CashPayment.TypeEnum.Kontant OrElse p.CashPaymentType = CashPayment.TypeEnum.VoucherReimburst Then
                                paymentTotals(0) += p.Amount
                            Else
                                paymentTotals.Add(p.Amount)
                            End If
                        Else
                            paymentTotals = New Generic.List(Of Decimal)
                            paymentTotals.Add(p.Amount)
                            empPaymentTotals.Add(basics.GetPaymentType(p.CashPaymentType, p.Name), paymentTotals)
                        End If
                    Else
                        paymentTotals = New Generic.List(Of Decimal)
                        paymentTotals.Add(p.Amount)

                        empPaymentTotals = New Generic.Dictionary(Of String, Generic.List(Of Decimal))
                        empPaymentTotals.Add(basics.GetPaymentType(p.CashPaymentType, p.Name), paymentTotals)
                        empTotals.Add(basics.GetEmployeeId(o.Employee), empPaymentTotals)
                    End If
                End If
            Next

            'Registrerer kontant om kassen ikke balanserer.
            If cash > 0 OrElse (cash < 0 AndAlso Not o.RefundNote) Then
                ' A positive remainder is unpaid and booked as cash. An order of 200 paid 150 by
                ' card adds 50. A negative remainder is booked only when the order is not a refund
                ' note.
                Dim paymentTotals As Generic.List(Of Decimal)
                If totals.TryGetValue(basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant"), paymentTotals) Then
                    paymentTotals(0) += cash
                Else
                    paymentTotals = New Generic.List(Of Decimal)
                    paymentTotals.Add(cash)
                    totals.Add(basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant"), paymentTotals)
                End If

                Dim empPaymentTotals As Generic.Dictionary(Of String, Generic.List(Of Decimal))
                If empTotals.TryGetValue(basics.GetEmployeeId(o.Employee), empPaymentTotals) Then
                    If empPaymentTotals.TryGetValue(basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant"), paymentTotals) Then
                        paymentTotals(0) += cash
                    Else
                        paymentTotals = New Generic.List(Of Decimal)
                        paymentTotals.Add(cash)
                        empPaymentTotals.Add(basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant"), paymentTotals)
                    End If
                Else
                    paymentTotals = New Generic.List(Of Decimal)
                    paymentTotals.Add(cash)

                    empPaymentTotals = New Generic.Dictionary(Of String, Generic.List(Of Decimal))
                    empPaymentTotals.Add(basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant"), paymentTotals)
                    empTotals.Add(basics.GetEmployeeId(o.Employee), empPaymentTotals)
                End If
            End If

            ' Adds every order's gross amount, including orders whose lines were all prepayment
            ' articles.
            r.reportTotalCashSales.totalCashSaleAmnt += o.Amount
        Next

        Dim deposits As New Generic.List(Of Deposit)

        Dim depositTotals As New Generic.List(Of Decimal)
        Dim cashWithdrawalTotals As New Generic.List(Of Decimal)
        For Each c As CashWithdrawal In New Generic.List(Of CashWithdrawal)
            If c.Amount < 0 Then
                cashWithdrawalTotals.Add(c.Amount)
            Else
                depositTotals.Add(c.Amount)
            End If
        Next

        'Rapporterer korreksjoner.
        Dim cashReceiptCopies As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.ManualCashReceipt, dtgId)
        ' Each list holds the log items of one type between the two log ids for this register
        ' group. Their counts and amounts become the report's correction fields. Drawer openings
        ' merge two log types, and discounts merge three.
        Dim orderCanceleds As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.OrderCanceled, dtgId)
        Dim openCashboxes As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.CashDrawerOpened, dtgId)
        openCashboxes.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.CashDrawerOpenedByKey, dtgId))
        Dim proformas As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.TemporaryCashReceipt, dtgId)
        Dim discounts As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.DiscountChanged, dtgId)
        discounts.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.PriceReduced, dtgId))
        discounts.AddRange(Log.GetLogItems(fromId, toId, LogTypeEnum.AmountReduced, dtgId))
        ' Price queries are grouped first by the log item's RefId, then regrouped by article group
        ' in the loop below. Each distinct RefId is loaded as an Article once.
        Dim priceQueries As New Generic.Dictionary(Of Integer, List(Of Decimal))
        For Each pq As Log.LogItem In Log.GetLogItems(fromId, toId, LogTypeEnum.PriceQuery, dtgId)
            Dim Prices As Generic.List(Of Decimal)
            If priceQueries.TryGetValue(pq.RefId, Prices) Then
                Prices.Add(pq.Amount)
            Else
                Prices = New Generic.List(Of Decimal)
                Prices.Add(pq.Amount)
                priceQueries.Add(pq.RefId, Prices)
            End If
        Next

        Dim totalPriceQuries As New Generic.Dictionary(Of String, Generic.List(Of Decimal))
        For Each kvp In priceQueries
            Dim artGroupId As String = basics.GetArtGroupId(New Article(kvp.Key))
            Dim l As Generic.List(Of Decimal)
            If totalPriceQuries.TryGetValue(artGroupId, l) Then
                l.AddRange(kvp.Value)
            Else
                l = New Generic.List(Of Decimal)(kvp.Value)
                totalPriceQuries.Add(artGroupId, l)
            End If
        Next

        Dim deliveryReceipts As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, LogTypeEnum.PackingList, dtgId)

        Dim creditSales As New Generic.List(Of Decimal)
        Dim creditMemos As New Generic.List(Of Decimal)
        ' Accepted invoices between the two log ids are split by sign: positive amounts count as
        ' credit sales and negative amounts as credit memos.
        For Each c As Log.LogItem In Log.GetLogItems(fromId, toId, LogTypeEnum.InvoiceAccepted, dtgId)
            If c.Amount < 0 Then
                creditMemos.Add(c.Amount)
            Else
                creditSales.Add(c.Amount)
            End If
        Next

        ' The cut-off is the latest invoice date among the orders. With no orders it is the time
        ' of the report's own log item, which must exist.
        Dim gt As GrandTotal = GetGrandTotal(dtgId,
            If(lastInvoiceDate = Nothing, Log.GetLogItem(toId).DateTime, lastInvoiceDate)
        )

        'Oppretter selve rapporten.
        Dim l1 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportArtGroup)
        ' One row per article group: the count is the number of distinct orders in that group and
        ' the amount is the summed line amounts.
        For Each kvp As Generic.KeyValuePair(Of String, Generic.Dictionary(Of Integer, Decimal)) In artGroupTotals
            Dim t As New auditfileCompanyLocationCashregisterEventEventReportReportArtGroup
            t.artGroupID = kvp.Key
            t.artGroupNum = kvp.Value.Count
            t.artGroupAmnt = kvp.Value.Sum(Function(item As KeyValuePair(Of Integer, Decimal)) As Decimal
                                               Return item.Value
                                           End Function)
            l1.Add(t)
        Next

        ' The report is never written without an article-group row. An empty period gets one zero
        ' row under the placeholder group.
        If l1.Count = 0 Then
            Dim t As New auditfileCompanyLocationCashregisterEventEventReportReportArtGroup
            t.artGroupID = basics.GetEmptyArtGroupId
            t.artGroupNum = 0
            t.artGroupAmnt = 0
            l1.Add(t)
        End If

        r.reportArtGroups = l1.ToArray

        Dim l2 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup)
        For Each kvp As Generic.KeyValuePair(Of String, Generic.Dictionary(Of String, Generic.Dictionary(Of Integer, Decimal))) In empArtGroupTotals
            For Each kvp2 As Generic.KeyValuePair(Of String, Generic.Dictionary(Of Integer, Decimal)) In kvp.Value
                Dim t As New auditfileCompanyLocationCashregisterEventEventReportReportEmpArtGroup
                t.empID = kvp.Key
                t.artGroupID = kvp2.Key
                t.artGroupNum = kvp2.Value.Count
                t.artGroupAmnt = kvp2.Value.Sum(Function(item As KeyValuePair(Of Integer, Decimal)) As Decimal
                                                    Return item.Value
                                                End Function)
                l2.Add(t)
            Next
        Next

        ' When no employee rows exist the property stays Nothing, and XmlSerializer then leaves
        ' the element out of the file.
        If l2.Count > 0 Then
            r.reportEmpArtGroups = l2.ToArray
        End If

        Dim l3 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportPayment)
        For Each kvp As Generic.KeyValuePair(Of String, Generic.List(Of Decimal)) In totals
            Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportPayment
            p.paymentType = kvp.Key
            p.paymentNum = kvp.Value.Count
            ' Payment sums are rounded half away from zero to cents, so 10.005 becomes 10.01.
            p.paymentAmnt = Math.Round(kvp.Value.Sum, 2, MidpointRounding.AwayFromZero)
            l3.Add(p)
        Next

        ' An empty period still reports one zero cash payment row.
        If l3.Count = 0 Then
            Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportPayment
            p.paymentType = basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant")
            p.paymentNum = 0
            p.paymentAmnt = 0
            l3.Add(p)
        End If

        r.reportPayments = l3.ToArray

        Dim l4 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment)
        For Each kvp As Generic.KeyValuePair(Of String, Generic.Dictionary(Of String, Generic.List(Of Decimal))) In empTotals
            For Each kvp2 As Generic.KeyValuePair(Of String, Generic.List(Of Decimal)) In kvp.Value
                Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportEmpPayment
                p.empID = kvp.Key
                p.paymentType = kvp2.Key
                p.paymentNum = kvp2.Value.Count
                p.paymentAmnt = Math.Round(kvp2.Value.Sum, 2, MidpointRounding.AwayFromZero)
                l4.Add(p)
            Next
        Next

        If l4.Count > 0 Then
            r.reportEmpPayments = l4.ToArray
        End If

        ' Counts each non-rounding payment with a non-zero tip once. A payment whose tip was
        ' turned into cash therefore does not appear here.
        r.reportTip = New auditfileCompanyLocationCashregisterEventEventReportReportTip
        r.reportTip.tipNum = tipTotals.Count
        r.reportTip.tipAmnt = tipTotals.Sum

        Dim l5 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat)
        ' Rows come out in ascending percentage order, so the contribution row under key -1 comes
        ' first and the 0% row next. A negative VAT sum is marked as debit and anything else as
        ' credit.
        For Each kvp As Generic.KeyValuePair(Of Decimal, VatSpecification) In vatTotalBasics
            Dim vc As New auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat
            vc.vatCode = basics.GetVatCode(kvp.Key)
            vc.vatPerc = kvp.Key
            If kvp.Value.Vat < 0 Then
                vc.cashSaleAmnt = kvp.Value.Base
                vc.vatAmnt = kvp.Value.Vat
                vc.vatAmntTp = Debitcredittype.D
            Else
                vc.cashSaleAmnt = kvp.Value.Base
                vc.vatAmnt = kvp.Value.Vat
                vc.vatAmntTp = Debitcredittype.C
            End If

            l5.Add(vc)
        Next

        ' An empty period gets one zero VAT row at 25% so the VAT element is present.
        If l5.Count = 0 Then
            Dim vc As New auditfileCompanyLocationCashregisterEventEventReportReportCashSaleVat
            vc.vatCode = basics.GetVatCode(25)
            vc.vatPerc = 25
            vc.cashSaleAmnt = 0
            vc.vatAmnt = 0
            vc.vatAmntTp = Debitcredittype.D

            l5.Add(vc)
        End If

        r.reportCashSalesVat = l5.ToArray

        r.reportOpeningChangeFloat = balance
        ' The receipt count is the number of orders passed in, including those without signatures.
        r.reportReceiptNum = orders.Count
        r.reportOpenCashBoxNum = openCashboxes.Count
        r.reportReceiptCopyNum = cashReceiptCopies.Count
        r.reportReceiptCopyAmnt = cashReceiptCopies.Sum(Function(item As Log.LogItem) As Decimal
                                                            Return item.Amount 'Ikke helt klart nå hva som logges, men her antar vi logget beløp er knyttet til den kopierte kvitteringen
                                                        End Function)
        r.reportReceiptProformaNum = proformas.Count
        r.reportReceiptProformaAmnt = proformas.Sum(Function(item As Log.LogItem) As Decimal
                                                        Return item.Amount
                                                    End Function)
        r.reportReturnNum = returnTotals.Count
        r.reportReturnAmnt = returnTotals.Sum
        r.reportDiscountNum = discounts.Count
        ' DiscountChanged amounts are summed as logged, while PriceReduced and AmountReduced
        ' amounts are negated. A logged reduction of 20 therefore adds -20.
        r.reportDiscountAmnt = discounts.Sum(Function(item As Log.LogItem) As Decimal
                                                 If item.LogType = LogTypeEnum.DiscountChanged Then
                                                     Return item.Amount
                                                 Else
                                                     Return -item.Amount
                                                 End If
                                             End Function)
        r.reportVoidTransNum = orderCanceleds.Count
        r.reportVoidTransAmnt = orderCanceleds.Sum(Function(item As Log.LogItem) As Decimal
                                                       Return item.Amount
                                                   End Function)

        Dim l6 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportCorrLine)
        ' Each correction type combines filtered log reads over the same id range and register
        ' group. A category is only added when it has items, and an empty result falls back to one
        ' zero row.
        Dim unsuccessfulPayments As Generic.List(Of Log.LogItem) =
            Log.GetLogItems(fromId, toId, {LogTypeEnum.OrderNotPaid, LogTypeEnum.CashReceipt}, 0, String.Empty, 0, 0, String.Empty, dtgId, -1, 0, Nothing, Nothing)
        unsuccessfulPayments.AddRange(Log.GetLogItems(fromId, toId, {LogTypeEnum.CashReturnReceipt}, 0, String.Empty, 0, 0, "<0", dtgId, -1, 0, Nothing, Nothing))
        Dim deletedPackedLines As Generic.List(Of Log.LogItem) = Log.GetLogItems(fromId, toId, {LogTypeEnum.CashReceipt}, 0, String.Empty, 0, 0, String.Empty, dtgId, -1, -2, Nothing, Nothing)
        Dim updatedKitchenLines As Generic.List(Of Log.LogItem) =
         Log.GetLogItems(fromId, toId, {LogTypeEnum.OrderNotPaid}, 0, String.Empty, 0, 0, String.Empty, dtgId, OrderType.Cash, -1, Nothing, Nothing)
        updatedKitchenLines.AddRange(Log.GetLogItems(fromId, toId, {LogTypeEnum.CashReturnReceipt}, 0, String.Empty, 0, 0, "<0", dtgId, OrderType.Cash, -1, Nothing, Nothing))
        If unsuccessfulPayments.Count > 0 Then
            Dim c As New auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            c.corrLineType = "Feilslag"
            c.corrLineNum = unsuccessfulPayments.Count
            c.corrLineAmnt = unsuccessfulPayments.Sum(Function(item As Log.LogItem) As Decimal
                                                          Return item.Amount
                                                      End Function)
            l6.Add(c)
        End If
        If deletedPackedLines.Count > 0 Then
            Dim c As New auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            c.corrLineType = "Parkert linje slettet"
            c.corrLineNum = deletedPackedLines.Count
            c.corrLineAmnt = deletedPackedLines.Sum(Function(item As Log.LogItem) As Decimal
                                                        Return item.Amount
                                                    End Function)
            l6.Add(c)
        End If
        If updatedKitchenLines.Count > 0 Then
            Dim c As New auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            c.corrLineType = "Parkert linje endra"
            c.corrLineNum = updatedKitchenLines.Count
            c.corrLineAmnt = updatedKitchenLines.Sum(Function(item As Log.LogItem) As Decimal
                                                         Return item.Amount
                                                     End Function)
            l6.Add(c)
        End If
        If l6.Count = 0 Then
            Dim c As New auditfileCompanyLocationCashregisterEventEventReportReportCorrLine
            c.corrLineType = "Feilslag"
            c.corrLineNum = 0
            c.corrLineAmnt = 0
            l6.Add(c)
        End If

        r.reportCorrLines = l6.ToArray

        ' One price inquiry row per article group, with one count per logged query. An empty
        ' result falls back to a zero row under the placeholder group.
        Dim l7 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry)
        For Each kvp As Generic.KeyValuePair(Of String, Generic.List(Of Decimal)) In totalPriceQuries
            Dim pi As New auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry
            pi.priceInquiryGroup = kvp.Key
            pi.priceInquiryNum = kvp.Value.Count
            pi.priceInquiryAmnt = kvp.Value.Sum
            l7.Add(pi)
        Next
        If l7.Count = 0 Then
            Dim pi As New auditfileCompanyLocationCashregisterEventEventReportReportPriceInquiry
            pi.priceInquiryGroup = basics.GetEmptyArtGroupId
            pi.priceInquiryNum = 0
            pi.priceInquiryAmnt = 0
            l7.Add(pi)
        End If
        r.reportPriceInquiries = l7.ToArray

        ' Other corrections and training figures are not tracked, so fixed zero values keep these
        ' elements present.
        r.reportOtherCorrs = {New auditfileCompanyLocationCashregisterEventEventReportReportOtherCorr}
        r.reportOtherCorrs(0).otherCorrType = "NONE"
        r.reportOtherCorrs(0).otherCorrNum = 0
        r.reportOtherCorrs(0).otherCorrAmnt = 0
        r.reportReceiptDeliveryNum = deliveryReceipts.Count
        r.reportReceiptDeliveryAmnt = deliveryReceipts.Sum(Function(item As Log.LogItem) As Decimal
                                                               Return item.Amount
                                                           End Function)
        r.reportTrainingNum = 0
        r.reportTrainingAmnt = 0
        r.reportCreditSales = New auditfileCompanyLocationCashregisterEventEventReportReportCreditSales
        r.reportCreditSales.creditSalesNum = creditSales.Count
        r.reportCreditSales.creditSalesAmnt = creditSales.Sum
        r.reportCreditMemos = New auditfileCompanyLocationCashregisterEventEventReportReportCreditMemos
        r.reportCreditMemos.creditMemosNum = creditMemos.Count
        r.reportCreditMemos.creditMemosAmnt = creditMemos.Sum

        ' The first pay-in and pay-out rows are always written, even with zero counts. Invoice
        ' payments and prepayment rows are added only when they have entries.
        Dim l8 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportPayIn)
        Dim p1 As New auditfileCompanyLocationCashregisterEventEventReportReportPayIn
        p1.payInType = "Innskudd i kasse"
        p1.payInNum = cashWithdrawalTotals.Count
        p1.payInAmnt = cashWithdrawalTotals.Sum
        l8.Add(p1)

        If deposits.Count > 0 Then
            Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportPayIn
            p.payInType = "Betaling av faktura"
            p.payInNum = deposits.Count
            p.payInAmnt = deposits.Sum(Function(item As Deposit) As Decimal
                                           Return item.Amount
                                       End Function)
            l8.Add(p)
        End If

        If payInTotals.Count > 0 Then
            Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportPayIn
            p.payInType = "Forhåndsbetaling"
            p.payInNum = payInTotals.Count
            p.payInAmnt = payInTotals.Sum
            l8.Add(p)
        End If

        r.reportPayIns = l8.ToArray

        Dim l9 As New Generic.List(Of auditfileCompanyLocationCashregisterEventEventReportReportPayOut)
        Dim p2 As New auditfileCompanyLocationCashregisterEventEventReportReportPayOut
        p2.payOutType = "Uttak i kasse"
        p2.payOutNum = depositTotals.Count
        p2.payOutAmnt = depositTotals.Sum
        l9.Add(p2)

        If payOutTotals.Count > 0 Then
            Dim p As New auditfileCompanyLocationCashregisterEventEventReportReportPayOut
            p.payOutType = "Forhåndsbetaling"
            p.payOutNum = payOutTotals.Count
            p.payOutAmnt = payOutTotals.Sum
            l9.Add(p)
        End If

        r.reportPayOuts = l9.ToArray

        ' Grand totals cover everything up to the cut-off, not only this report's orders, and
        ' include accepted invoices found by GetGrandTotal.
        r.reportGrandTotalSales = gt.Sales
        r.reportGrandTotalReturn = gt.Credit
        r.reportGrandTotalSalesNet = gt.Total

        Return r
    End Function

    ''' <summary>
    ''' Sums positive and negative gross line amounts of cash orders in the group up to the cut-off.
    ''' It counts only line types 0 and 3, leaves out the configured gift card and prepayment
    ''' articles, and starts at the first signed order. It then adds accepted-invoice log amounts up
    ''' to the first log item after the cut-off.
    ''' </summary>
    Public Shared Function GetGrandTotal(dtgId As Integer, includingDateTime As Date) As GrandTotal
        Dim artIds As New List(Of String)
        ' An Integer used as a condition is true when non-zero, so only configured ids are
        ' excluded. The ids are put into the SQL text as a NOT IN list.
        If Setup.SharedGiftCardArticleId Then
            artIds.Add(Setup.SharedGiftCardArticleId)
        End If
        If Setup.SharedCentralizedGiftCardId Then
            artIds.Add(Setup.SharedCentralizedGiftCardId)
        End If
        If Setup.SharedPrePaymentArticleId Then
            artIds.Add(Setup.SharedPrePaymentArticleId)
        End If

        Dim totalSales As Decimal = 0
        Dim totalCredit As Decimal = 0
        Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
            ' The lower bound on orderid is the order id returned by the signatures subquery, so
            ' older unsigned orders are left out. The index hint forces the subquery to read
            ' through the table's base storage.
            Using cm As New SqlClient.SqlCommand("select " &
                                                           "sum(case when grossamount>0 then grossamount else 0 end), " &
                                                           "sum(case when grossamount<0 then grossamount else 0 end) " &
                                                       "from orderlines inner join orders on orderlines.orderid=orders.orderid " &
                                                       "where SelviFenGroupId=@dtgId and InvoiceDate<=@includingDateTime and ordertype=1 " &
                                                         "and (orderlines.linetype=0 or orderlines.linetype=3) " & 'linetype 3 = pant
                                                         "and orderlines.orderid>=(select top 1 orderid from signatures with (index(0)) where orderid is not null)" &
                                                           If(artIds.Count > 0, " and orderlines.articleid not in (" & Join(artIds.ToArray, ",") & ")", String.Empty), c)
                cm.Parameters.AddWithValue("dtgId", dtgId)
                cm.Parameters.AddWithValue("includingDateTime", includingDateTime)
                ' Two minutes, because the query aggregates over all order lines of the group.
                cm.CommandTimeout = 120
                c.Open()
                Using dr As SqlClient.SqlDataReader = cm.ExecuteReader
                    If dr.Read Then
                        ' SUM over no matching rows returns NULL, so the totals then stay 0.
                        If Not dr.IsDBNull(0) Then totalSales = dr.GetDecimal(0)
                        If Not dr.IsDBNull(1) Then totalCredit = dr.GetDecimal(1)
                    End If
                End Using
            End Using
        End Using

        'Finn alle kredittfakturaer som er godkjente etter uttakstidspunktet, men som ikke ga uttak.
        Dim toFirstLog As Log.LogItem = Log.GetFirstLogAfter(includingDateTime)
        Dim toLogId As Integer
        ' With no log item after the cut-off, every accepted invoice logged so far is included.
        If toFirstLog Is Nothing Then
            toLogId = Integer.MaxValue
        Else
            toLogId = toFirstLog.LogId
        End If
        ' Reads from log id 0, so all accepted invoices of the group up to the limit count,
        ' whatever period they belong to.
        Dim lateCredits As List(Of Log.LogItem) = Log.GetLogItems(0, toLogId, LogTypeEnum.InvoiceAccepted, dtgId)

        ' Aggregate Sum over an empty selection is 0, so an absence of late invoices leaves the
        ' totals unchanged.
        totalSales += Aggregate item In lateCredits Where item.Amount > 0 Into Sum(item.Amount)
        totalCredit += Aggregate item In lateCredits Where item.Amount < 0 Into Sum(item.Amount)

        Return New GrandTotal(totalSales, totalCredit)
    End Function

    ''' <summary>
    ''' Raised with Norwegian progress text during MakeFile. RaiseEvent runs the handlers on the
    ''' calling thread before the export continues.
    ''' </summary>
    Public Shared Event StatusChanged(text As String)
    ''' <summary>
    ''' Builds the whole audit file for one calendar year and writes it into the given folder. The
    ''' steps run in a fixed order: header, company data, customers and suppliers, registers with
    ''' signed transactions, then log events with X/Z reports, and finally the basics collected
    ''' along the way. Every step shares one Basics instance, so its getters are read last.
    ''' </summary>
    Public Shared Sub MakeFile(path As String, year As Integer)
        Dim s As New Setup
        Dim started As Date = Now
        Dim basics As New SignatureLog.Basics

        Dim file As New auditfile
        file.header = New auditfileHeader

        ' The header always covers the full calendar year of the given year number.
        file.header.fiscalYear = year '"2018"
        file.header.startDate = New Date(year, 1, 1) '"2018-01-01"
        file.header.endDate = New Date(year, 12, 31) '"2018-12-31"
        file.header.curCode = Currencycode.NOK  'NOK
        file.header.dateCreated = started   '"2019-05-15"
        file.header.timeCreated = started   '"09:00:00"
        file.header.softwareDesc = "Galderel"
        file.header.softwareVersion = My.Application.Info.Version.ToString  '"3.0.40"
        file.header.softwareCompanyName = "ALTALIO AS"
        file.header.auditfileVersion = "1.0"
        file.header.headerComment = "Alle kasser"

        file.company = New auditfileCompany
        ' The identifier keeps only digits. When the company number contains "mva" in any case,
        ' the tax registration id is those digits followed by "MVA".
        file.company.companyIdent = s.CompanyNo.GetOnlyDigits
        file.company.companyName = s.Name

        If s.CompanyNo.ToLower.Contains("mva") Then
            file.company.taxRegistrationCountry = Countrycode.NO
            file.company.taxRegistrationCountrySpecified = True
            file.company.taxRegIdent = file.company.companyIdent & "MVA"
        End If

        ' A street address is only written when a visiting address exists. City and postal code
        ' are then added if present.
        If Not String.IsNullOrWhiteSpace(s.VisitingAddress) Then
            file.company.streetAddress = {New auditfileCompanyStreetAddress}
            file.company.streetAddress(0).streetname = s.VisitingAddress
            If Not String.IsNullOrWhiteSpace(s.VisitingCity) Then
                file.company.streetAddress(0).city = s.VisitingCity
            End If
            If Not String.IsNullOrWhiteSpace(s.VisitingZip) Then
                file.company.streetAddress(0).postalCode = s.VisitingZip
            End If
        End If

        ' The postal address element is always created, even when all three fields are blank.
        file.company.postalAddress = {New auditfileCompanyPostalAddress}
        If Not String.IsNullOrWhiteSpace(s.MailingAddress) Then
            file.company.postalAddress(0).streetname = s.MailingAddress
        End If
        If Not String.IsNullOrWhiteSpace(s.MailingCity) Then
            file.company.postalAddress(0).city = s.MailingCity
        End If
        If Not String.IsNullOrWhiteSpace(s.MailingZip) Then
            file.company.postalAddress(0).postalCode = s.MailingZip
        End If

        Dim d As New Generic.List(Of auditfileCompanyCustomerSupplier)

        'Kunder
        For Each c As Customer In New SmartList(Of Customer)("status=status")
            ' SQL status=status is true for every row whose status is not NULL, so the filter
            ' takes all such customers. The "C" prefix matches the custSupID that
            ' GetCashTransaction writes for transactions.
            Dim p As New auditfileCompanyCustomerSupplier

            p.custSupID = "C" & c.CustomerNo
            p.custSupName = c.Name
            p.custSupType = Custsuptype.Customer
            If Not String.IsNullOrWhiteSpace(c.Contact) Then
                p.contact = c.Contact
            End If
            If Not String.IsNullOrWhiteSpace(c.Telephone) Then
                p.telephone = c.Telephone
            End If
            If Not String.IsNullOrWhiteSpace(c.Telefax) Then
                p.fax = c.Telefax
            End If
            If Not String.IsNullOrWhiteSpace(c.Email) Then
                ' Only customer e-mail addresses are cleaned of characters XML cannot hold.
                p.eMail = Tools.RemoveIllegalXMLCharacters(c.Email)
            End If
            If c.CompanyNo.ToLower.Contains("mva") Then
                p.taxRegistrationCountry = Countrycode.NO
                p.taxRegistrationCountrySpecified = True
                p.taxRegIdent = c.CompanyNo.GetOnlyDigits & "MVA"
            End If

            If Not String.IsNullOrWhiteSpace(c.VisitingAddress) Then
                p.streetAddress = {New auditfileCompanyCustomerSupplierStreetAddress}
                p.streetAddress(0).streetname = c.VisitingAddress
                If Not String.IsNullOrWhiteSpace(c.VisitingCity) Then
                    p.streetAddress(0).city = c.VisitingCity
                End If
                If Not String.IsNullOrWhiteSpace(c.VisitingZip) Then
                    p.streetAddress(0).postalCode = c.VisitingZip
                End If
            End If

            ' A postal address is created when either mailing line is non-blank.
            If Not String.IsNullOrWhiteSpace(c.MailingAddress & c.MailingAddress2) Then
                p.postalAddress = {New auditfileCompanyCustomerSupplierPostalAddress}
                If Not String.IsNullOrWhiteSpace(c.MailingAddress) Then
                    p.postalAddress(0).streetname = c.MailingAddress
                End If
                If Not String.IsNullOrWhiteSpace(c.MailingAddress2) Then
                    p.postalAddress(0).additionalAddressDetails = c.MailingAddress2
                End If
                If Not String.IsNullOrWhiteSpace(c.MailingCity) Then
                    p.postalAddress(0).city = c.MailingCity
                End If
                If Not String.IsNullOrWhiteSpace(c.MailingZip) Then
                    p.postalAddress(0).postalCode = c.MailingZip
                End If
                Dim cc As Countrycode
                ' The country is set only when the country record has an id, a non-blank
                ' two-letter code, and that code names a Countrycode member.
                If c.MailingCountry.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(c.MailingCountry.Alpha2) AndAlso [Enum].TryParse(Of Countrycode)(c.MailingCountry.Alpha2, cc) Then
                    p.postalAddress(0).country = cc
                    p.postalAddress(0).countrySpecified = True
                End If
            End If

            d.Add(p)
        Next

        'Leverandører
        For Each c As Supplier In New SmartList(Of Supplier)(True)
            ' Suppliers are written like customers but with an "S" prefix, so supplier numbers
            ' cannot collide with customer ids. They also carry a website, and their postal
            ' address requires the first mailing line.
            Dim p As New auditfileCompanyCustomerSupplier

            p.custSupID = "S" & c.SupplierNo
            p.custSupName = c.Name
            p.custSupType = Custsuptype.Supplier
            If Not String.IsNullOrWhiteSpace(c.Contact) Then
                p.contact = c.Contact
            End If
            If Not String.IsNullOrWhiteSpace(c.Telephone) Then
                p.telephone = c.Telephone
            End If
            If Not String.IsNullOrWhiteSpace(c.Telefax) Then
                p.fax = c.Telefax
            End If
            If Not String.IsNullOrWhiteSpace(c.Email) Then
                p.eMail = c.Email
            End If
            If Not String.IsNullOrWhiteSpace(c.WebAddress) Then
                p.website = c.WebAddress
            End If
            If c.CompanyNo.ToLower.Contains("mva") Then
                p.taxRegistrationCountry = Countrycode.NO
                p.taxRegistrationCountrySpecified = True
                p.taxRegIdent = c.CompanyNo.GetOnlyDigits & "MVA"
            End If

            If Not String.IsNullOrWhiteSpace(c.VisitingAddress) Then
                p.streetAddress = {New auditfileCompanyCustomerSupplierStreetAddress}
                p.streetAddress(0).streetname = c.VisitingAddress
                If Not String.IsNullOrWhiteSpace(c.VisitingCity) Then
                    p.streetAddress(0).city = c.VisitingCity
                End If
                If Not String.IsNullOrWhiteSpace(c.VisitingZip) Then
                    p.streetAddress(0).postalCode = c.VisitingZip
                End If
            End If

            If Not String.IsNullOrWhiteSpace(c.MailingAddress) Then
                p.postalAddress = {New auditfileCompanyCustomerSupplierPostalAddress}
                If Not String.IsNullOrWhiteSpace(c.MailingAddress) Then
                    p.postalAddress(0).streetname = c.MailingAddress
                End If
                If Not String.IsNullOrWhiteSpace(c.MailingCity) Then
                    p.postalAddress(0).city = c.MailingCity
                End If
                If Not String.IsNullOrWhiteSpace(c.MailingZip) Then
                    p.postalAddress(0).postalCode = c.MailingZip
                End If
                Dim cc As Countrycode
                If c.MailingCountry.ID > 0 AndAlso Not String.IsNullOrWhiteSpace(c.MailingCountry.Alpha2) AndAlso [Enum].TryParse(Of Countrycode)(c.MailingCountry.Alpha2, cc) Then
                    p.postalAddress(0).country = cc
                    p.postalAddress(0).countrySpecified = True
                End If
            End If

            d.Add(p)
        Next

        file.company.customersSuppliers = d.ToArray

        ' Every register and event goes under this single location.
        file.company.location = {New auditfileCompanyLocation}
        file.company.location(0).name = "Hovedlokasjon"

        'Definerer transaksjoner til utskriften
        Dim cashTransactions As New Generic.Dictionary(Of Integer, auditfileCompanyLocationCashregister)
        ' Takes Signatures rows whose order was invoiced in the year, or whose log item falls in
        ' it, using a half-open range up to the next New Year. Sorting by group and then
        ' SignatureId keeps each register's rows together and in chain order.
        Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlClient.SqlCommand("select isnull(Signatures.SelviFenGroupId,0), Signatures.OrderId, Signatures.ReceiptNo, Signatures.Signature, Signatures.SignatureType, Signatures.LogId " &
                                                 "from Signatures " &
                                                 " left join Orders on Orders.Orderid=Signatures.OrderId " &
                                                 " left join log on log.logid=signatures.logid" &
                                                 " where (Orders.Invoicedate>=@FromDateTime and Orders.Invoicedate<@ToDateTime) or (log.datetime>=@FromDateTime and log.datetime<@ToDateTime)" &
                                                 " order by Signatures.SelviFenGroupId, Signatures.SignatureId", c)
                cm.Parameters.AddWithValue("FromDateTime", New DateTime(year, 1, 1))
                cm.Parameters.AddWithValue("ToDateTime", New DateTime(year + 1, 1, 1))
                c.Open()
                Using dr As SqlClient.SqlDataReader = cm.ExecuteReader
                    ' r starts without a registerID, so the comparison below is true on the first
                    ' row and a register is always created before any transaction is added.
                    If dr.HasRows Then
                        Dim r As New auditfileCompanyLocationCashregister
                        Dim cashtrans As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransaction)
                        Do While dr.Read
                            ' A new register starts whenever the group changes, which relies on
                            ' the sort by SelviFenGroupId. The first row always starts one
                            ' because the initial registerID is Nothing.
                            If r.registerID <> s.LicenceNo & "-" & dr.GetInt32(0) Then
                                ' Stores the finished register's transactions before switching.
                                ' The list is cleared and reused afterwards, so ToArray must copy
                                ' it first.
                                If cashtrans.Count > 0 Then
                                    r.cashtransaction = cashtrans.ToArray
                                End If
                                r = New auditfileCompanyLocationCashregister
                                ' Add would throw if a group appeared twice. The sort by group
                                ' keeps each group's rows together, so every group is added once.
                                cashTransactions.Add(dr.GetInt32(0), r)
                                r.registerID = s.LicenceNo & "-" & dr.GetInt32(0)
                                r.regDesc = New SelviFenGroup(dr.GetInt32(0)).Name
                                cashtrans.Clear()
                            End If

                            Dim ct As auditfileCompanyLocationCashregisterCashtransaction
                            ' Delivery-receipt rows are rebuilt from the serialized order in their
                            ' log item. Every other row loads its Order by OrderId.
                            If Not dr.IsDBNull(4) AndAlso dr.GetInt32(4) = Basics.TransTypeEnum.DeliveryReceipt Then
                                ct = GetCashTransaction(Log.GetLogItem(dr.GetInt32(5)), dr.GetInt32(2), basics, dr.GetString(3))
                            Else
                                ct = GetCashTransaction(New Order(dr.GetInt32(1)), dr.GetInt32(2), basics, dr.GetString(3))
                            End If

                            cashtrans.Add(ct)

                            RaiseEvent StatusChanged("Generert transaksjoner for kasse " & r.registerID & " kvitteringsid " & ct.nr)
                        Loop

                        ' The last register is never followed by a group change, so its
                        ' transactions are stored after the loop.
                        If cashtrans.Count > 0 Then
                            r.cashtransaction = cashtrans.ToArray
                        End If
                    End If
                End Using
            End Using
        End Using

        'Legge til logghendelser her for hele året.
        Dim events As New Generic.Dictionary(Of Integer, Generic.List(Of auditfileCompanyLocationCashregisterEvent))
        RaiseEvent StatusChanged("Genererer hendelser")
        ' Reads every log item of the year up to the last second of the last day. Events are
        ' grouped by register group, whether or not that group has signed transactions.
        For Each l As Log.LogItem In Log.ReadLog(New Date(year, 1, 1), New Date(year, 12, 31, 23, 59, 59), New Integer() {}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, -1, Nothing, Nothing)
            Dim events2 As Generic.List(Of auditfileCompanyLocationCashregisterEvent)
            If Not events.TryGetValue(l.DtgId, events2) Then
                events2 = New Generic.List(Of auditfileCompanyLocationCashregisterEvent)
                events.Add(l.DtgId, events2)
            End If

            Dim e As New auditfileCompanyLocationCashregisterEvent
            e.eventID = l.LogId
            e.eventType = basics.GetEventType(l.LogType)

            'Viktig å legge inn henvisning til salgsdokumentet.
            'Derfor vil vi identifisere de ulike hendelsene for å kunne gjøre henvisning til de.
            Select Case l.LogType
                ' For these receipt-type events, a positive RefId becomes the event's transaction
                ' reference.
                Case LogTypeEnum.CashReceipt, LogTypeEnum.ManualCashReceipt, LogTypeEnum.NoPrintCashReceipt, LogTypeEnum.InvoiceAccepted
                    If l.RefId > 0 Then
                        e.transID = l.RefId        'Representerer ordre nr/fakturanr eller kasseoppgjør eller varemottak.
                    End If

                Case LogTypeEnum.PackingList
                    ' A packing list event refers to its delivery receipt as "DR" plus the number,
                    ' which is the same transID GetCashTransaction gives that receipt. If
                    ' deserialization fails, the freshly built LogOrder is kept and the reference
                    ' is only set when its No is positive.
                    If l.XmlData IsNot Nothing Then
                        Dim o As New LogOrder
                        Dim x As New XmlSerializer(o.GetType)
                        Using r As New StringReader(l.XmlData)
                            Try
                                o = x.Deserialize(r)
                            Catch ex As Exception
                            End Try
                        End Using

                        If o.No > 0 Then
                            e.transID = "DR" & o.No
                        End If
                    End If
            End Select

            ' Only positive employee ids are registered and referenced.
            If l.EmployeeId > 0 Then
                e.empID = basics.GetEmployeeId(l.EmployeeId)
            End If
            e.eventDate = l.DateTime
            e.eventTime = l.DateTime
            e.eventText = Tools.RemoveIllegalXMLCharacters(l.Info)

            ' X and Z events carry a full report. The company placeholders set in GetXreport are
            ' replaced here with the values used in the file header.
            If l.LogType = LogTypeEnum.Xreport OrElse l.LogType = LogTypeEnum.Zreport Then
                RaiseEvent StatusChanged("Genererer data for x/z-rapport den " & l.DateTime.ToString("g"))
                e.eventReport = GetXreport(l.LogId, basics, s)
                e.eventReport.companyIdent = file.company.companyIdent
                e.eventReport.companyName = file.company.companyName
            End If

            events2.Add(e)
        Next

        ' Attaches each group's events to its register. A group with events but no signed
        ' transactions gets a register here, named and numbered the same way as above.
        For Each kvp As Generic.KeyValuePair(Of Integer, Generic.List(Of auditfileCompanyLocationCashregisterEvent)) In events
            Dim r As auditfileCompanyLocationCashregister
            If Not cashTransactions.TryGetValue(kvp.Key, r) Then
                r = New auditfileCompanyLocationCashregister
                r.registerID = s.LicenceNo & "-" & kvp.Key
                r.regDesc = New SelviFenGroup(kvp.Key).Name
                cashTransactions.Add(kvp.Key, r)
            End If

            r.event = kvp.Value.ToArray
        Next

        file.company.location(0).cashregister = cashTransactions.Values.ToArray

        ' Read only now, after every transaction and event has registered its VAT codes, periods,
        ' employees, articles and basics. Reading them earlier would leave entries out of the
        ' file.
        file.company.vatCodeDetails = basics.GetVatCodes
        file.company.periods = basics.GetPeriods
        file.company.employees = basics.GetEmployees
        file.company.articles = basics.GetArticles
        file.company.basics = basics.GetBasics

        RaiseEvent StatusChanged("Lagrer rapporten til disk")
        ' The name combines a fixed prefix, the company number's digits and the start time
        ' formatted yyyyMMddHHmmss, so repeated exports do not overwrite each other.
        Dim fileName As String = "SAF-T Cash Register_" & s.CompanyNo.GetOnlyDigits & "_" & started.ToString("yyyyMMddHHmmss") & ".xml "
        Dim x1 As New XmlSerializer(file.GetType())
        ' False replaces any file with the same name. UTF8 here writes a byte-order mark ahead of
        ' the XML.
        Using w As New StreamWriter(IO.Path.Combine(path, fileName), False, System.Text.Encoding.UTF8)
            x1.Serialize(w, file)
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds a delivery receipt from the order serialized in its log item. Missing or invalid
    ''' XmlData throws, since nothing here catches it. Dates, times, employee and customer come from
    ''' the log item, and lines carry no payments or rounding.
    ''' </summary>
    Private Shared Function GetCashTransaction(l As Log.LogItem, nr As String, basics As SignatureLog.Basics, signature As String) As auditfileCompanyLocationCashregisterCashtransaction
        Dim o As New LogOrder
        Dim i As New XmlSerializer(o.GetType)

        Using r As New StringReader(l.XmlData)
            o = CType(i.Deserialize(r), LogOrder)
        End Using

        Dim c As New auditfileCompanyLocationCashregisterCashtransaction
        c.nr = nr
        c.transID = "DR" & o.No
        c.transType = basics.GetTransId(Basics.TransTypeEnum.DeliveryReceipt)

        ' A negative net amount marks the transaction as debit and anything else as credit. Both
        ' amounts are always copied as they are.
        If o.GetNetAmount < 0 Then
            c.transAmntIn = o.GetAmount
            c.transAmntEx = o.GetNetAmount
            c.amntTp = Debitcredittype.D
        Else
            c.transAmntIn = o.GetAmount
            c.transAmntEx = o.GetNetAmount
            c.amntTp = Debitcredittype.C
        End If

        c.empID = basics.GetEmployeeId(l.EmployeeId)
        ' Uses the same "C" prefix as the customer list, so the reference matches an exported
        ' customer.
        c.custSupID = "C" & l.CustomerNo
        c.periodNumber = basics.GetPeriod(l.DateTime)
        c.transDate = l.DateTime
        c.transTime = l.DateTime

        If Not String.IsNullOrWhiteSpace(o.Reference) Then
            c.refID = o.Reference
        End If

        ' Line ids are numbered from 1 in the order the lines appear.
        Dim i2 As Integer = 0
        Dim l3 As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransactionCtLine)
        For Each l2 As LogOrderLine In o.OrderLines
            i2 += 1
            Dim cl As New auditfileCompanyLocationCashregisterCashtransactionCtLine
            cl.nr = nr
            cl.lineID = i2
            cl.lineType = basics.GetLineType(Basics.LineTypeEnum.Normal)
            ' Both calls register the article and its group in basics, so every line's ids appear
            ' in the file's master data.
            cl.artGroupID = basics.GetArtGroupId(l2.GetArticle)
            cl.artID = basics.GetArtId(l2.GetArticle)
            If l2.NetAmount < 0 Then
                cl.qnt = l2.Count
                cl.lineAmntIn = l2.Amount
                cl.lineAmntEx = l2.NetAmount
                cl.amntTp = Debitcredittype.D
            Else
                cl.qnt = l2.Count
                cl.lineAmntIn = l2.Amount
                cl.lineAmntEx = l2.NetAmount
                cl.amntTp = Debitcredittype.C
            End If
            cl.qntSpecified = True

            cl.empID = basics.GetEmployeeId(l2.EmployeeId)
            cl.cashTransLineDescr = l2.Description
            cl.lineDate = l.DateTime
            cl.lineDateSpecified = True
            cl.lineTime = l.DateTime
            cl.lineTimeSpecified = True

            cl.vat = New auditfileCompanyLocationCashregisterCashtransactionCtLineVat
            cl.vat.vatCode = basics.GetVatCode(l2.VatPercentage)
            cl.vat.vatPerc = l2.VatPercentage
            cl.vat.vatPercSpecified = True

            ' The VAT base is rounded half away from zero to cents. Negative VAT marks the line as
            ' debit.
            If l2.GetVatAmount < 0 Then
                cl.vat.vatBasAmnt = Math.Round(l2.GetVatBase, 2, MidpointRounding.AwayFromZero)
                cl.vat.vatAmnt = l2.GetVatAmount
                cl.vat.vatAmntTp = Debitcredittype.D
            Else
                cl.vat.vatBasAmnt = Math.Round(l2.GetVatBase, 2, MidpointRounding.AwayFromZero)
                cl.vat.vatAmnt = l2.GetVatAmount
                cl.vat.vatAmntTp = Debitcredittype.C
            End If
            cl.vat.vatAmntTpSpecified = True
            cl.vat.vatBasAmntSpecified = True

            ' A positive discount becomes a discount element. A negative one becomes a
            ' NegativeDiscount raise with the sign flipped, so -5 gives a raise of 5.
            If l2.DiscountAmount > 0 Then
                cl.discount = {New auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount()}
                cl.discount(0).dscTp = basics.GetDiscountType(Basics.DiscountEnum.Normal)
                cl.discount(0).dscAmnt = Math.Round(l2.DiscountAmount, 2, MidpointRounding.AwayFromZero)
                cl.discount(0).empID = basics.GetEmployeeId(l2.EmployeeId)
            ElseIf l2.DiscountAmount < 0 Then
                cl.raise = {New auditfileCompanyLocationCashregisterCashtransactionCtLineRaise()}
                cl.raise(0).raiseType = basics.GetRaiseType(Basics.RaiseTypeEnum.NegativeDiscount)
                cl.raise(0).raiseAmnt = Math.Round(-l2.DiscountAmount, 2, MidpointRounding.AwayFromZero)
                cl.raise(0).empID = basics.GetEmployeeId(l2.EmployeeId)
            End If

            l3.Add(cl)
        Next

        c.ctLine = l3.ToArray

        Dim l4 As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransactionVat)
        ' Per-rate VAT totals come from the LogOrder itself, and only the base is rounded.
        For Each v As LogVatSpecification In o.GetVatSpecification
            Dim v2 As New auditfileCompanyLocationCashregisterCashtransactionVat
            v2.vatCode = basics.GetVatCode(v.Percentage)
            v2.vatPerc = v.Percentage
            v2.vatPercSpecified = True
            If v.Vat < 0 Then
                v2.vatAmnt = v.Vat
                v2.vatAmntTp = Debitcredittype.D
            Else
                v2.vatAmnt = v.Vat
                v2.vatAmntTp = Debitcredittype.C
            End If
            v2.vatAmntTpSpecified = True

            v2.vatBasAmnt = Math.Round(v.Base, 2, MidpointRounding.AwayFromZero)
            v2.vatBasAmntSpecified = True

            l4.Add(v2)
        Next
        c.vat = l4.ToArray

        ' The fee raise includes VAT: a fee of 50 at 25% gives 50 * 1.25 = 62.50.
        If o.InvoiceFeeAmount > 0 Then
            c.raise = {New auditfileCompanyLocationCashregisterCashtransactionRaise()}
            c.raise(0).raiseType = basics.GetRaiseType(Basics.RaiseTypeEnum.InvoiceFee)
            c.raise(0).raiseAmnt = Math.Round(o.InvoiceFeeAmount * (1 + o.InvoiceFeeVatPercentage / 100), 2, MidpointRounding.AwayFromZero)
            c.raise(0).empID = basics.GetEmployeeId(l.EmployeeId)
        End If

        c.signature = signature
        c.keyVersion = KeyVersion

        ' A delivery receipt always reports exactly one delivery receipt.
        c.receiptDeliveryNum = 1

        Return c
    End Function

    ''' <summary>
    ''' Converts a signed order into a transaction. A cash order with a negative net amount becomes
    ''' a return receipt, any other cash order a cash receipt, and any other order type an invoice.
    ''' Only cash orders get payments, rounding, tips and copy/proforma counts.
    ''' </summary>
    Private Shared Function GetCashTransaction(o As Order, nr As String, basics As SignatureLog.Basics, signature As String) As auditfileCompanyLocationCashregisterCashtransaction
        Dim c As New auditfileCompanyLocationCashregisterCashtransaction
        c.nr = nr
        c.transID = o.ID
        If o.OrderType = OrderType.Cash Then
            If o.NetAmount < 0 Then
                c.transType = basics.GetTransId(Basics.TransTypeEnum.ReturnReceipt)
            Else
                c.transType = basics.GetTransId(Basics.TransTypeEnum.CashReceipt)
            End If
        Else
            c.transType = basics.GetTransId(Basics.TransTypeEnum.Invoice)
        End If

        If o.NetAmount < 0 Then
            c.transAmntIn = o.Amount
            c.transAmntEx = o.NetAmount
            c.amntTp = Debitcredittype.D
        Else
            c.transAmntIn = o.Amount
            c.transAmntEx = o.NetAmount
            c.amntTp = Debitcredittype.C
        End If

        c.empID = basics.GetEmployeeId(o.Employee)
        c.custSupID = "C" & o.GetCustomer().CustomerNo
        ' The period, date and time use InvoiceDate, or OrderDate when InvoiceDate is empty, the
        ' same choice GenerateSignature made when signing.
        c.periodNumber = basics.GetPeriod(If(o.InvoiceDate, o.OrderDate))
        c.transDate = If(o.InvoiceDate, o.OrderDate)
        c.transTime = If(o.InvoiceDate, o.OrderDate)

        If Not String.IsNullOrWhiteSpace(o.Reference) Then
            c.refID = o.Reference
        End If

        Dim i2 As Integer = 0
        Dim l2 As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransactionCtLine)
        For Each o2 As OrderLine In o.OrderLines
            i2 += 1
            Dim c2 As New auditfileCompanyLocationCashregisterCashtransactionCtLine
            c2.nr = nr
            c2.lineID = i2
            c2.lineType = basics.GetLineType(Basics.LineTypeEnum.Normal)
            c2.artGroupID = basics.GetArtGroupId(o2.Article)
            c2.artID = basics.GetArtId(o2.Article)
            If o2.NetAmount < 0 Then
                c2.qnt = o2.Count
                c2.lineAmntIn = o2.Amount
                c2.lineAmntEx = o2.NetAmount
                c2.amntTp = Debitcredittype.D
            Else
                c2.qnt = o2.Count
                c2.lineAmntIn = o2.Amount
                c2.lineAmntEx = o2.NetAmount
                c2.amntTp = Debitcredittype.C
            End If
            c2.qntSpecified = True

            c2.empID = basics.GetEmployeeId(o2.Employee)
            c2.cashTransLineDescr = o2.Description
            c2.lineDate = o2.OrderLineDate
            c2.lineDateSpecified = True
            c2.lineTime = o2.OrderLineDate
            c2.lineTimeSpecified = True

            c2.vat = New auditfileCompanyLocationCashregisterCashtransactionCtLineVat
            c2.vat.vatCode = basics.GetVatCode(o2.VatPercentage)
            c2.vat.vatPerc = o2.VatPercentage
            c2.vat.vatPercSpecified = True

            If o2.VatAmount < 0 Then
                ' The line's VAT base comes from the same GetVatBase rule as the report totals and
                ' is rounded to cents.
                c2.vat.vatBasAmnt = Math.Round(PostingGroup.GetVatBase(o2.NetAmount, o2.Cost, o2.VatBase), 2, MidpointRounding.AwayFromZero)
                c2.vat.vatAmnt = o2.VatAmount
                c2.vat.vatAmntTp = Debitcredittype.D
            Else
                c2.vat.vatBasAmnt = Math.Round(PostingGroup.GetVatBase(o2.NetAmount, o2.Cost, o2.VatBase), 2, MidpointRounding.AwayFromZero)
                c2.vat.vatAmnt = o2.VatAmount
                c2.vat.vatAmntTp = Debitcredittype.C
            End If
            c2.vat.vatAmntTpSpecified = True
            c2.vat.vatBasAmntSpecified = True

            If o2.Discount > 0 Then
                c2.discount = {New auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount()}
                c2.discount(0).dscTp = basics.GetDiscountType(Basics.DiscountEnum.Normal)
                ' The discount is list price times count minus the charged amount: price 40, count
                ' 3, amount 100 gives 20. A negative Discount turns it into a raise of amount
                ' minus list price.
                c2.discount(0).dscAmnt = Math.Round(o2.Price * o2.Count - o2.Amount, 2, MidpointRounding.AwayFromZero)
                c2.discount(0).empID = basics.GetEmployeeId(o2.Employee)
            ElseIf o2.Discount < 0 Then
                c2.raise = {New auditfileCompanyLocationCashregisterCashtransactionCtLineRaise()}
                c2.raise(0).raiseType = basics.GetRaiseType(Basics.RaiseTypeEnum.NegativeDiscount)
                c2.raise(0).raiseAmnt = Math.Round(o2.Amount - o2.Price * o2.Count, 2, MidpointRounding.AwayFromZero)
                c2.raise(0).empID = basics.GetEmployeeId(o2.Employee)
            End If

            l2.Add(c2)
        Next

        c.ctLine = l2.ToArray

        Dim l3 As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransactionVat)
        For Each v As VatSpecification In o.VatSpecification
            Dim v2 As New auditfileCompanyLocationCashregisterCashtransactionVat
            v2.vatCode = basics.GetVatCode(v.Percentage)
            v2.vatPerc = v.Percentage
            v2.vatPercSpecified = True
            If v.Vat < 0 Then
                v2.vatAmnt = v.Vat
                v2.vatAmntTp = Debitcredittype.D
            Else
                v2.vatAmnt = v.Vat
                v2.vatAmntTp = Debitcredittype.C
            End If
            v2.vatAmntTpSpecified = True

            v2.vatBasAmnt = Math.Round(v.Base, 2, MidpointRounding.AwayFromZero)
            v2.vatBasAmntSpecified = True

            l3.Add(v2)
        Next
        c.vat = l3.ToArray

        If o.InvoiceFeeAmount > 0 Then
            c.raise = {New auditfileCompanyLocationCashregisterCashtransactionRaise()}
            c.raise(0).raiseType = basics.GetRaiseType(Basics.RaiseTypeEnum.InvoiceFee)
            c.raise(0).raiseAmnt = Math.Round(o.InvoiceFeeAmount * (1 + o.InvoiceFeeVat / 100), 2, MidpointRounding.AwayFromZero)
            c.raise(0).empID = basics.GetEmployeeId(o.Employee)
        End If

        ' Payments are only exported for cash orders. Invoices carry no payment elements.
        If o.OrderType = OrderType.Cash Then
            Dim l4 As New Generic.List(Of auditfileCompanyLocationCashregisterCashtransactionPayment)
            Dim kontant As auditfileCompanyLocationCashregisterCashtransactionPayment = Nothing
            ' Here the full payment amount is subtracted, tips and rounding included, unlike the
            ' report's calculation. Tips are summed separately into a raise.
            Dim cash As Decimal = o.Amount
            Dim tip As Decimal = 0
            For Each p As CashPayment In o.CashPayments
                cash -= p.Amount
                tip += p.Tip
                If p.CashPaymentType = CashPayment.TypeEnum.Rounding Then
                    ' All rounding payments of the order add into one rounding element, which is
                    ' created on first use.
                    If c.rounding Is Nothing Then
                        c.rounding = New auditfileCompanyLocationCashregisterCashtransactionRounding
                    End If
                    c.rounding.roundingAmnt += Math.Round(p.Amount, 2, MidpointRounding.AwayFromZero)
                    c.rounding.roundingAmntSpecified = True
                Else
                    ' Once one Kontant or VoucherReimburst row exists, every later payment of
                    ' either type adds into it instead of getting its own row.
                    If p.CashPaymentType = CashPayment.TypeEnum.Kontant OrElse p.CashPaymentType = CashPayment.TypeEnum.VoucherReimburst Then
                        If kontant IsNot Nothing Then
                            kontant.paidAmnt += Math.Round(p.Amount, 2, MidpointRounding.AwayFromZero)
                            Continue For
                        End If
                    End If

                    Dim p2 As New auditfileCompanyLocationCashregisterCashtransactionPayment
                    p2.paymentType = basics.GetPaymentType(p.CashPaymentType, p.Name)
                    p2.empID = basics.GetEmployeeId(o.Employee)
                    ' Foreign currency is reported only when there is a currency amount and its
                    ' ISO code names a Currencycode member. Then paidAmnt is in that currency and
                    ' the rate is currency amount / amount: 10 in currency for 100 gives 0.1.
                    If p.CurrencyAmount = 0 OrElse Not [Enum].TryParse(Of Currencycode)(p.Currency.ISO, p2.curCode) Then
                        p2.paidAmnt = Math.Round(p.Amount, 2, MidpointRounding.AwayFromZero)
                    Else
                        p2.paidAmnt = Math.Round(p.CurrencyAmount, 2, MidpointRounding.AwayFromZero)
                        p2.curCodeSpecified = True
                        p2.exchRt = p.CurrencyAmount / p.Amount
                        p2.exchRtSpecified = True
                    End If
                    l4.Add(p2)
                    If p.CashPaymentType = CashPayment.TypeEnum.Kontant OrElse p.CashPaymentType = CashPayment.TypeEnum.VoucherReimburst Then
                        kontant = p2
                    End If
                End If
            Next

            ' An unpaid remainder is booked as cash, added to the existing cash row or written as
            ' a new one. A negative remainder is booked only when the order is not a refund note.
            cash = Math.Round(cash, 2, MidpointRounding.AwayFromZero)
            If cash > 0 OrElse (cash < 0 AndAlso Not o.RefundNote) Then
                If kontant Is Nothing Then
                    Dim p As New auditfileCompanyLocationCashregisterCashtransactionPayment
                    p.paymentType = basics.GetPaymentType(CashPayment.TypeEnum.Kontant, "Kontant")
                    p.empID = basics.GetEmployeeId(o.Employee)
                    p.paidAmnt = Math.Round(cash, 2, MidpointRounding.AwayFromZero)
                    l4.Add(p)
                Else
                    kontant.paidAmnt += Math.Round(cash, 2, MidpointRounding.AwayFromZero)
                End If
            End If

            ' Tips are exported as one Tip raise per order and only when the rounded total is
            ' positive.
            tip = Math.Round(tip, 2, MidpointRounding.AwayFromZero)
            If tip > 0 Then
                c.raise = {New auditfileCompanyLocationCashregisterCashtransactionRaise()}
                c.raise(0).raiseType = basics.GetRaiseType(Basics.RaiseTypeEnum.Tip)
                c.raise(0).raiseAmnt = tip
                c.raise(0).empID = basics.GetEmployeeId(o.Employee)
            End If

            c.payment = l4.ToArray  'Grunnet forhåndsbetalingssalg er datatypen Integer
        End If

        c.signature = signature
        c.keyVersion = KeyVersion

        ' Every cash order reports one receipt. The copy, proforma and delivery counts are the
        ' numbers of log items of the listed types that refer to this order id.
        If o.OrderType = OrderType.Cash Then
            c.receiptNum = 1
            c.receiptCopyNum = Log.ReadLog(Nothing, Nothing, {14}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count
            c.receiptProformaNum = Log.ReadLog(Nothing, Nothing, {6}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count
        End If
        c.receiptDeliveryNum = Log.ReadLog(Nothing, Nothing, {8}, 0, String.Empty, 0, 0, String.Empty, Nothing, -1, o.ID, Nothing, Nothing).Count

        Return c
    End Function

    ''' <summary>
    ''' Signs a delivery receipt recorded in the log. The predecessor is the group's newest row of
    ''' any type, so these rows sit in the same chain as orders. The caller supplies the receipt
    ''' number, and GetLastDeliveryReceiptNo gives the latest one already used. The signed text has
    ''' the same format as for orders, and failures return False.
    ''' </summary>
    Public Shared Function GenerateSignature(logId As Integer, ReceiptNo As Integer, DtgId As Integer, dateTime As Date, amount As Decimal, netAmount As Decimal) As Boolean

        Try
            Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Using q = New SqlClient.SqlCommand("select top 1 Signature from Signatures where SelviFenGroupId=@SelvifenGroupId order by SignatureId desc", c)
                    c.Open()
                    Dim prevSign As String = "0"

                    q.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = DtgId

                    Using dr = q.ExecuteReader(CommandBehavior.SingleRow)
                        If dr.Read Then
                            prevSign = dr.GetString(0)
                        End If
                    End Using

                    Dim s As String = prevSign & ";" & dateTime.ToString("yyyy-MM-dd") & ";" & dateTime.ToString("HH\:mm\:ss") & ";" & ReceiptNo.ToString() & ";" & amount.ToString("F2", Globalization.CultureInfo.InvariantCulture) & ";" & netAmount.ToString("F2", Globalization.CultureInfo.InvariantCulture)
                    Dim sign As String = Convert.ToBase64String(Rsa.SignData(Text.Encoding.ASCII.GetBytes(s), New SHA1CryptoServiceProvider))

                    ' Log-based rows store LogId instead of OrderId and are typed DeliveryReceipt,
                    ' which is how MakeFile decides to rebuild them from the log.
                    q.CommandText = "Insert into Signatures (SelviFenGroupId, LogId, ReceiptNo, Signature, KeyVersion, SignatureType) values (@SelvifenGroupId, @LogId, @ReceiptNo, @Signature, @KeyVersion, @SignatureType)"
                    q.Parameters.Add("LogId", SqlDbType.Int).Value = logId
                    q.Parameters.Add("ReceiptNo", SqlDbType.Int).Value = ReceiptNo
                    q.Parameters.Add("Signature", SqlDbType.VarChar).Value = sign
                    q.Parameters.Add("KeyVersion", SqlDbType.VarChar).Value = KeyVersion
                    q.Parameters.Add("SignatureType", SqlDbType.Int).Value = Basics.TransTypeEnum.DeliveryReceipt
                    q.ExecuteNonQuery()
                    Return True
                End Using
            End Using

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the receipt number stored for the order. When no row exists, ExecuteScalar gives
    ''' Nothing and CInt turns it into 0.
    ''' </summary>
    Public Shared Function GetReceiptNo(o As Order) As Integer
        Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using q As New SqlClient.SqlCommand("select ReceiptNo from Signatures where OrderId=@OrderId", c)
                c.Open()
                q.Parameters.Add("OrderId", SqlDbType.Int).Value = o.ID
                Return CInt(q.ExecuteScalar)
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Returns the group's latest delivery receipt number, or 0 through isnull when none exists
    ''' yet, so the next number is this value plus 1.
    ''' </summary>
    Public Shared Function GetLastDeliveryReceiptNo(DtgId As Integer) As Integer
        Using c As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using q = New SqlClient.SqlCommand("select isnull((Select top 1 ReceiptNo from Signatures where SelviFenGroupId=@SelvifenGroupId and SignatureType=@SignatureType order by SignatureId desc),0)", c)
                q.Parameters.Add("SelviFenGroupId", SqlDbType.Int).Value = DtgId
                q.Parameters.Add("SignatureType", SqlDbType.Int).Value = Basics.TransTypeEnum.DeliveryReceipt
                c.Open()
                Return CInt(q.ExecuteScalar)
            End Using
        End Using
    End Function
End Class
