' Fills a new, empty database with the defaults a shop needs before first use. InitDatabase acts
' only when the given Setup has not been saved yet. It creates print and e-mail texts, a cash
' customer, a first seller, three VAT rates, four posting groups, three standard articles and a
' payment term, passing the IDs of earlier records into later ones. It then fills Setup with
' accounts, counters and demo licence data, computes the licence code from those fields, saves
' Setup, records the program version and inserts two favourite buttons. Order matters, because
' each record must be saved before its ID can be read.
Imports PELLANOR
Imports System.Reflection

Partial Public Class Convert

    Enum VersionCheckEnum
        OK
        MustConvertDatabase
        MustDownloadNewVersion
    End Enum

    Public Delegate Sub StatusChangedEventHandler(ByVal Status As String)

    Enum OpenSelviFens
        None
        Orders
        CashWithdrawals
        Deposits
        Selvifens
    End Enum

    ''' <summary>
    ''' Legger inn alle nødvendige data for å lage en database
    ''' </summary>
    ''' <param name="Setup">Sekvens klassen det skal legges inn for</param>
    ''' <remarks></remarks>
    Public Shared Function InitDatabase(ByVal Setup As Setup) As Boolean
        ' A saved Setup means the database is already initialised, so nothing is changed.
        If Setup.ID = 0 Then

            Dim Printing As New SetupPrinting
            With Printing
                .InvoiceLineFontSize = 11
                .PickingListLayout = PickingListLayout.Standard
                .LastTwoOrderIdBold = True
                .PickingListName = "Pakkseddel"
                .InvoiceFeeName = "Ekspedisjonsgebyr"
                .EmailPurchaseSubject = "Bestilling %No fra %Name"
                .EmailPurchaseText = "Hei" & vbNewLine & vbNewLine & _
                 "Her er en bestilling fra oss i PDF format." & vbNewLine & vbNewLine & _
                 "Med vennlig hilsen" & vbNewLine & vbNewLine & _
                 "%EmpName" & vbNewLine & _
                 "%Name" & vbNewLine & _
                 "Kundenr: %CustNo"
                .EmailInvoiceSubject = "%DocumentType %No fra %Name"
                .EmailFirstTimeInvoiceText = "Hei" & vbNewLine & vbNewLine & _
                 "Vedlagt finner du en %documentType fra oss i PDF format." & vbNewLine & vbNewLine & _
                 "Dersom du ønsker å ha den på en annen e-post adresse eller på papir i fremtiden " & _
                 "så send oss en e-post." & vbNewLine & vbNewLine & _
                 "Har du problemer med å få åpnet vedlegget ber vi deg kontakte oss på %Email " & _
                 "eller på telefon %Phone"
                .EmailInvoiceText = "Hei" & vbNewLine & vbNewLine & _
                 "Vedlagt finner du en %documentType fra oss i PDF format." & vbNewLine & vbNewLine & _
                 "Har du problemer med å få åpnet vedlegget ber vi deg kontakte oss på %Email " & _
                 "eller på telefon %Phone"
                .ReceiptText = "Takk for besøket." & vbNewLine & vbNewLine & _
                 "Velkommen igjen."
                .EHFDeliveryMethod = EHFDeliveryMethodEnum.ALTALIO
                .Save()
            End With

            ' Setter opp kontant kunde
            Dim Customer As New Customer
            With Customer
                ' This customer number is used again below as Setup.CashCustomer, so the two
                ' values must stay equal.
                .CustomerNo = 10000
                .Name = "Kontant"
                .Save()
            End With

            ' Setter opp selger 1
            Dim employee As New Employee
            With employee
                .Name = "Selger 1"
                .Active = True
                .CanChangeDiscount = True
                .CanChangePrice = True
                .Save()
            End With

            ' Setter opp en høy sats
            Dim highSats As New Vat
            With highSats
                .AccountSale = 2701
                .Name = "Høy sats"
                .Percentage = 25
                .Save()
            End With
            Dim midSats As New Vat
            With midSats
                .AccountSale = 2703
                .Name = "Middels sats"
                .Percentage = 15
                .Save()
            End With
            Dim LowSats As New Vat
            With LowSats
                .AccountSale = 2704
                .Name = "Lav sats"
                .Percentage = 12
                .Save()
            End With

            ' Lager Postering gruppene fritt, og med moms
            Dim PostingGroup As New PostingGroup
            Dim GiftCardGroupID As Integer
            Dim PrePaymentGroupID As Integer
            Dim StandardGroupID As Integer

            ' Gavekort
            With PostingGroup
                .FreeAccount = 2901
                .Name = "Gavekort"
                .VatTax = False
                .Save()
                GiftCardGroupID = .ID
                .Clear()

                '    Forhåndsbetaling
                .FreeAccount = 2903
                .Name = "Forhåndsbetaling"
                .VatTax = False
                .Save()
                PrePaymentGroupID = .ID
                .Clear()

                ' Standard
                .FreeAccount = 3100
                ' The group named Takeaway carries two VAT rates: high on Account and middle on
                ' Account2. Setup.ReducedVatName below uses the same name.
                .Name = "Takeaway"
                .Account = 3000
                .Vat1.ID = highSats.ID
                .Account2 = 3030
                .Vat2.ID = midSats.ID
                .VatTax = True
                .Save()
                StandardGroupID = .ID
                .Clear()

                ' Høy sats
                .FreeAccount = 3100
                ' This last group is saved but not cleared, so PostingGroup.ID still holds its ID
                ' when the Diverse article is created.
                .Name = "Standard"
                .Account = 3000
                .Vat1.ID = highSats.ID
                .VatTax = True
                .Save()

            End With

            ' Setter gavekort artikkelen
            Dim Article As New Article
            ' Like the posting groups, one Article object is reused and cleared after each save.
            With Article
                .ArticleNo = "100001"
                .Name = "Gavekort"
                .PostingGroup.ID = GiftCardGroupID
                .SerialNumbers = SerialNumberType.MatchOnReturn
                .ExcludeTurnover = True
                .NoDiscount = True
                .Save()
                ' The gift card and prepayment article IDs are put on Setup only after Save has
                ' assigned them.
                Setup.GiftCardArticleID = .ID
                .Clear()
            End With

            ' Lager en forhåndsbetaling artikkel
            With Article
                .ArticleNo = "100002"
                .Name = "Forhåndsbetaling"
                .PostingGroup.ID = PrePaymentGroupID
                .Status = ArticleStatusEnum.Passive
                .NoDiscount = True
                .Save()
                Setup.PrePaymentArticleID = .ID
                Setup.PrePaymentText = "Forhåndsbetaling for ordre "
                Setup.PrePayedText = "Forhåndsbetalt på ordre "
                .Clear()
            End With

            ' Setter Diverse artikkelen
            With Article
                .ArticleNo = "100000"
                .Name = "Diverse"
                ' Trace: after the fourth save PostingGroup still holds the group named Standard,
                ' so Diverse is posted through Standard, not Takeaway.
                .PostingGroup.ID = PostingGroup.ID
                .Save()
            End With

            ' Viktige ting i setup
            Setup.CashAccount = 1900
            Setup.CashMachineAccount = 1905
            ' Matches the CustomerNo of the cash customer created above.
            Setup.CashCustomer = 10000
            Setup.CashWithDrawalAccount = 1901
            Setup.SelviFenDifferenceAccount = 1909
            Setup.RequireFullPayment = True
            Setup.BackupAfterSelvifen = True
            Setup.OrderTotalLayout = OrderTotalLayout.ShowVat

            Setup.DisplayWelcomeLine1 = "-= Velkommen =-"
            Setup.CountedCashVerifyLimit = 100
            Setup.HiddenSelviFen = True

            ' Same account number as the FreeAccount of the gift card posting group.
            Setup.GiftAccount = 2901
            Setup.MaxNextArtNo = 999999
            Setup.NextCashJournalNo = 1
            Setup.NextCashSpecificationNo = 1
            Setup.NextInvoiceJournalNo = 1
            Setup.NextInvoiceNo = 1
            Setup.ReturnAccount = 2902
            Setup.RoundingAccount = 7740

            ' Invoice fees use the high VAT rate created at the start.
            Setup.InvoiceFeeVatID = highSats.ID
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

            Dim term As New PaymentTerm
            With term
                .Days = 10
                .Name = "Pr. 10 dager"
                .Save()
            End With

            ' Lager bonus kort
            ITU.MakeBBSCards()

            ' Setter opp lisens og ekstrafelt
            Setup.LicenceNo = "1000"
            Setup.Name = "-= DEMO =-"
            Setup.Name2 = "IKKE GYLDIG KVITTERING"
            Setup.Users = 2
            Setup.MailingAddress = "Apalveien 111"
            Setup.MailingZip = "0371"
            Setup.MailingCity = "Andeby"
            ' The demo licence expires one month after initialisation.
            Setup.ExpireDate = Now.AddMonths(1)
            Setup.CompanyNo = "123 456 789"
            Setup.Telephone = "400 00 000"
            Setup.CompanyEmail = "post@demofirma.example"
            Setup.CompanyWeb = "www.demofirma.example"
            Setup.BankAccount = "1234.56.789012"

            Setup.Logo = My.Resources.HalveMarger_150dpi

            ' Genererer lisens koden
            Setup.LicenceCode = Encrypting.Encrypt( _
             String.Concat(Setup.Name, Setup.Users, Setup.MailingAddress, Setup.MailingZip, Setup.MailingCity, _
              Setup.ExpireDate.ToString("dd.MM.yyyy"), Setup.CompanyNo), Setup.LicenceNo)

            ' Lagrer setup
            Setup.Save()

            ' The executing assembly's version is recorded as the database version.
            Database.SetDbVersion(Assembly.GetExecutingAssembly.GetName.Version)
            ' Refresher On/Off verdiene slik at feltene ikke blir skjult...
            Setup.Refresh()

            ' Legger inn diverse artikkel som favoritt
            Using Sql As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Dim Cmd As SqlClient.SqlCommand = Sql.CreateCommand
                Sql.Open()
                Cmd.CommandText = "Insert into Favourites (Page, Line, Position, Text, Command, Color, GroupId) " & _
                 "values (1, 1, 1, 'Diverse', '100000', 1, 0)"
                Cmd.ExecuteNonQuery()
                Cmd.CommandText = "Insert into Favourites (Page, Line, Position, Text, Command, Color, GroupId) " & _
                 "values (0, 1, 3, 'Retur', '%%$b-', 2, 0)"
                Cmd.ExecuteNonQuery()
            End Using


        End If

    End Function


End Class
