' Seeds a freshly created database with working defaults through InitDatabase, next to two enums.
' When the Setup record has no ID yet, InitDatabase creates print and e-mail defaults, a cash
' customer, a salesperson, three VAT rates, four posting groups, three articles, a payment term
' and the entries made by ITU.MakeBBSCards. It then fills and saves Setup. The order matters: VAT
' rates are saved before posting groups use their IDs, and posting groups before the articles
' whose IDs go into Setup. Finally it stamps the database with the running assembly's version and
' inserts two favourites rows with literal SQL.
Imports System.Drawing
Imports System.Web
Imports PELLANOR
Imports PELLANOR.IDbParam
Imports PELLANOR.SqlManager
Imports protobuf = ProtoBuf
Imports System.Media
Imports System.Security.Cryptography
Imports System.Web.HttpUtility

Partial Public Class Convert
    Public Enum OpenSelviFens
        None
        Orders
        CashWithdrawals
        Deposits
        Selvifens
    End Enum
    Public Enum VersionCheckEnum
        OK
        MustConvertDatabase
        MustDownloadNewVersion
    End Enum
    Public Shared Function InitDatabase(Setup As Setup) As Boolean
        ' Does nothing unless Setup.ID is 0, so a database whose Setup row is already stored is
        ' left untouched.
        If Setup.ID = 0 Then
            ' Printing and e-mail defaults. The %-prefixed tokens in these texts are stored
            ' literally here.
            With New SetupPrinting
                .InvoiceLineFontSize = 11
                .PickingListLayout = PickingListLayout.Standard
                .LastTwoOrderIdBold = True
                .PickingListName = "Pakkseddel"
                .InvoiceFeeName = "Ekspedisjonsgebyr"
                .EmailPurchaseSubject = "Bestilling %No fra %Name"
                .EmailPurchaseText = "Hei" & vbCrLf & vbCrLf & "Her er en bestilling fra oss i PDF format." & vbCrLf & vbCrLf & "Med vennlig hilsen" & vbCrLf & vbCrLf & "%EmpName" & vbCrLf &
                               "%Name" & vbCrLf & "Kundenr: %CustNo"

                .EmailInvoiceSubject = "%DocumentType %No fra %Name"
                .EmailFirstTimeInvoiceText = "Hei" & vbCrLf & vbCrLf & "Vedlagt finner du en %documentType fra oss i PDF format." & vbCrLf & vbCrLf & "Dersom du ønsker å ha den på en annen e-post adresse " &
                                          "eller på papir i fremtiden så send oss en e-post." & vbCrLf & vbCrLf & "Har du problemer med å få åpnet vedlegget ber vi deg kontakte oss på %Email eller på telefon %Phone" &
                                          vbCrLf & vbCrLf & "Med vennlig hilsen" & vbCrLf & vbCrLf & "Fakturaavdelingen" & vbCrLf & "%Name"

                .EmailInvoiceText = "Hei" & vbCrLf & vbCrLf & "Vedlagt finner du en %documentType fra oss i PDF format." & vbCrLf & vbCrLf & "Har du problemer med å få åpnet vedlegget ber vi deg " &
                                          "kontakte oss på %Email eller på telefon %Phone" &
                                          vbCrLf & vbCrLf & "Med vennlig hilsen" & vbCrLf & vbCrLf & "Fakturaavdelingen" & vbCrLf & "%Name"

                .ReceiptText = "Takk for besøket." & vbCrLf & vbCrLf & "Velkommen igjen."
                .Save()
            End With
            With New Customer
                .CustomerNo = 10000
                .Name = "Kontant"
                .Save()
            End With
            With New Employee
                .Name = "Selger 1"
                .Active = True
                .CanChangeDiscount = True
                .CanChangePrice = True
                .Save()
            End With
            ' Kept in variables because the posting groups and Setup.InvoiceFeeVatID need their
            ' IDs after Save.
            Dim VatHigh As New Vat
            VatHigh.AccountSale = 2701
            VatHigh.Name = "Høy sats"
            VatHigh.Percentage = 25D
            VatHigh.Save()

            Dim VatMiddle As New Vat
            VatMiddle.AccountSale = 2703
            VatMiddle.Name = "Middels sats"
            VatMiddle.Percentage = 15D
            VatMiddle.Save()

            With New Vat
                .AccountSale = 2704
                .Name = "Lav sats"
                .Percentage = 12
                .Save()
            End With

            ' One object is reused for all four groups. Each ID is captured right after its Save
            ' and before Clear prepares the object for the next group.
            With New PostingGroup
                .FreeAccount = 2901     'Selger gavekort
                .Name = "Gavekort"
                .VatTax = False
                .Save()
                Dim PostingGroupSetupGiftCard As Integer = .ID

                .Clear()
                .FreeAccount = 2903     'Mottar forhåndsbetaling
                .Name = "Forhåndsbetaling"
                .VatTax = False
                .Save()
                Dim PostingGroupSetupPrePayment As Integer = .ID

                .Clear()
                .FreeAccount = 3100
                .Name = "Takeaway"
                .Account = 3000
                ' The takeaway group gets two revenue accounts, one with the high and one with the
                ' middle VAT rate. The standard group below gets only the high rate.
                .Vat1.ID = VatHigh.ID
                .Account2 = 3030
                .Vat2.ID = VatMiddle.ID
                .VatTax = True
                .Save()
                Dim PostingGroupTakeAway As Integer = .ID

                .Clear()
                .FreeAccount = 3100
                .Name = "Standard"
                .Account = 3000
                .Vat1.ID = VatHigh.ID
                .VatTax = True
                .Save()
                Dim PostingGroupStandard As Integer = .ID

                ' Articles reuse one object the same way. The gift card and prepayment IDs go into
                ' Setup, which is saved only after all fields below are set.
                With New Article
                    'Gavekort
                    .ArticleNo = "100001"
                    .Name = "Gavekort"
                    .PostingGroup.ID = PostingGroupSetupGiftCard
                    .SerialNumbers = SerialNumberType.MatchOnReturn
                    .ExcludeTurnover = True
                    .NoDiscount = True
                    .Save()
                    Setup.GiftCardArticleID = .ID

                    .Clear()
                    .ArticleNo = "100002"
                    .Name = "Forhåndsbetaling"
                    .PostingGroup.ID = PostingGroupSetupPrePayment
                    .Status = ArticleStatusEnum.Passive
                    .NoDiscount = True
                    .Save()
                    Setup.PrePaymentArticleID = .ID
                    Setup.PrePaymentText = "Forhåndsbetaling for ordre "
                    Setup.PrePayedText = "Forhåndsbetalt på ordre "

                    .Clear()
                    .ArticleNo = "100000"
                    .Name = "Diverse"
                    .PostingGroup.ID = PostingGroupStandard
                    .Save()
                End With

            End With
            Setup.CashAccount = 1900
            Setup.CashMachineAccount = 1905
            ' Equals the CustomerNo given to the cash customer created above.
            Setup.CashCustomer = 10000
            Setup.CashWithDrawalAccount = 1901
            Setup.SelviFenDifferenceAccount = 1909
            Setup.RequireFullPayment = True
            Setup.BackupAfterSelvifen = True
            Setup.OrderTotalLayout = OrderTotalLayout.ShowVat
            Setup.DisplayWelcomeLine1 = "-= Velkommen =-"
            Setup.CountedCashVerifyLimit = 100
            Setup.HiddenSelviFen = True
            Setup.GiftAccount = 2901
            Setup.MaxNextArtNo = 999999
            Setup.NextCashJournalNo = 1
            Setup.NextCashSpecificationNo = 1
            Setup.NextInvoiceJournalNo = 1
            Setup.NextInvoiceNo = 1
            Setup.ReturnAccount = 2902
            Setup.RoundingAccount = 7745
            ' Points the invoice fee at the high VAT rate saved earlier in this method.
            Setup.InvoiceFeeVatID = VatHigh.ID
            Setup.InvoiceFeeAccount = 3920
            Setup.InvoiceFeeFreeAccount = 3970
            Setup.ShowCashOrdersOfTodayButton = True
            Setup.ShowEmployeeOnDailyStatistics = True
            Setup.ReducedVatName = "Takeaway"
            Setup.ShowGiftAmount = True
            Setup.ShowReturnAmount = True
            Setup.StandardAccountingBankAccount = 1920
            Setup.BankInterimAccount = 1919
            Setup.AlternativePriceName = "Alt. Utpris"
            Setup.ColorName = "Farge"
            Setup.SizeName = "Størrelse"

            With New PaymentTerm
                .Days = 10
                .Name = "Pr. 10 dager"
                .Save()
            End With

            ITU.MakeBBSCards()

            ' Demo licence values. The licence code further down is computed from several of these
            ' fields, so it has to come after all of them.
            Setup.LicenceNo = "1000"
            Setup.Name = "-= DEMO =-"
            Setup.Name2 = "IKKE GYLDIG KVITTERING"
            Setup.Users = 2
            Setup.MailingAddress = "Apalveien 111"
            Setup.MailingZip = "0371"
            Setup.MailingCity = "Andeby"
            ' The expiry is set one month after the moment this runs.
            Setup.ExpireDate = Now.AddMonths(1)
            Setup.CompanyNo = "123 456 789"
            Setup.Telephone = "400 00 000"
            Setup.CompanyEmail = "post@demo-firma.example"
            Setup.CompanyWeb = "www.demo-firma.example"
            Setup.BankAccount = "1234.56.789012"
            Setup.Logo = My.Resources.HalveMarger_150dpi
            ' Encrypts the concatenation of name, users, address, zip, city, expiry formatted
            ' dd.MM.yyyy and company number, with LicenceNo as the second argument to Encrypt.
            Setup.LicenceCode = Encrypting.Encrypt(Setup.Name & Setup.Users & Setup.MailingAddress & Setup.MailingZip & Setup.MailingCity & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo, Setup.LicenceNo)
            Setup.Save()

            ' Records the executing assembly's version as the database version, then reloads Setup
            ' from the database.
            Database.SetDbVersion(System.Reflection.Assembly.GetExecutingAssembly.GetName().Version)
            Setup.Refresh()
            ' Uses a separate connection, disposed by Using. The first favourite's command text
            ' equals the article number of the "Diverse" article created above.
            Using Sqlcon As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Dim SqlCmd As SqlClient.SqlCommand = Sqlcon.CreateCommand
                Sqlcon.Open()
                SqlCmd.CommandText = "Insert into Favourites (Page, Line, Position, Text, Command, Color, GroupId) values (1, 1, 1, 'Diverse', '100000', 1, 0)"
                SqlCmd.ExecuteNonQuery()
                SqlCmd.CommandText = "Insert into Favourites (Page, Line, Position, Text, Command, Color, GroupId) values (0, 1, 3, 'Retur', '%%$b-', 2, 0)"
                SqlCmd.ExecuteNonQuery()
            End Using
        End If
    End Function


    Public Delegate Sub StatusChangedEventHandler(Status As String)
End Class
