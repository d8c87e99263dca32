' Turns a sales order into a UBL XML document and delivers it by the method set in the printing
' setup. A negative order total produces a credit note and any other total an invoice. WriteEhf
' validates the order, asks GetEhfInvoice or GetEhfCreditNote for the object tree, serializes it
' into one memory stream and hands that stream to the gateway, local-folder, FTP, SFTP or SCP
' branch. Both builders share GetTaxCategory, RoundWithReminder, GetOnlyDigits and the
' company-number parsers, so a change to any of these helpers alters invoices and credit notes
' alike. TestLogin parses the path and uses the credentials the same way to check a connection
' without sending anything.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports C1.C1Pdf
Imports PELLANOR
Imports DRANEVEX.EHF
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports RestSharp

''' <summary>
''' Holds only Shared members and keeps no state between calls. Each document is built from the
''' order, setup and printing setup passed in, plus values read from RegionalInfo and from a new
''' SetupPrinting or SetupFactoring created where the builders need them.
''' </summary>
Public Class UBL
    ''' <summary>
    ''' Returns String.Empty when the document was built and handed over; otherwise it returns a
    ''' Norwegian message for the user. Failures while naming, serializing or transferring the
    ''' file are caught and turned into text. The pdf argument is optional: when it is Nothing,
    ''' no PDF attachment is embedded. Order matters here: validation runs before Nothing setups
    ''' are replaced with defaults, and the stream is rewound after serialization and before any
    ''' delivery branch reads it.
    ''' </summary>
    Public Shared Function WriteEhf(order As Order, setup As Setup, setupPrinting As SetupPrinting, pdf As C1PdfDocument) As String
        ' Collects every validation problem before returning, so the user sees all of them at
        ' once. Each later message is appended after a CRLF, so an order with no Deres Ref and
        ' no customer company number gives a two-line result.
        Dim strError As String = Nothing
        If String.IsNullOrWhiteSpace(order.YourRef) Then
            strError = "EHF krever Deres Ref på ordren."
        End If
        ' The customer's company number becomes its electronic address in the document, so an
        ' order without one is refused. The check only looks for non-blank text: a number with
        ' no digits at all still passes it.
        If String.IsNullOrWhiteSpace(order.GetCustomer.CompanyNo) Then
            If String.IsNullOrWhiteSpace(strError) Then
                strError = "EHF krever organisasjonsnummer på mottaker."
            Else
                strError &= vbCrLf & "EHF krever organisasjonsnummer på mottaker."
            End If
        End If
        ' An order flagged as a group invoice is rejected here, together with any problems
        ' found above.
        If order.GroupInvoice Then
            If String.IsNullOrWhiteSpace(strError) Then
                strError = "Kan ikke sende samlefaktura som EHF."
            Else
                strError &= vbCrLf & "Kan ikke sende samlefaktura som EHF."
            End If
        End If
        ' Nothing is built or sent when any rule failed; the combined text goes straight back
        ' to the caller.
        If Not String.IsNullOrWhiteSpace(strError) Then
            Return strError
        End If
        ' Defaults are created only after validation, so a Nothing setup never hides a
        ' validation message. From here on, both builders can read fields on these objects
        ' without checking the objects for Nothing.
        If setup Is Nothing Then setup = New Setup
        If setupPrinting Is Nothing Then setupPrinting = New SetupPrinting

        ' The culture follows the customer's language, not the user's. As a result, the
        ' localized Department, ProjectNo and SerialNo labels written into accounting-cost
        ' fields appear in the receiver's language.
        Dim Culture As CultureInfo = RegionalInfo.GetCultureInfo(order.GetCustomer.Language)

        ' The whole document lives in memory. One UTF-8 writer feeds the serializer, and the
        ' same stream is later read by whichever delivery branch runs, so a file is written to
        ' disk only in the local-folder case.
        Using ms As New MemoryStream
            Using sw As New StreamWriter(ms, Encoding.UTF8)
                Dim FileName As String

                ' A negative order total selects the credit-note schema and builder; a zero or
                ' positive total produces an invoice. The credit-note builder negates the
                ' order's amounts before writing them.
                If order.Amount < 0 Then
                    ' Binds the cac and cbc prefixes to the two UBL common-component
                    ' namespaces, so elements serialize with those prefixes instead of
                    ' generated ones.
                    Dim xns As New XmlSerializerNamespaces
                    xns.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                    xns.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

                    Dim xs As New XmlSerializer(GetType(DRANEVEX.EHF.CreditNoteType))
                    ' Without a configured pattern, the name is "CN" plus the invoice number;
                    ' for example, invoice 1234 gives CN1234.xml.
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFInvoiceName) Then
                        FileName = "CN" & order.InvoiceNo & ".xml"
                    Else
                        Try
                            ' The configured pattern is a composite format string: {0}
                            ' receives the invoice number and {1} the letter K for credit
                            ' notes (F for invoices below). For example, the pattern
                            ' "EHF_{1}{0}.xml" yields EHF_K1234.xml. A pattern with an index
                            ' above 1 or an unbalanced brace throws a FormatException, and the
                            ' call ends with the file-name message.
                            FileName = String.Format(setupPrinting.EHFInvoiceName, order.InvoiceNo, "K")
                        Catch ex As Exception
                            Return "Kunne ikke generere filnavnet til EHF filen. Sjekk oppsettet ditt"
                        End Try
                    End If
                    ' The credit-note tree is built and serialized inside one Try, so an
                    ' exception from GetEhfCreditNote itself also surfaces here, with its
                    ' message appended in parentheses.
                    Try
                        xs.Serialize(sw, GetEhfCreditNote(order, setup, Culture, pdf, setupPrinting), xns)
                    Catch ex As Exception
                        Return "Kunne ikke generere EHF kreditnotaen (" & ex.Message & ")"
                    End Try
                Else
                    Dim xns As New XmlSerializerNamespaces
                    xns.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                    xns.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

                    Dim xs As New XmlSerializer(GetType(DRANEVEX.EHF.InvoiceType))
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFInvoiceName) Then
                        ' The default invoice name is "I" plus the invoice number, for example
                        ' I1234.xml.
                        FileName = "I" & order.InvoiceNo & ".xml"
                    Else
                        Try
                            FileName = String.Format(setupPrinting.EHFInvoiceName, order.InvoiceNo, "F")
                        Catch ex As Exception
                            Return "Kunne ikke generere filnavnet til EHF filen. Sjekk oppsettet ditt"
                        End Try
                    End If
                    Try
                        ' The same handling applies to invoices: a failure in the builder or
                        ' the serializer ends the call before any delivery is attempted.
                        xs.Serialize(sw, GetEhfInvoice(order, setup, Culture, pdf, setupPrinting), xns)
                    Catch ex As Exception
                        Return "Kunne ikke generere EHF fakturaen (" & ex.Message & ")"
                    End Try
                End If

                ' Rewinds to the first byte, so the reader, CopyTo and the SSH upload calls
                ' all start at the beginning of the serialized XML. Without this step they
                ' would start at the end of the stream and find nothing left to read.
                ms.Position = 0

                ' A delivery method with no Case below falls through: nothing is sent, and the
                ' function still returns String.Empty.
                Select Case setupPrinting.EHFDeliveryMethod
                    Case EHFDeliveryMethodEnum.ALTALIO
                        Try
                            ' A new RestSharp client is created for each call, and the XML
                            ' travels as a text/xml request body.
                            Dim client As New RestClient("https://ehf-gateway.example")
                            Dim request As New RestRequest("api/ehf/submissions/xml", Method.POST)
                            request.AddHeader("x-pckinvoice", "YOUR_API_KEY")
                            ' The printing setup's invoice path field is reused here as the
                            ' value of the report header. For the other delivery methods, the
                            ' same field holds a folder or a host.
                            request.AddHeader("x-report-email", setupPrinting.EHFInvoicePath)
                            Dim XmlString As String
                            ' Reads the whole stream back as a string for the request body.
                            ' Disposing the reader also closes the memory stream it wraps.
                            Using sr As New StreamReader(ms, Encoding.UTF8)
                                XmlString = sr.ReadToEnd
                            End Using
                            request.AddParameter("text/xml", XmlString, ParameterType.RequestBody)

                            ' RestSharp deserializes the JSON body into SendResult. A request
                            ' that got no HTTP reply has status code 0, which goes to the
                            ' ErrorMessage branch below.
                            Dim response As IRestResponse(Of SendResult) = client.Execute(Of SendResult)(request)
                            ' The status enum is compared numerically, so any 2xx code counts
                            ' as accepted at the HTTP level; the body then decides success.
                            If response.StatusCode >= 200 AndAlso response.StatusCode < 300 Then
                                ' A 2xx reply whose body could not be mapped leaves Data as
                                ' Nothing and is reported as having no response from the
                                ' server.
                                If response.Data Is Nothing Then
                                    Return "Klarte ikke å sende EHF filen: Ingen respons fra server"
                                ElseIf Not response.Data.IsSuccess Then
                                    Return String.Format("Faktura {0} feilet: {1}", order.InvoiceNo, response.Data.ErrorMessage)
                                End If
                            Else
                                ' A non-2xx reply or a failed request is reported with
                                ' RestSharp's ErrorMessage text.
                                Return String.Format("Klarte ikke å sende EHF filen: {0}", response.ErrorMessage)
                            End If
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen (" & ex.Message & ")"
                        End Try
                    ' The target folder comes from the invoice path field. File.Create
                    ' overwrites an existing file of the same name, so sending the same
                    ' invoice number again replaces the earlier XML.
                    Case EHFDeliveryMethodEnum.SaveLocally
                        Try
                            ' If the name pattern produces a rooted path, Path.Combine returns
                            ' that path as it stands and the configured folder plays no part.
                            Using stream As Stream = File.Create(Path.Combine(setupPrinting.EHFInvoicePath, FileName))
                                ms.CopyTo(stream)
                            End Using
                        Catch ex As Exception
                            Return "Klarte ikke å lagre EHF filen ned lokalt (" & ex.Message & ")"
                        End Try
                    ' The Ftp object is given the server, user and password, and the stream
                    ' returned by UploadFile receives the whole document before CloseStream is
                    ' called. An exception at any of these steps ends the call with the FTP
                    ' message.
                    Case EHFDeliveryMethodEnum.FTP
                        Try
                            Dim ftp As New Ftp
                            ftp.Server = setupPrinting.EHFInvoicePath
                            ftp.User = setupPrinting.EHFUserName
                            ftp.Password = setupPrinting.EHFPassword
                            ms.CopyTo(ftp.UploadFile(FileName))
                            ftp.CloseStream()
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen med FTP (" & ex.Message & ")"
                        End Try
                    Case EHFDeliveryMethodEnum.SFTP
                        Try
                            Dim uri As Uri = Nothing
                            Try
                                If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("sftp://") Then
                                    uri = New Uri("sftp://" & setupPrinting.EHFInvoicePath.Trim)
                                Else
                                    uri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                                End If
                            Catch ex As Exception
                                ' A value that Uri cannot parse is turned into a
                                ' WarningException with a readable hint about the expected
                                ' format. The outer Catch then returns that hint inside the
                                ' SFTP message.
                                Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med sftp:// eller kun adressen direkte med eller uten port bak :")
                            End Try

                            If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                                Using client As New SftpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                                    client.Connect()
                                    ' Uploads from the stream's current position, which is 0
                                    ' after the rewind. FileName is passed as the remote path,
                                    ' so a name without a directory lands in the session's
                                    ' working directory.
                                    client.UploadFile(ms, FileName)
                                End Using
                            Else
                                ' The key is stored as text in the setup, so it is turned into
                                ' a UTF-8 byte stream for PrivateKeyFile to parse. A key that
                                ' fails to parse, or a wrong passphrase, throws and is
                                ' reported through the SFTP message.
                                Using pks As New MemoryStream(Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                                    Using keyCert As New PrivateKeyFile(pks, setupPrinting.EHFPassword)
                                        Using client As New SftpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, keyCert)
                                            client.Connect()
                                            client.UploadFile(ms, FileName)
                                        End Using
                                    End Using
                                End Using
                            End If
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen med SFTP (" & ex.Message & ")"
                        End Try
                    Case EHFDeliveryMethodEnum.SCP
                        Try
                            Dim uri As Uri = Nothing
                            Try
                                If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("scp://") Then
                                    uri = New Uri("scp://" & setupPrinting.EHFInvoicePath.Trim)
                                Else
                                    uri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                                End If
                            Catch ex As Exception
                                Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med scp:// eller kun adressen direkte med eller uten port bak :")
                            End Try

                            If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                                Using client As New ScpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                                    client.Connect()
                                    client.Upload(ms, FileName)
                                End Using
                            Else
                                Using pks As New MemoryStream(Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                                    Using keyCert As New PrivateKeyFile(pks, setupPrinting.EHFPassword)
                                        Using client As New ScpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, keyCert)
                                            client.Connect()
                                            client.Upload(ms, FileName)
                                        End Using
                                    End Using
                                End Using
                            End If
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen med SCP (" & ex.Message & ")"
                        End Try
                End Select
            End Using
        End Using
        ' Reached after a successful gateway reply, after a completed file transfer, or when
        ' no branch handles the delivery method.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks the configured delivery settings without sending a document. On success it
    ''' returns a listing of names joined by CRLF, or a confirmation text for SCP. On failure it
    ''' returns a message. For the gateway method and any other unhandled value it returns
    ''' Nothing. Success and failure are both plain text, so the result is meant to be shown
    ''' rather than tested.
    ''' </summary>
    Public Shared Function TestLogin(setupPrinting As SetupPrinting) As String
        Select Case setupPrinting.EHFDeliveryMethod
            Case EHFDeliveryMethodEnum.SaveLocally
                Try
                    ' Lists the files in the configured local folder. An empty folder gives an
                    ' empty string, which is the same value WriteEhf returns on success.
                    Return Join(IO.Directory.GetFiles(setupPrinting.EHFInvoicePath), vbCrLf)
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene fra lokal katalog (" & ex.Message & ")"
                End Try
            Case EHFDeliveryMethodEnum.FTP
                Try
                    Dim ftp As New Ftp
                    ftp.Server = setupPrinting.EHFInvoicePath
                    ftp.User = setupPrinting.EHFUserName
                    ftp.Password = setupPrinting.EHFPassword
                    ' The FTP listing targets the directory part of the file-name pattern, not
                    ' the path field. A pattern with no directory, such as "{0}.xml", gives an
                    ' empty directory name.
                    Return ftp.ListDirectory(IO.Path.GetDirectoryName(setupPrinting.EHFInvoiceName))
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene på FTP (" & ex.Message & ")"
                End Try
            ' Parses the path exactly as WriteEhf does for SFTP, so the test resolves the same
            ' host and port that sending uses.
            Case EHFDeliveryMethodEnum.SFTP
                Try
                    Dim uri As Uri = Nothing
                    Try
                        If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("sftp://") Then
                            uri = New Uri("sftp://" & setupPrinting.EHFInvoicePath.Trim)
                        Else
                            uri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                        End If
                    Catch ex As Exception
                        Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med sftp:// eller kun adressen direkte med eller uten port bak :")
                    End Try

                    If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                        Using client As New SftpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                            client.Connect()
                            Dim l As New List(Of String)
                            ' With password login, the listing uses the directory part of the
                            ' file-name pattern. Each entry's FullName is collected and the
                            ' names are joined by CRLF.
                            For Each sftp As SftpFile In client.ListDirectory(IO.Path.GetDirectoryName(setupPrinting.EHFInvoiceName))
                                l.Add(sftp.FullName)
                            Next
                            Return Join(l.ToArray, vbCrLf)
                        End Using
                    Else
                        Using pks As New MemoryStream(Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                            Using keyCert As New PrivateKeyFile(pks, setupPrinting.EHFPassword)
                                Using client As New SftpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, keyCert)
                                    client.Connect()
                                    Dim l As New List(Of String)
                                    ' With key login, the session's current directory "." is
                                    ' listed.
                                    For Each sftp As SftpFile In client.ListDirectory(".")
                                        l.Add(sftp.FullName)
                                    Next
                                    Return Join(l.ToArray, vbCrLf)
                                End Using
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene med SFTP (" & ex.Message & ")"
                End Try
            ' In this branch the parse sits outside the connection Try. The WarningException
            ' for an unreadable path therefore reaches the caller as an exception instead of
            ' coming back as text.
            Case EHFDeliveryMethodEnum.SCP
                Dim uri As Uri = Nothing
                Try
                    If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("scp://") Then
                        uri = New Uri("scp://" & setupPrinting.EHFInvoicePath.Trim)
                    Else
                        uri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                    End If
                Catch ex As Exception
                    Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med scp:// eller kun adressen direkte med eller uten port bak :")
                End Try
                Try
                    ' SCP offers no directory listing, so a successful Connect is the whole
                    ' test and a fixed confirmation is returned. Leaving the Using blocks
                    ' disconnects the client.
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                        Using client As New ScpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                            client.Connect()
                            Return "SCP klarte å koble seg opp til serveren (SCP har ingen funksjon for å liste opp filer)"
                        End Using
                    Else
                        Using pks As New MemoryStream(Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                            Using keyCert As New PrivateKeyFile(pks, setupPrinting.EHFPassword)
                                Using client As New ScpClient(uri.Host, If(uri.IsDefaultPort, 22, uri.Port), setupPrinting.EHFUserName, keyCert)
                                    client.Connect()
                                    Return "SCP klarte å koble seg opp til serveren (SCP har ingen funksjon for å liste opp filer)"
                                End Using
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    ' Connection failures, including authentication and key-parsing errors,
                    ' come back as the SCP message text.
                    Return "Klarte ikke å sende EHF filen med SCP (" & ex.Message & ")"
                End Try
        End Select
        ' Reached only for delivery methods that have no Case above, such as the gateway.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the complete invoice object tree from the order, section by section: header,
    ''' attachments, supplier and customer parties, delivery, payment means, monetary totals,
    ''' invoice fee, VAT breakdown and lines. Later sections read values written by earlier
    ''' ones. The document currency feeds every currencyID, the rounded totals feed the total
    ''' VAT, and isVatRegistered from the supplier section decides every tax category. Amounts
    ''' pass through Order.GetCurrencyValue before rounding.
    ''' </summary>
    Private Shared Function GetEhfInvoice(Order As Order, setup As Setup, Culture As CultureInfo, pdf As C1PdfDocument, setupPrinting As SetupPrinting) As InvoiceType
        ' Guards against a Nothing printing setup, whose InvoiceText is read further down in
        ' the F-skatt check.
        If setupPrinting Is Nothing Then setupPrinting = New SetupPrinting

        Dim FaktOne As New InvoiceType
        ' These customization and profile identifiers are written verbatim on every invoice.
        ' The credit-note builder writes the same pair, so a change has to be made in both
        ' places.
        FaktOne.CustomizationID = New CustomizationIDType
        FaktOne.CustomizationID.Value = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
        FaktOne.ProfileID = New ProfileIDType
        FaktOne.ProfileID.Value = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
        FaktOne.ID = New IDType
        ' The invoice number is the document ID, and the issue and due dates come straight
        ' from the order.
        FaktOne.ID.Value = Order.InvoiceNo
        FaktOne.IssueDate = New IssueDateType
        FaktOne.IssueDate.Value = Order.InvoiceDate
        FaktOne.DueDate = New DueDateType
        FaktOne.DueDate.Value = Order.DueDate
        FaktOne.InvoiceTypeCode = New InvoiceTypeCodeType
        ' The invoice type code is fixed; the credit-note builder writes its own code instead.
        FaktOne.InvoiceTypeCode.Value = "380"
        ' The first additional reference carries the order ID with scheme VN and document type
        ' 130. Every invoice therefore has at least one additional reference, even without a
        ' PDF.
        FaktOne.AdditionalDocumentReference = {New DocumentReferenceType}
        FaktOne.AdditionalDocumentReference(0).ID = New IDType
        FaktOne.AdditionalDocumentReference(0).ID.schemeID = "VN"
        FaktOne.AdditionalDocumentReference(0).ID.Value = Order.ID
        FaktOne.AdditionalDocumentReference(0).DocumentTypeCode = New DocumentTypeCodeType
        FaktOne.AdditionalDocumentReference(0).DocumentTypeCode.Value = "130"
        ' When a rendered PDF is supplied, the reference array grows to two entries. The PDF
        ' is saved into memory and embedded as bytes with a file name such as Faktura1234.pdf.
        If pdf IsNot Nothing Then
            Array.Resize(FaktOne.AdditionalDocumentReference, 2)
            FaktOne.AdditionalDocumentReference(1) = New DocumentReferenceType
            FaktOne.AdditionalDocumentReference(1).ID = New IDType
            FaktOne.AdditionalDocumentReference(1).ID.Value = "Faktura " & Order.InvoiceNo
            FaktOne.AdditionalDocumentReference(1).DocumentDescription = {New DocumentDescriptionType}
            FaktOne.AdditionalDocumentReference(1).DocumentDescription(0).Value = "commercial invoice"
            FaktOne.AdditionalDocumentReference(1).Attachment = New AttachmentType
            FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject = New EmbeddedDocumentBinaryObjectType
            Using ms As New MemoryStream
                pdf.Save(ms)
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.Value = ms.ToArray
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.mimeCode = "application/pdf"
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.filename = "Faktura" & Order.InvoiceNo & ".pdf"
            End Using
        End If
        ' Order.Info becomes a single header note, and only when it has text.
        If Not String.IsNullOrWhiteSpace(Order.Info) Then
            FaktOne.Note = {New NoteType}
            FaktOne.Note(0).Value = Order.Info
        End If
        ' An exchange rate of 0 marks a local-currency order: the local ISO code is used,
        ' falling back to NOK when none is configured. Any other rate uses the order's own
        ' currency code. This value is copied into every currencyID below.
        FaktOne.DocumentCurrencyCode = New DocumentCurrencyCodeType
        If Order.ExchangeRate = 0 Then
            If String.IsNullOrWhiteSpace(RegionalInfo.LocalCurrencyISO) Then
                FaktOne.DocumentCurrencyCode.Value = "NOK"
            Else
                FaktOne.DocumentCurrencyCode.Value = RegionalInfo.LocalCurrencyISO
            End If
        Else
            FaktOne.DocumentCurrencyCode.Value = Order.CurrencyISO
        End If
        ' Department and project are joined into one accounting-cost text separated by two
        ' spaces, for example "<Department>: Sales  <ProjectNo>: 12 Build". The labels come
        ' from the localized resources in the customer's culture.
        If Order.Department.ID > 0 OrElse Order.Project.ID > 0 Then
            FaktOne.AccountingCost = New AccountingCostType
            If Order.Department.ID > 0 Then
                FaktOne.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture) & ": " & Order.Department.Name
            End If
            If Order.Project.ID > 0 Then
                If String.IsNullOrWhiteSpace(FaktOne.AccountingCost.Value) Then
                    FaktOne.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                Else
                    FaktOne.AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                End If
            End If
        End If
        ' WriteEhf requires YourRef, so on that path the buyer reference is always present.
        ' The same text is reused as the customer contact name below.
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            FaktOne.BuyerReference = New BuyerReferenceType
            FaktOne.BuyerReference.Value = Order.YourRef
        End If
        ' An order without a reference gets the text NA as its order reference ID. The
        ' sales-order ID is the internal order ID.
        FaktOne.OrderReference = New OrderReferenceType
        FaktOne.OrderReference.ID = New IDType
        If String.IsNullOrWhiteSpace(Order.Reference) Then
            FaktOne.OrderReference.ID.Value = "NA"
        Else
            FaktOne.OrderReference.ID.Value = Order.Reference
        End If
        FaktOne.OrderReference.SalesOrderID = New SalesOrderIDType
        FaktOne.OrderReference.SalesOrderID.Value = Order.ID

        ' The supplier's electronic address is the digits of the company number, with a scheme
        ' chosen from its prefix or digit count. For example, "NO 987654321 MVA" gives
        ' 987654321 with scheme 0192.
        FaktOne.AccountingSupplierParty = New SupplierPartyType
        FaktOne.AccountingSupplierParty.Party = New PartyType
        FaktOne.AccountingSupplierParty.Party.EndpointID = New EndpointIDType
        FaktOne.AccountingSupplierParty.Party.EndpointID.Value = GetOnlyDigits(setup.CompanyNo)
        FaktOne.AccountingSupplierParty.Party.EndpointID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)

        ' With a GLN configured, the supplier gets two identifications: the company number
        ' first and the GLN second, with scheme 0088. Without a GLN, only the company number
        ' is listed.
        If Not String.IsNullOrWhiteSpace(setup.Gln) Then
            FaktOne.AccountingSupplierParty.Party.PartyIdentification = {New PartyIdentificationType, New PartyIdentificationType}
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID.Value = setup.Gln
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID.schemeID = "0088"
        Else
            FaktOne.AccountingSupplierParty.Party.PartyIdentification = {New PartyIdentificationType}
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
        End If
        ' The supplier address comes straight from the setup's mailing fields. Its country is
        ' inferred from the company number rather than read from a stored country.
        FaktOne.AccountingSupplierParty.Party.PartyName = {New PartyNameType}
        FaktOne.AccountingSupplierParty.Party.PartyName(0).Name = New NameType1
        FaktOne.AccountingSupplierParty.Party.PartyName(0).Name.Value = setup.Name
        FaktOne.AccountingSupplierParty.Party.PostalAddress = New AddressType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.StreetName = New StreetNameType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.StreetName.Value = setup.MailingAddress
        FaktOne.AccountingSupplierParty.Party.PostalAddress.PostalZone = New PostalZoneType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.PostalZone.Value = setup.MailingZip
        FaktOne.AccountingSupplierParty.Party.PostalAddress.CityName = New CityNameType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.CityName.Value = setup.MailingCity
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country = New CountryType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType
        ' The country code follows the same rules as the scheme; for example, a company number
        ' with exactly 10 digits gives SE.
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode.Value = GetCountryCodeFromCompanyNo(setup.CompanyNo)
        ' VAT registration is inferred rather than stored. A company number containing "mva"
        ' in any letter case, or one that resolves to Sweden, counts as registered. The flag
        ' drives GetTaxCategory for the fee, the VAT subtotals and every line.
        Dim isVatRegistered As Boolean = False
        If setup.CompanyNo.ToLower.Contains("mva") Then
            isVatRegistered = True
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme = {New PartyTaxSchemeType}
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New CompanyIDType
            ' The VAT identifier is rebuilt from the digits; for example, "987654321MVA" gives
            ' NO987654321MVA.
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "NO" & GetOnlyDigits(setup.CompanyNo) & "MVA"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        ElseIf GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
            isVatRegistered = True
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme = {New PartyTaxSchemeType}
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New CompanyIDType
            ' The Swedish identifier wraps the digits; for example, company number 5561234567
            ' gives SE556123456701.
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "SE" & GetOnlyDigits(setup.CompanyNo) & "01"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        End If
        ' A TAX scheme entry is appended after any VAT entry. Array.Resize creates the array
        ' when it is still Nothing, so the new entry sits at index 0 when no VAT entry exists
        ' and at index 1 otherwise.
        If setup.CompanyNo.ToLower.Contains("foretaksregisteret") Then
            Array.Resize(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme, If(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length) + 1)
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New PartyTaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Foretaksregisteret"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        ElseIf setupPrinting.InvoiceText.ToLower.Contains("godkänd för f-skatt") Then
            Array.Resize(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme, If(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length) + 1)
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New PartyTaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Godkänd för F-skatt"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        End If
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity = {New PartyLegalEntityType}
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName = New RegistrationNameType
        ' Name2 becomes the registered name only when it ends with " AS", space included.
        ' Otherwise setup.Name, the same value used as the party name, is written again.
        If setup.Name2.EndsWith(" AS") Then
            FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name2
        Else
            FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name
        End If
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID = New CompanyIDType
        ' The legal entity repeats the company-number digits and scheme, so the endpoint, the
        ' first identification and the legal entity all carry the same supplier identifier.
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(setup.CompanyNo)
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
        ' The seller contact is the order's employee. Phone and e-mail fall back to the
        ' company's values when the employee has none, and are left out when both are empty.
        FaktOne.AccountingSupplierParty.Party.Contact = New ContactType
        FaktOne.AccountingSupplierParty.Party.Contact.Name = New NameType1
        FaktOne.AccountingSupplierParty.Party.Contact.Name.Value = Order.Employee.Name
        If String.IsNullOrWhiteSpace(Order.Employee.Phone) Then
            If Not String.IsNullOrWhiteSpace(setup.Telephone) Then
                FaktOne.AccountingSupplierParty.Party.Contact.Telephone = New TelephoneType
                FaktOne.AccountingSupplierParty.Party.Contact.Telephone.Value = setup.Telephone
            End If
        Else
            FaktOne.AccountingSupplierParty.Party.Contact.Telephone = New TelephoneType
            FaktOne.AccountingSupplierParty.Party.Contact.Telephone.Value = Order.Employee.Phone
        End If
        If String.IsNullOrWhiteSpace(Order.Employee.Email) Then
            If Not String.IsNullOrWhiteSpace(setup.CompanyEmail) Then
                FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail = New ElectronicMailType
                FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = setup.CompanyEmail
            End If
        Else
            FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail = New ElectronicMailType
            FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = Order.Employee.Email
        End If

        'Kjøper
        FaktOne.AccountingCustomerParty = New CustomerPartyType
        FaktOne.AccountingCustomerParty.Party = New PartyType
        FaktOne.AccountingCustomerParty.Party.EndpointID = New EndpointIDType
        ' The customer's electronic address uses the digits of its company number, with a
        ' scheme taken from the mailing country: no country (ID 0) or NO gives 0192, SE gives
        ' 0007, DK gives 0096, and any other country leaves the scheme unset. WriteEhf rejects
        ' orders without a customer company number, so on that path this block runs.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            FaktOne.AccountingCustomerParty.Party.EndpointID = New EndpointIDType
            FaktOne.AccountingCustomerParty.Party.EndpointID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            ' MailingCountry.ID 0 means no country was chosen, which is treated like Norway.
            ' Alpha2 is upper-cased before comparing, so "se" also matches.
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0096"
            End If
        End If
        ' The customer identification is the internal customer number, not the company number.
        FaktOne.AccountingCustomerParty.Party.PartyIdentification = {New PartyIdentificationType}
        FaktOne.AccountingCustomerParty.Party.PartyIdentification(0).ID = New IDType
        FaktOne.AccountingCustomerParty.Party.PartyIdentification(0).ID.Value = Order.GetCustomer.CustomerNo
        FaktOne.AccountingCustomerParty.Party.PartyName = {New PartyNameType}
        FaktOne.AccountingCustomerParty.Party.PartyName(0).Name = New NameType1
        FaktOne.AccountingCustomerParty.Party.PartyName(0).Name.Value = Order.GetCustomer.Name
        FaktOne.AccountingCustomerParty.Party.PostalAddress = New AddressType
        ' Customer address parts are written only when they have text, so blank fields are
        ' left out of the XML.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingAddress) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.StreetName = New StreetNameType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.StreetName.Value = Order.GetCustomer.MailingAddress
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingZip) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.PostalZone = New PostalZoneType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.PostalZone.Value = Order.GetCustomer.MailingZip
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCity) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.CityName = New CityNameType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.CityName.Value = Order.GetCustomer.MailingCity
        End If
        FaktOne.AccountingCustomerParty.Party.PostalAddress.Country = New CountryType
        FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType
        ' A blank country code falls back to NO.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCountry.Alpha2) Then FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = Order.GetCustomer.MailingCountry.Alpha2 Else FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity = {New PartyLegalEntityType}
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName = New RegistrationNameType
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName.Value = Order.GetCustomer.Name
        ' The legal-entity company ID repeats the endpoint digits and the same
        ' country-to-scheme mapping.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID = New CompanyIDType
            FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0096"
            End If
        End If
        ' The customer contact name is the order's YourRef text.
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            FaktOne.AccountingCustomerParty.Party.Contact = New ContactType
            FaktOne.AccountingCustomerParty.Party.Contact.Name = New NameType1
            FaktOne.AccountingCustomerParty.Party.Contact.Name.Value = Order.YourRef
        End If

        ' The delivery date falls back from the order's delivery date to the invoice date and
        ' then to the current time. For example, an order with neither date set is stamped
        ' with Now.
        FaktOne.Delivery = {New DeliveryType}
        FaktOne.Delivery(0).ActualDeliveryDate = New ActualDeliveryDateType
        FaktOne.Delivery(0).ActualDeliveryDate.Value = Order.DeliveryDate.GetValueOrDefault(Order.InvoiceDate.GetValueOrDefault(Now))
        FaktOne.Delivery(0).DeliveryParty = New PartyType
        FaktOne.Delivery(0).DeliveryLocation = New LocationType1
        FaktOne.Delivery(0).DeliveryLocation.Address = New AddressType
        FaktOne.Delivery(0).DeliveryLocation.Address.Country = New CountryType
        FaktOne.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode = New IdentificationCodeType
        ' A filled delivery name means the order carries its own delivery address. Each part
        ' is written only when it has text, and the country is written as NO for every such
        ' address.
        If Not String.IsNullOrWhiteSpace(Order.DeliveryName) Then
            FaktOne.Delivery(0).DeliveryParty.PartyName = {New PartyNameType}
            FaktOne.Delivery(0).DeliveryParty.PartyName(0).Name = New NameType1
            FaktOne.Delivery(0).DeliveryParty.PartyName(0).Name.Value = Order.DeliveryName
            If Not String.IsNullOrWhiteSpace(Order.DeliveryAddress1) Then
                FaktOne.Delivery(0).DeliveryLocation.Address.StreetName = New StreetNameType
                FaktOne.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.DeliveryAddress1
            End If
            If Not String.IsNullOrWhiteSpace(Order.DeliveryZip) Then
                FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone = New PostalZoneType
                FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.DeliveryZip
            End If
            If Not String.IsNullOrWhiteSpace(Order.DeliveryCity) Then
                FaktOne.Delivery(0).DeliveryLocation.Address.CityName = New CityNameType
                FaktOne.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.DeliveryCity
            End If

            FaktOne.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = "NO"
        Else
            ' Without a delivery name, the customer itself is the delivery party. Its visiting
            ' address is used when one is set, otherwise its mailing address. The country
            ' comes from the mailing country, with NO as the fallback.
            FaktOne.Delivery(0).DeliveryParty.PartyName = {New PartyNameType}
            FaktOne.Delivery(0).DeliveryParty.PartyName(0).Name = New NameType1
            FaktOne.Delivery(0).DeliveryParty.PartyName(0).Name.Value = Order.Customer.Name
            If String.IsNullOrWhiteSpace(Order.Customer.VisitingAddress) Then
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingAddress) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.StreetName = New StreetNameType
                    FaktOne.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.Customer.MailingAddress
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingZip) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone = New PostalZoneType
                    FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.Customer.MailingZip
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingCity) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.CityName = New CityNameType
                    FaktOne.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.Customer.MailingCity
                End If
            Else
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingAddress) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.StreetName = New StreetNameType
                    FaktOne.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.Customer.VisitingAddress
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingZip) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone = New PostalZoneType
                    FaktOne.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.Customer.VisitingZip
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingCity) Then
                    FaktOne.Delivery(0).DeliveryLocation.Address.CityName = New CityNameType
                    FaktOne.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.Customer.VisitingCity
                End If
            End If
            If String.IsNullOrWhiteSpace(Order.Customer.MailingCountry.Alpha2) Then
                FaktOne.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = "NO"
            Else
                FaktOne.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = Order.Customer.MailingCountry.Alpha2
            End If
        End If

        ' Only foreign-currency orders look up the currency record, whose IBAN and BIC can
        ' carry payment details for that currency.
        Dim currency As Currency = Nothing
        If Order.ExchangeRate <> 0 Then currency = Order.GetCurrency

        ' A foreign-currency order without factoring, whose currency has an IBAN, gets an IBAN
        ' payment entry built from the currency record: code 30 for a Swedish supplier, 31
        ' otherwise. Every other order goes to the domestic branch below. This branch writes
        ' its entry at index 1 after growing the array.
        If Order.ExchangeRate <> 0 AndAlso Not Order.Factoring AndAlso currency IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(currency.IBAN) Then
            ReDim Preserve FaktOne.PaymentMeans(2)
            FaktOne.PaymentMeans(1) = New PaymentMeansType
            FaktOne.PaymentMeans(1).PaymentMeansCode = New PaymentMeansCodeType
            If GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
                FaktOne.PaymentMeans(1).PaymentMeansCode.Value = "30"
            Else
                FaktOne.PaymentMeans(1).PaymentMeansCode.Value = "31"
            End If
            ' The KID, when present, is also the payment ID for the currency account.
            If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                FaktOne.PaymentMeans(1).PaymentID = {New PaymentIDType}
                FaktOne.PaymentMeans(1).PaymentID(0).Value = Order.KidCode
            End If
            FaktOne.PaymentMeans(1).PayeeFinancialAccount = New FinancialAccountType
            FaktOne.PaymentMeans(1).PayeeFinancialAccount.ID = New IDType
            ' Spaces are removed and letters upper-cased; for example, "ab12 3456 78" becomes
            ' AB12345678.
            FaktOne.PaymentMeans(1).PayeeFinancialAccount.ID.Value = currency.IBAN.Replace(" ", "").ToUpper
            If Not String.IsNullOrWhiteSpace(currency.BIC) Then
                FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = currency.BIC
            End If
        Else
            ' The domestic branch starts with one payment entry using code 31; for Swedish
            ' suppliers it is switched to 30 below.
            FaktOne.PaymentMeans = {New PaymentMeansType}
            FaktOne.PaymentMeans(0).PaymentMeansCode = New PaymentMeansCodeType
            FaktOne.PaymentMeans(0).PaymentMeansCode.Value = "31"  '30 Credit transfer (That is, bank transfer. A payment made through a credit given by a bank to the payer’s bank for crediting the beneficiary’s account with the beneficiary’s bank, which may be the same as the payer’s bank.) • 31 Debit transfer (That is, giro. A direct debit from the payer’s account based on the beneficiary’s request.)

            If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                FaktOne.PaymentMeans(0).PaymentID = {New PaymentIDType}
                FaktOne.PaymentMeans(0).PaymentID(0).Value = Order.KidCode
            End If
            ' With factoring, the payment goes to the factoring company. A new SetupFactoring
            ' supplies the payee name and account, and only the digits of the account are
            ' written.
            If Order.Factoring Then
                Dim f As New SetupFactoring
                ' Surrounding spaces are trimmed from the factoring account before the digit
                ' and hyphen tests below look at it.
                Dim PayerAccount As String = f.BankAccount.Trim
                If Not String.IsNullOrWhiteSpace(f.Name) Then
                    FaktOne.PayeeParty = New PartyType
                    FaktOne.PayeeParty.PartyName = {New PartyNameType}
                    FaktOne.PayeeParty.PartyName(0).Name = New NameType1
                    FaktOne.PayeeParty.PartyName(0).Name.Value = f.Name
                End If
                ' A factoring account with no digits leaves PayeeFinancialAccount unset.
                If Not String.IsNullOrWhiteSpace(GetOnlyDigits(PayerAccount)) Then
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount = New FinancialAccountType
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount.ID = New IDType
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount.ID.Value = GetOnlyDigits(PayerAccount)
                End If
                ' For a Swedish supplier, the account format picks the branch ID. Fewer than 7
                ' digits, or a hyphen just before the last character, means SE:PLUSGIRO.
                ' Otherwise, a hyphen with 7 or 8 digits means SE:BANKGIRO. For example,
                ' "12345-6" (6 digits) gives plusgiro and "123-4567" (7 digits, hyphen
                ' elsewhere) gives bankgiro. AndAlso binds tighter than OrElse, which is what
                ' groups the hyphen test with the length test.
                If GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
                    FaktOne.PaymentMeans(0).PaymentMeansCode.Value = "30"
                    If GetOnlyDigits(PayerAccount).Length < 7 OrElse GetOnlyDigits(PayerAccount).Length > 1 AndAlso PayerAccount.Substring(PayerAccount.Length - 2, 1) = "-" Then
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = "SE:PLUSGIRO"
                    ElseIf PayerAccount.Contains("-") AndAlso (GetOnlyDigits(PayerAccount).Length = 7 OrElse GetOnlyDigits(PayerAccount).Length = 8) Then
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = "SE:BANKGIRO"
                    End If
                End If
            Else
                ' Without factoring, the setup's bank account is used, again reduced to its
                ' digits.
                Dim PayerAccount As String = setup.BankAccount.Trim
                If Not String.IsNullOrWhiteSpace(GetOnlyDigits(PayerAccount)) Then
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount = New FinancialAccountType
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount.ID = New IDType
                    FaktOne.PaymentMeans(0).PayeeFinancialAccount.ID.Value = GetOnlyDigits(PayerAccount)
                End If
                ' The plusgiro and bankgiro rules of the factoring branch are applied to the
                ' setup's bank account.
                If GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
                    FaktOne.PaymentMeans(0).PaymentMeansCode.Value = "30"
                    If GetOnlyDigits(PayerAccount).Length < 7 OrElse GetOnlyDigits(PayerAccount).Length > 1 AndAlso PayerAccount.Substring(PayerAccount.Length - 2, 1) = "-" Then
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = "SE:PLUSGIRO"
                    ElseIf PayerAccount.Contains("-") AndAlso (GetOnlyDigits(PayerAccount).Length = 7 OrElse GetOnlyDigits(PayerAccount).Length = 8) Then
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                        FaktOne.PaymentMeans(0).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = "SE:BANKGIRO"
                    End If
                End If
            End If
            ' A configured supplier IBAN adds a payment entry at index 1 next to the domestic
            ' one. It repeats the KID and adds the BIC as the branch when one is set.
            If Not String.IsNullOrWhiteSpace(setup.IBAN) Then
                ReDim Preserve FaktOne.PaymentMeans(2)
                FaktOne.PaymentMeans(1) = New PaymentMeansType
                FaktOne.PaymentMeans(1).PaymentMeansCode = New PaymentMeansCodeType
                If GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
                    FaktOne.PaymentMeans(1).PaymentMeansCode.Value = "30"
                Else
                    FaktOne.PaymentMeans(1).PaymentMeansCode.Value = "31"
                End If
                If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                    FaktOne.PaymentMeans(1).PaymentID = {New PaymentIDType}
                    FaktOne.PaymentMeans(1).PaymentID(0).Value = Order.KidCode
                End If
                FaktOne.PaymentMeans(1).PayeeFinancialAccount = New FinancialAccountType
                FaktOne.PaymentMeans(1).PayeeFinancialAccount.ID = New IDType
                ' The supplier IBAN is normalized the same way as the currency IBAN: spaces
                ' removed, letters upper-cased.
                FaktOne.PaymentMeans(1).PayeeFinancialAccount.ID.Value = setup.IBAN.Replace(" ", "").ToUpper
                If Not String.IsNullOrWhiteSpace(setup.BIC) Then
                    FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch = New BranchType
                    FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New IDType
                    FaktOne.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = setup.BIC
                End If
            End If
        End If

        ' Non-deductible VAT is treated as part of the net amount. It is added to the line and
        ' tax-exclusive totals and reported below as a 0 % subtotal. With no such
        ' specification, the added amount is 0.
        Dim VatSpecifications As List(Of VatSpecification) = Order.VatSpecification
        Dim notDecuctable = VatSpecification.GetNotDecuctable(VatSpecifications)
        Dim notDeductableVat As Decimal = If(notDecuctable Is Nothing, 0, notDecuctable.Vat)

        ' The totals are chained. LineExtension = net + non-deductible VAT − invoice fee;
        ' TaxExclusive = net + non-deductible VAT; TaxInclusive = Payable = order amount. Each
        ' is converted and rounded half away from zero. For example, net 1 000, fee 50, no
        ' non-deductible VAT and amount 1 250 give 950, 1 000, 1 250 and 1 250, so the line
        ' total plus the fee equals the tax-exclusive total.
        FaktOne.LegalMonetaryTotal = New MonetaryTotalType
        FaktOne.LegalMonetaryTotal.LineExtensionAmount = New LineExtensionAmountType
        FaktOne.LegalMonetaryTotal.LineExtensionAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.NetAmount + notDeductableVat - Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.LineExtensionAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount = New TaxExclusiveAmountType
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.NetAmount + notDeductableVat), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount = New TaxInclusiveAmountType
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.PayableAmount = New PayableAmountType
        FaktOne.LegalMonetaryTotal.PayableAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.PayableAmount.currencyID = FaktOne.DocumentCurrencyCode.Value

        ' A non-zero invoice fee becomes a document-level charge or allowance. Its reason text
        ' comes from a new SetupPrinting, not from the printing setup passed in.
        If Order.InvoiceFeeAmount <> 0 Then
            FaktOne.AllowanceCharge = {New AllowanceChargeType}
            FaktOne.AllowanceCharge(0).ChargeIndicator = New ChargeIndicatorType
            FaktOne.AllowanceCharge(0).AllowanceChargeReason = {New AllowanceChargeReasonType}
            Dim sp As New SetupPrinting
            FaktOne.AllowanceCharge(0).AllowanceChargeReason(0).Value = sp.InvoiceFeeName
            FaktOne.AllowanceCharge(0).Amount = New AmountType2
            FaktOne.AllowanceCharge(0).Amount.currencyID = FaktOne.DocumentCurrencyCode.Value

            ' A negative fee is written as an allowance with reason code 95 and a positive
            ' amount; for example, fee −50 gives allowance 50 and AllowanceTotalAmount 50.
            If Order.InvoiceFeeAmount < 0 Then
                FaktOne.AllowanceCharge(0).ChargeIndicator.Value = False
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode = New AllowanceChargeReasonCodeType
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "95"

                FaktOne.AllowanceCharge(0).Amount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)

                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount = New AllowanceTotalAmountType
                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            Else
                ' A positive fee is a charge with reason code HD; for example, fee 50 gives
                ' charge 50 and ChargeTotalAmount 50.
                FaktOne.AllowanceCharge(0).ChargeIndicator.Value = True
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode = New AllowanceChargeReasonCodeType
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "HD"

                FaktOne.AllowanceCharge(0).Amount.Value = Decimal.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)

                FaktOne.LegalMonetaryTotal.ChargeTotalAmount = New ChargeTotalAmountType
                FaktOne.LegalMonetaryTotal.ChargeTotalAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                FaktOne.LegalMonetaryTotal.ChargeTotalAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            End If

            ' The fee's tax category uses the Normal VAT type with the fee's VAT rate, and
            ' category O omits the percent. For example, a 25 % fee gives S with 25, and a 0 %
            ' fee from a registered supplier gives E with 0.
            FaktOne.AllowanceCharge(0).TaxCategory = {New TaxCategoryType}
            FaktOne.AllowanceCharge(0).TaxCategory(0).ID = New IDType
            FaktOne.AllowanceCharge(0).TaxCategory(0).ID.Value = GetTaxCategory(Order.InvoiceFeeVat, VatTypeEnum.Normal, isVatRegistered)
            If FaktOne.AllowanceCharge(0).TaxCategory(0).ID.Value <> "O" Then
                FaktOne.AllowanceCharge(0).TaxCategory(0).Percent = New PercentType1
                FaktOne.AllowanceCharge(0).TaxCategory(0).Percent.Value = Decimal.Round(Order.InvoiceFeeVat, 2, MidpointRounding.AwayFromZero)
            End If
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme = New TaxSchemeType
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID = New IDType
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID.Value = "VAT"
        End If

        ' The total VAT is derived from the already rounded totals rather than summed from the
        ' subtotals. For example, 1 250 − 1 000 = 250, so it matches the monetary totals
        ' exactly.
        FaktOne.TaxTotal = {New TaxTotalType}
        FaktOne.TaxTotal(0).TaxAmount = New TaxAmountType
        FaktOne.TaxTotal(0).TaxAmount.Value = FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.Value - FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.Value
        FaktOne.TaxTotal(0).TaxAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        ' There is one subtotal per VAT specification. An empty list gives a zero-length
        ' array, because the declared upper bound is −1.
        Dim tstArray((VatSpecifications.Count - 1)) As TaxSubtotalType
        FaktOne.TaxTotal(0).TaxSubtotal = tstArray
        For v As Integer = 0 To VatSpecifications.Count - 1
            FaktOne.TaxTotal(0).TaxSubtotal(v) = New TaxSubtotalType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount = New TaxableAmountType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount = New TaxAmountType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory = New TaxCategoryType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent = New PercentType1

            ' Non-deductible specifications report their full amount as taxable, with 0 % and
            ' 0 tax, matching how that VAT was folded into the net totals above.
            If VatSpecifications(v).VatType = VatTypeEnum.NotDecuctable Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.Value = Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Amount), 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent.Value = Decimal.Zero
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.Value = Decimal.Zero
            Else
                ' Other specifications report the converted base and VAT, each rounded half
                ' away from zero, with the percentage rounded to two decimals.
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.Value = Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Base), 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent.Value = Decimal.Round(VatSpecifications(v).Percentage, 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.Value = Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Vat), 2, MidpointRounding.AwayFromZero)
            End If
            ' Subtotal amounts take the currency of the tax total, which is the document
            ' currency.
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.currencyID = FaktOne.TaxTotal(0).TaxAmount.currencyID
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.currencyID = FaktOne.TaxTotal(0).TaxAmount.currencyID

            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID = New IDType

            ' Categories E and O carry a fixed Norwegian exemption reason; S and Z carry none.
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = GetTaxCategory(VatSpecifications(v).Percentage, VatSpecifications(v).VatType, isVatRegistered)
            If FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = "E" Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason = {New TaxExemptionReasonType}
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason(0).Value = "Fritt salg"
            ElseIf FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = "O" Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason = {New TaxExemptionReasonType}
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason(0).Value = "Ikke mva pliktig"
            End If
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme = New TaxSchemeType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme.ID = New IDType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme.ID.Value = "VAT"
        Next
        ' When the document currency differs from the local one, a second tax total gives the
        ' VAT in local currency. It takes Order.VatAmount without conversion or rounding, and
        ' TaxCurrencyCode names the local currency.
        If FaktOne.DocumentCurrencyCode.Value <> RegionalInfo.LocalCurrencyISO Then
            ReDim Preserve FaktOne.TaxTotal(1)
            FaktOne.TaxTotal(1) = New TaxTotalType
            FaktOne.TaxTotal(1).TaxAmount = New TaxAmountType
            FaktOne.TaxTotal(1).TaxAmount.Value = Order.VatAmount
            FaktOne.TaxTotal(1).TaxAmount.currencyID = RegionalInfo.LocalCurrencyISO
            FaktOne.TaxCurrencyCode = New TaxCurrencyCodeType
            FaktOne.TaxCurrencyCode.Value = RegionalInfo.LocalCurrencyISO
        End If
        ' The line array has one slot per order line, and a skipped line leaves its slot as
        ' Nothing. Line IDs are the position plus one, so skipped lines leave gaps in the
        ' numbering, for example IDs 1, 2, 4.
        Dim invoiceLineType(Order.OrderLines.Count - 1) As InvoiceLineType
        Dim reminder As Decimal = 0
        For i As Integer = 0 To Order.OrderLines.Count - 1
            ' A line is kept when its article is visible on invoices, or when it carries a
            ' non-zero net amount even though its article is hidden.
            If Not Order.OrderLines(i).Article.HideOnInvoice OrElse Order.OrderLines(i).NetAmount <> 0 Then
                invoiceLineType(i) = New InvoiceLineType
                invoiceLineType(i).ID = New IDType
                invoiceLineType(i).ID.Value = i + 1
                If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Info) Then
                    invoiceLineType(i).Note = {New NoteType}
                    invoiceLineType(i).Note(0).Value = Order.OrderLines(i).Info
                End If
                invoiceLineType(i).InvoicedQuantity = New InvoicedQuantityType
                ' The unit code comes from the article unit's code when the unit exists and
                ' the code has text; otherwise the fixed code NAR is used.
                invoiceLineType(i).InvoicedQuantity.Value = Order.OrderLines(i).Count
                If Order.OrderLines(i).Article.Unit.ID = 0 OrElse String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.Unit.UNECERec20) Then
                    invoiceLineType(i).InvoicedQuantity.unitCode = "NAR"
                Else
                    invoiceLineType(i).InvoicedQuantity.unitCode = Order.OrderLines(i).Article.Unit.UNECERec20
                End If
                invoiceLineType(i).LineExtensionAmount = New LineExtensionAmountType
                ' Contribution lines report the line's Amount; all others report its
                ' NetAmount. RoundWithReminder carries each line's rounding residue into the
                ' next, so the sum of line amounts stays close to the unrounded total.
                If Order.OrderLines(i).VatBase = VatBase.Contribution Then
                    invoiceLineType(i).LineExtensionAmount.Value = RoundWithReminder(Order.GetCurrencyValue(Order.OrderLines(i).Amount), reminder)
                Else
                    invoiceLineType(i).LineExtensionAmount.Value = RoundWithReminder(Order.GetCurrencyValue(Order.OrderLines(i).NetAmount), reminder)
                End If
                invoiceLineType(i).LineExtensionAmount.currencyID = FaktOne.DocumentCurrencyCode.Value

                ' A line gets an accounting cost when it has serial numbers, or when its
                ' project differs from the order's project and the setup does not suppress
                ' this. When both apply, the parts are joined with two spaces, as in the
                ' header.
                If Order.OrderLines(i).SerialNumbers.Count > 0 OrElse (Order.OrderLines(i).Project.ID <> Order.Project.ID AndAlso Not setup.NoOrderdocumentsCashOrder) Then
                    invoiceLineType(i).AccountingCost = New AccountingCostType
                    If Order.OrderLines(i).Project.ID <> Order.Project.ID AndAlso Not setup.NoOrderdocumentsCashOrder Then
                        invoiceLineType(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.OrderLines(i).Project.ProjectNo & " " & Order.OrderLines(i).Project.Name
                    End If
                    If Order.OrderLines(i).SerialNumbers.Count > 0 Then
                        If String.IsNullOrWhiteSpace(invoiceLineType(i).AccountingCost.Value) Then
                            ' Serial numbers come from SerialNumbersString, placed after the
                            ' localized SerialNo label.
                            invoiceLineType(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                        Else
                            invoiceLineType(i).AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                        End If
                    End If
                End If

                ' The discount amount is rebuilt from the rounded line amount: at 20 % with a
                ' line amount of 80 it is 80 / 0.8 − 80 = 20. A 100 % discount would divide by
                ' zero that way, so it uses net price × quantity instead, for example 50 × 2 =
                ' 100.
                Dim lineDiscount As Decimal = 0
                If Order.OrderLines(i).Discount <> 0 Then
                    invoiceLineType(i).AllowanceCharge = {New AllowanceChargeType}
                    invoiceLineType(i).AllowanceCharge(0).ChargeIndicator = New ChargeIndicatorType
                    invoiceLineType(i).AllowanceCharge(0).Amount = New AmountType2
                    invoiceLineType(i).AllowanceCharge(0).AllowanceChargeReason = {New AllowanceChargeReasonType}
                    ' The reason text shows the percentage with up to two decimals, for
                    ' example "12.5% discount". The decimal separator follows the current
                    ' culture.
                    invoiceLineType(i).AllowanceCharge(0).AllowanceChargeReason(0).Value = Order.OrderLines(i).Discount.ToString("0.##") & "% discount"
                    invoiceLineType(i).AllowanceCharge(0).Amount.currencyID = FaktOne.DocumentCurrencyCode.Value
                    If Order.OrderLines(i).Discount = 100 Then
                        lineDiscount = Decimal.Round(Order.GetCurrencyValue(Order.OrderLines(i).NetPrice * Order.OrderLines(i).Count), 2, MidpointRounding.AwayFromZero)
                    Else
                        lineDiscount = Decimal.Round((invoiceLineType(i).LineExtensionAmount.Value / (1 - Order.OrderLines(i).Discount / 100)) - invoiceLineType(i).LineExtensionAmount.Value, 2, MidpointRounding.AwayFromZero)
                    End If

                    ' A positive result is written as an allowance. A negative discount
                    ' percentage gives a negative result, which is written as a charge with
                    ' the sign removed.
                    If lineDiscount > 0 Then
                        invoiceLineType(i).AllowanceCharge(0).ChargeIndicator.Value = False
                        invoiceLineType(i).AllowanceCharge(0).Amount.Value = lineDiscount
                    Else
                        invoiceLineType(i).AllowanceCharge(0).ChargeIndicator.Value = True
                        invoiceLineType(i).AllowanceCharge(0).Amount.Value = -lineDiscount
                    End If
                    ' The percentage is kept as the multiplier, and the base amount is rebuilt
                    ' as amount / (percent / 100); for example, 20 / 0.2 = 100.
                    invoiceLineType(i).AllowanceCharge(0).MultiplierFactorNumeric = New MultiplierFactorNumericType
                    invoiceLineType(i).AllowanceCharge(0).MultiplierFactorNumeric.Value = Order.OrderLines(i).Discount
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount = New BaseAmountType
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount.Value = Math.Round((invoiceLineType(i).AllowanceCharge(0).Amount.Value / (Order.OrderLines(i).Discount / 100)), 2, MidpointRounding.AwayFromZero)
                End If

                invoiceLineType(i).Item = New ItemType
                invoiceLineType(i).Item.Name = New NameType1
                invoiceLineType(i).Item.Name.Value = Order.OrderLines(i).Description
                invoiceLineType(i).Item.SellersItemIdentification = New ItemIdentificationType
                invoiceLineType(i).Item.SellersItemIdentification.ID = New IDType
                invoiceLineType(i).Item.SellersItemIdentification.ID.Value = Order.OrderLines(i).ArticleNo
                ' A standard item ID is added only for a valid GTIN-13. The size/colour EAN is
                ' tried first, then the article's first EAN, both with scheme 0088.
                If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).SizeColor.EanNoString) AndAlso Ean.IsGTIN13(Order.OrderLines(i).SizeColor.EanNoString) Then
                    invoiceLineType(i).Item.StandardItemIdentification = New ItemIdentificationType
                    invoiceLineType(i).Item.StandardItemIdentification.ID = New IDType
                    invoiceLineType(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).SizeColor.EanNoString
                    invoiceLineType(i).Item.StandardItemIdentification.ID.schemeID = "0088"
                ElseIf Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.FirstEanNo) AndAlso Ean.IsGTIN13(Order.OrderLines(i).Article.FirstEanNo) Then
                    invoiceLineType(i).Item.StandardItemIdentification = New ItemIdentificationType
                    invoiceLineType(i).Item.StandardItemIdentification.ID = New IDType
                    invoiceLineType(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).Article.FirstEanNo
                    invoiceLineType(i).Item.StandardItemIdentification.ID.schemeID = "0088"
                End If
                ' The line's VAT base is cast to the VAT type enum. GetTaxCategory therefore
                ' decides a Normal base by its percentage and maps any other base to Z or O.
                ' Contribution lines report 0 % even when the line has a VAT rate.
                invoiceLineType(i).Item.ClassifiedTaxCategory = {New TaxCategoryType}
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID = New IDType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID.Value = GetTaxCategory(Order.OrderLines(i).VatPercentage, CType(Order.OrderLines(i).VatBase, VatTypeEnum), isVatRegistered)
                If invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID.Value <> "O" Then
                    invoiceLineType(i).Item.ClassifiedTaxCategory(0).Percent = New PercentType1
                    invoiceLineType(i).Item.ClassifiedTaxCategory(0).Percent.Value = If(Order.OrderLines(i).VatBase = VatBase.Contribution, 0, Order.OrderLines(i).VatPercentage)
                End If
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme = New TaxSchemeType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID = New IDType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID.Value = "VAT"

                ' For example, a line amount of 80 with a discount of 20 on 4 units gives (80
                ' + 20) / 4 = 25. With a 100 % discount, the converted net price is used
                ' directly. A zero quantity makes the division throw, and WriteEhf reports
                ' that as a generation error.
                invoiceLineType(i).Price = New PriceType
                invoiceLineType(i).Price.PriceAmount = New PriceAmountType
                If Order.OrderLines(i).Discount = 100 Then
                    invoiceLineType(i).Price.PriceAmount.Value = Order.GetCurrencyValue(Order.OrderLines(i).NetPrice)
                ElseIf Order.OrderLines(i).Discount <> 0 Then
                    invoiceLineType(i).Price.PriceAmount.Value = (invoiceLineType(i).LineExtensionAmount.Value + lineDiscount) / invoiceLineType(i).InvoicedQuantity.Value 'reversert fra linjeberegningen
                Else
                    invoiceLineType(i).Price.PriceAmount.Value = invoiceLineType(i).LineExtensionAmount.Value / invoiceLineType(i).InvoicedQuantity.Value
                End If
                invoiceLineType(i).Price.PriceAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
            End If
        Next
        ' The whole slot array, including any Nothing entries for skipped lines, becomes the
        ' invoice's line list.
        FaktOne.InvoiceLine = invoiceLineType
        Return FaktOne
    End Function
    ''' <summary>
    ''' Rounds to two decimals and carries the leftover into the next call through the ByRef
    ''' reminder, so a run of values rounds to a total close to the exact sum. For example,
    ''' 10.004 three times gives 10.00 (leftover 0.004), then 10.01 (10.008, leftover −0.002),
    ''' then 10.00 (10.002, leftover 0.002): 30.01 against an exact 30.012. The caller owns the
    ''' reminder and starts it at 0 for each document.
    ''' </summary>
    Private Shared Function RoundWithReminder(value As Decimal, ByRef reminder As Decimal) As Decimal
        ' Decimal.Round with two arguments uses banker's rounding, so an exact midpoint such
        ' as 0.125 becomes 0.12. The totals use AwayFromZero instead.
        Dim Round = decimal.Round(value + reminder, 2)
        reminder = (value + reminder) - Round
        Return Round
    End Function

    ''' <summary>
    ''' Builds the credit-note tree from an order with a negative total, following the same
    ''' sections as GetEhfInvoice. Amounts and quantities are negated before they are written,
    ''' and the fee's allowance and charge roles are swapped to match. The header has no due
    ''' date, and the buyer reference comes before the accounting cost. Totals, VAT and line
    ''' calculations are written out again here rather than shared with the invoice builder.
    ''' </summary>
    Private Shared Function GetEhfCreditNote(Order As Order, setup As Setup, Culture As CultureInfo, pdf As C1PdfDocument, setupPrinting As SetupPrinting) As CreditNoteType
        If setupPrinting Is Nothing Then setupPrinting = New SetupPrinting

        Dim FaktOne As New CreditNoteType
        FaktOne.CustomizationID = New CustomizationIDType
        FaktOne.CustomizationID.Value = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
        FaktOne.ProfileID = New ProfileIDType
        FaktOne.ProfileID.Value = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
        FaktOne.ID = New IDType
        FaktOne.ID.Value = Order.InvoiceNo
        FaktOne.IssueDate = New IssueDateType
        FaktOne.IssueDate.Value = Order.InvoiceDate

        ' The credit-note type code is fixed and differs from the invoice's code.
        FaktOne.CreditNoteTypeCode = New CreditNoteTypeCodeType
        FaktOne.CreditNoteTypeCode.Value = "381"

        If Not String.IsNullOrWhiteSpace(Order.Info) Then
            FaktOne.Note = {New NoteType}
            FaktOne.Note(0).Value = Order.Info
        End If
        FaktOne.DocumentCurrencyCode = New DocumentCurrencyCodeType
        ' The currency is chosen as for invoices: a rate of 0 means local currency with a NOK
        ' fallback; any other rate means the order's currency.
        If Order.ExchangeRate = 0 Then
            If String.IsNullOrWhiteSpace(RegionalInfo.LocalCurrencyISO) Then
                FaktOne.DocumentCurrencyCode.Value = "NOK"
            Else
                FaktOne.DocumentCurrencyCode.Value = RegionalInfo.LocalCurrencyISO
            End If
        Else
            FaktOne.DocumentCurrencyCode.Value = Order.CurrencyISO
        End If
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            FaktOne.BuyerReference = New BuyerReferenceType
            FaktOne.BuyerReference.Value = Order.YourRef
        End If
        If Order.Department.ID > 0 OrElse Order.Project.ID > 0 Then
            FaktOne.AccountingCost = New AccountingCostType
            If Order.Department.ID > 0 Then
                FaktOne.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture) & ": " & Order.Department.Name
            End If
            If Order.Project.ID > 0 Then
                If String.IsNullOrWhiteSpace(FaktOne.AccountingCost.Value) Then
                    FaktOne.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                Else
                    FaktOne.AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                End If
            End If
        End If
        FaktOne.OrderReference = New OrderReferenceType
        FaktOne.OrderReference.ID = New IDType
        If String.IsNullOrWhiteSpace(Order.Reference) Then
            FaktOne.OrderReference.ID.Value = "NA"
        Else
            FaktOne.OrderReference.ID.Value = Order.Reference
        End If
        FaktOne.OrderReference.SalesOrderID = New SalesOrderIDType
        FaktOne.OrderReference.SalesOrderID.Value = Order.ID

        ' Uses the same order reference and optional PDF embedding as the invoice, with the
        ' attachment named like Kreditnota1234.pdf.
        FaktOne.AdditionalDocumentReference = {New DocumentReferenceType}
        FaktOne.AdditionalDocumentReference(0).ID = New IDType
        FaktOne.AdditionalDocumentReference(0).ID.schemeID = "VN"
        FaktOne.AdditionalDocumentReference(0).ID.Value = Order.ID
        FaktOne.AdditionalDocumentReference(0).DocumentTypeCode = New DocumentTypeCodeType
        FaktOne.AdditionalDocumentReference(0).DocumentTypeCode.Value = "130"
        If pdf IsNot Nothing Then
            Array.Resize(FaktOne.AdditionalDocumentReference, 2)
            FaktOne.AdditionalDocumentReference(1) = New DocumentReferenceType
            FaktOne.AdditionalDocumentReference(1).ID = New IDType
            FaktOne.AdditionalDocumentReference(1).ID.Value = "Kreditnota " & Order.InvoiceNo
            FaktOne.AdditionalDocumentReference(1).DocumentDescription = {New DocumentDescriptionType}
            FaktOne.AdditionalDocumentReference(1).DocumentDescription(0).Value = "credit note"
            FaktOne.AdditionalDocumentReference(1).Attachment = New AttachmentType
            FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject = New EmbeddedDocumentBinaryObjectType
            Using ms As New MemoryStream
                pdf.Save(ms)
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.Value = ms.ToArray
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.mimeCode = "application/pdf"
                FaktOne.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.filename = "Kreditnota" & Order.InvoiceNo & ".pdf"
            End Using
        End If


        ' The supplier block repeats the invoice builder's logic: endpoint and identifications
        ' from the company number, optional GLN, address from the setup, and a country
        ' inferred from the company number.
        FaktOne.AccountingSupplierParty = New SupplierPartyType
        FaktOne.AccountingSupplierParty.Party = New PartyType
        FaktOne.AccountingSupplierParty.Party.EndpointID = New EndpointIDType
        FaktOne.AccountingSupplierParty.Party.EndpointID.Value = GetOnlyDigits(setup.CompanyNo)
        FaktOne.AccountingSupplierParty.Party.EndpointID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
        If Not String.IsNullOrWhiteSpace(setup.Gln) Then
            FaktOne.AccountingSupplierParty.Party.PartyIdentification = {New PartyIdentificationType, New PartyIdentificationType}
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID.Value = setup.Gln
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(1).ID.schemeID = "0088"
        Else
            FaktOne.AccountingSupplierParty.Party.PartyIdentification = {New PartyIdentificationType}
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            FaktOne.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)
        End If
        FaktOne.AccountingSupplierParty.Party.PartyName = {New PartyNameType}
        FaktOne.AccountingSupplierParty.Party.PartyName(0).Name = New NameType1
        FaktOne.AccountingSupplierParty.Party.PartyName(0).Name.Value = setup.Name
        FaktOne.AccountingSupplierParty.Party.PostalAddress = New AddressType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.StreetName = New StreetNameType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.StreetName.Value = setup.MailingAddress
        FaktOne.AccountingSupplierParty.Party.PostalAddress.PostalZone = New PostalZoneType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.PostalZone.Value = setup.MailingZip
        FaktOne.AccountingSupplierParty.Party.PostalAddress.CityName = New CityNameType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.CityName.Value = setup.MailingCity
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country = New CountryType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType
        FaktOne.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode.Value = GetCountryCodeFromCompanyNo(setup.CompanyNo)
        ' VAT registration is inferred as in the invoice builder: "mva" in the company number,
        ' or a company number that resolves to Sweden.
        Dim isVatRegistered As Boolean = False
        If setup.CompanyNo.ToLower.Contains("mva") Then
            isVatRegistered = True
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme = {New PartyTaxSchemeType}
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "NO" & GetOnlyDigits(setup.CompanyNo) & "MVA"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        ElseIf GetCountryCodeFromCompanyNo(setup.CompanyNo) = "SE" Then
            isVatRegistered = True
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme = {New PartyTaxSchemeType}
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "SE" & GetOnlyDigits(setup.CompanyNo) & "01"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        End If
        If setup.CompanyNo.ToLower.Contains("foretaksregisteret") Then
            Array.Resize(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme, If(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length) + 1)
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New PartyTaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Foretaksregisteret"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        ElseIf setupPrinting.InvoiceText.ToLower.Contains("godkänd för f-skatt") Then
            Array.Resize(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme, If(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length) + 1)
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New PartyTaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New CompanyIDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Godkänd för F-skatt"
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New TaxSchemeType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New IDType
            FaktOne.AccountingSupplierParty.Party.PartyTaxScheme(FaktOne.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        End If
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity = {New PartyLegalEntityType}
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName = New RegistrationNameType
        ' Here Name2 is used when its last two characters are AS, with no space required
        ' before them.
        If setup.Name2.EndsWith("AS") Then
            FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name2
        Else
            FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name
        End If
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID = New CompanyIDType
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(setup.CompanyNo)
        FaktOne.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.schemeID = GetSchemeFromCompanyNo(setup.CompanyNo)

        FaktOne.AccountingSupplierParty.Party.Contact = New ContactType
        FaktOne.AccountingSupplierParty.Party.Contact.Name = New NameType1
        FaktOne.AccountingSupplierParty.Party.Contact.Name.Value = Order.Employee.Name
        If String.IsNullOrWhiteSpace(Order.Employee.Phone) Then
            If Not String.IsNullOrWhiteSpace(setup.Telephone) Then
                FaktOne.AccountingSupplierParty.Party.Contact.Telephone = New TelephoneType
                FaktOne.AccountingSupplierParty.Party.Contact.Telephone.Value = setup.Telephone
            End If
        Else
            FaktOne.AccountingSupplierParty.Party.Contact.Telephone = New TelephoneType
            FaktOne.AccountingSupplierParty.Party.Contact.Telephone.Value = Order.Employee.Phone
        End If
        If String.IsNullOrWhiteSpace(Order.Employee.Email) Then
            If Not String.IsNullOrWhiteSpace(setup.CompanyEmail) Then
                FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail = New ElectronicMailType
                FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = setup.CompanyEmail
            End If
        Else
            FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail = New ElectronicMailType
            FaktOne.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = Order.Employee.Email
        End If

        'Kjøper
        FaktOne.AccountingCustomerParty = New CustomerPartyType
        FaktOne.AccountingCustomerParty.Party = New PartyType
        FaktOne.AccountingCustomerParty.Party.EndpointID = New EndpointIDType
        ' The customer's endpoint and legal-entity IDs use the same country-to-scheme mapping
        ' as the invoice.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            FaktOne.AccountingCustomerParty.Party.EndpointID = New EndpointIDType
            FaktOne.AccountingCustomerParty.Party.EndpointID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                FaktOne.AccountingCustomerParty.Party.EndpointID.schemeID = "0096"
            End If
        End If
        FaktOne.AccountingCustomerParty.Party.PartyIdentification = {New PartyIdentificationType}
        FaktOne.AccountingCustomerParty.Party.PartyIdentification(0).ID = New IDType
        FaktOne.AccountingCustomerParty.Party.PartyIdentification(0).ID.Value = Order.GetCustomer.CustomerNo
        FaktOne.AccountingCustomerParty.Party.PartyName = {New PartyNameType}
        FaktOne.AccountingCustomerParty.Party.PartyName(0).Name = New NameType1
        FaktOne.AccountingCustomerParty.Party.PartyName(0).Name.Value = Order.GetCustomer.Name
        FaktOne.AccountingCustomerParty.Party.PostalAddress = New AddressType
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingAddress) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.StreetName = New StreetNameType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.StreetName.Value = Order.GetCustomer.MailingAddress
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingZip) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.PostalZone = New PostalZoneType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.PostalZone.Value = Order.GetCustomer.MailingZip
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCity) Then
            FaktOne.AccountingCustomerParty.Party.PostalAddress.CityName = New CityNameType
            FaktOne.AccountingCustomerParty.Party.PostalAddress.CityName.Value = Order.GetCustomer.MailingCity
        End If
        FaktOne.AccountingCustomerParty.Party.PostalAddress.Country = New CountryType
        FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode = New IdentificationCodeType
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCountry.Alpha2) Then FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = Order.GetCustomer.MailingCountry.Alpha2 Else FaktOne.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity = {New PartyLegalEntityType}
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName = New RegistrationNameType
        FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName.Value = Order.GetCustomer.Name
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID = New CompanyIDType
            FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                FaktOne.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0096"
            End If
        End If

        ' Non-deductible VAT is folded into the net amounts, as in the invoice builder.
        Dim VatSpecifications As List(Of VatSpecification) = Order.VatSpecification
        Dim notDecuctable = VatSpecification.GetNotDecuctable(VatSpecifications)
        Dim notDeductableVat As Decimal = If(notDecuctable Is Nothing, 0, notDecuctable.Vat)

        ' Each total is the invoice formula negated. For example, net −1 000, fee −50 and
        ' amount −1 250 give LineExtension 950, TaxExclusive 1 000, and TaxInclusive and
        ' Payable 1 250.
        FaktOne.LegalMonetaryTotal = New MonetaryTotalType
        FaktOne.LegalMonetaryTotal.LineExtensionAmount = New LineExtensionAmountType
        FaktOne.LegalMonetaryTotal.LineExtensionAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.NetAmount + notDeductableVat - Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.LineExtensionAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount = New TaxExclusiveAmountType
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.NetAmount + notDeductableVat), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount = New TaxInclusiveAmountType
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        FaktOne.LegalMonetaryTotal.PayableAmount = New PayableAmountType
        FaktOne.LegalMonetaryTotal.PayableAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        FaktOne.LegalMonetaryTotal.PayableAmount.currencyID = FaktOne.DocumentCurrencyCode.Value

        If Order.InvoiceFeeAmount <> 0 Then
            FaktOne.AllowanceCharge = {New AllowanceChargeType}
            FaktOne.AllowanceCharge(0).ChargeIndicator = New ChargeIndicatorType
            FaktOne.AllowanceCharge(0).AllowanceChargeReason = {New AllowanceChargeReasonType}
            Dim sp As New SetupPrinting
            FaktOne.AllowanceCharge(0).AllowanceChargeReason(0).Value = sp.InvoiceFeeName
            FaktOne.AllowanceCharge(0).Amount = New AmountType2
            FaktOne.AllowanceCharge(0).Amount.currencyID = FaktOne.DocumentCurrencyCode.Value

            'Credit notes
            If Order.InvoiceFeeAmount < 0 Then
                ' On a credit note, a negative fee stays a charge with code HD, with the sign
                ' removed; for example, fee −50 gives charge 50 and ChargeTotalAmount 50.
                FaktOne.AllowanceCharge(0).ChargeIndicator.Value = True
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode = New AllowanceChargeReasonCodeType
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "HD"
                FaktOne.AllowanceCharge(0).Amount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)

                FaktOne.LegalMonetaryTotal.ChargeTotalAmount = New ChargeTotalAmountType
                FaktOne.LegalMonetaryTotal.ChargeTotalAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                FaktOne.LegalMonetaryTotal.ChargeTotalAmount.Value = Decimal.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            Else
                ' A positive fee on a credit note becomes an allowance with code 95; for
                ' example, fee 30 gives allowance 30 and AllowanceTotalAmount 30.
                FaktOne.AllowanceCharge(0).ChargeIndicator.Value = False
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode = New AllowanceChargeReasonCodeType
                FaktOne.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "95"

                FaktOne.AllowanceCharge(0).Amount.Value = Decimal.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)

                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount = New AllowanceTotalAmountType
                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                FaktOne.LegalMonetaryTotal.AllowanceTotalAmount.Value = Decimal.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            End If

            FaktOne.AllowanceCharge(0).TaxCategory = {New TaxCategoryType}
            FaktOne.AllowanceCharge(0).TaxCategory(0).ID = New IDType
            FaktOne.AllowanceCharge(0).TaxCategory(0).ID.Value = GetTaxCategory(Order.InvoiceFeeVat, VatTypeEnum.Normal, isVatRegistered)
            If FaktOne.AllowanceCharge(0).TaxCategory(0).ID.Value <> "O" Then
                FaktOne.AllowanceCharge(0).TaxCategory(0).Percent = New PercentType1
                FaktOne.AllowanceCharge(0).TaxCategory(0).Percent.Value = Decimal.Round(Order.InvoiceFeeVat, 2, MidpointRounding.AwayFromZero)
            End If
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme = New TaxSchemeType
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID = New IDType
            FaktOne.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID.Value = "VAT"
        End If

        ' The total VAT again comes from the rounded totals, which are already negated; for
        ' example, 1 250 − 1 000 = 250.
        FaktOne.TaxTotal = {New TaxTotalType}
        FaktOne.TaxTotal(0).TaxAmount = New TaxAmountType
        FaktOne.TaxTotal(0).TaxAmount.Value = FaktOne.LegalMonetaryTotal.TaxInclusiveAmount.Value - FaktOne.LegalMonetaryTotal.TaxExclusiveAmount.Value
        FaktOne.TaxTotal(0).TaxAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
        Dim tstArray((VatSpecifications.Count - 1)) As TaxSubtotalType
        FaktOne.TaxTotal(0).TaxSubtotal = tstArray
        For v As Integer = 0 To VatSpecifications.Count - 1
            FaktOne.TaxTotal(0).TaxSubtotal(v) = New TaxSubtotalType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount = New TaxableAmountType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount = New TaxAmountType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory = New TaxCategoryType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent = New PercentType1

            ' Subtotal amounts are rounded first and negated afterwards. Because the rounding
            ' is away from zero, the result equals rounding the negated value.
            If VatSpecifications(v).VatType = VatTypeEnum.NotDecuctable Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.Value = -Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Amount), 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent.Value = Decimal.Zero
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.Value = Decimal.Zero
            Else
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.Value = -Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Base), 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.Percent.Value = Decimal.Round(VatSpecifications(v).Percentage, 2, MidpointRounding.AwayFromZero)
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.Value = -Decimal.Round(Order.GetCurrencyValue(VatSpecifications(v).Vat), 2, MidpointRounding.AwayFromZero)
            End If
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxableAmount.currencyID = FaktOne.TaxTotal(0).TaxAmount.currencyID
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxAmount.currencyID = FaktOne.TaxTotal(0).TaxAmount.currencyID

            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID = New IDType

            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = GetTaxCategory(VatSpecifications(v).Percentage, VatSpecifications(v).VatType, isVatRegistered)
            If FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = "E" Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason = {New TaxExemptionReasonType}
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason(0).Value = "Fritt salg"
            ElseIf FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.ID.Value = "O" Then
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason = {New TaxExemptionReasonType}
                FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxExemptionReason(0).Value = "Ikke mva pliktig"
            End If
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme = New TaxSchemeType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme.ID = New IDType
            FaktOne.TaxTotal(0).TaxSubtotal(v).TaxCategory.TaxScheme.ID.Value = "VAT"
        Next
        ' The local-currency tax total negates Order.VatAmount, so it carries the same sign as
        ' the other credit-note figures.
        If FaktOne.DocumentCurrencyCode.Value <> RegionalInfo.LocalCurrencyISO Then
            ReDim Preserve FaktOne.TaxTotal(1)
            FaktOne.TaxTotal(1) = New TaxTotalType
            FaktOne.TaxTotal(1).TaxAmount = New TaxAmountType
            FaktOne.TaxTotal(1).TaxAmount.Value = -Order.VatAmount
            FaktOne.TaxTotal(1).TaxAmount.currencyID = RegionalInfo.LocalCurrencyISO
            FaktOne.TaxCurrencyCode = New TaxCurrencyCodeType
            FaktOne.TaxCurrencyCode.Value = RegionalInfo.LocalCurrencyISO
        End If
        ' Uses the same slot-per-order-line layout as the invoice: skipped lines stay Nothing,
        ' and IDs keep the position plus one.
        Dim invoiceLineType(Order.OrderLines.Count - 1) As CreditNoteLineType
        Dim reminder As Decimal = 0
        For i As Integer = 0 To Order.OrderLines.Count - 1
            If Not Order.OrderLines(i).Article.HideOnInvoice OrElse Order.OrderLines(i).NetAmount <> 0 Then
                invoiceLineType(i) = New CreditNoteLineType
                invoiceLineType(i).ID = New IDType
                invoiceLineType(i).ID.Value = i + 1
                If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Info) Then
                    invoiceLineType(i).Note = {New NoteType}
                    invoiceLineType(i).Note(0).Value = Order.OrderLines(i).Info
                End If
                invoiceLineType(i).CreditedQuantity = New CreditedQuantityType
                ' Quantities are negated; for example, a credit order line with count −4 is
                ' credited as 4.
                invoiceLineType(i).CreditedQuantity.Value = -Order.OrderLines(i).Count
                If Order.OrderLines(i).Article.Unit.ID = 0 OrElse String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.Unit.UNECERec20) Then
                    invoiceLineType(i).CreditedQuantity.unitCode = "NAR"
                Else
                    invoiceLineType(i).CreditedQuantity.unitCode = Order.OrderLines(i).Article.Unit.UNECERec20
                End If
                invoiceLineType(i).LineExtensionAmount = New LineExtensionAmountType
                ' Line amounts are negated before rounding; for example, a converted net
                ' amount of −80 becomes 80. The residue carries between lines as in the
                ' invoice.
                If Order.OrderLines(i).VatBase = VatBase.Contribution Then
                    invoiceLineType(i).LineExtensionAmount.Value = RoundWithReminder(-Order.GetCurrencyValue(Order.OrderLines(i).Amount), reminder)
                Else
                    invoiceLineType(i).LineExtensionAmount.Value = RoundWithReminder(-Order.GetCurrencyValue(Order.OrderLines(i).NetAmount), reminder)
                End If
                invoiceLineType(i).LineExtensionAmount.currencyID = FaktOne.DocumentCurrencyCode.Value

                If Order.OrderLines(i).SerialNumbers.Count > 0 OrElse (Order.OrderLines(i).Project.ID <> Order.Project.ID AndAlso Not setup.NoOrderdocumentsCashOrder) Then
                    invoiceLineType(i).AccountingCost = New AccountingCostType
                    If Order.OrderLines(i).Project.ID <> Order.Project.ID AndAlso Not setup.NoOrderdocumentsCashOrder Then
                        invoiceLineType(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.OrderLines(i).Project.ProjectNo & " " & Order.OrderLines(i).Project.Name
                    End If
                    If Order.OrderLines(i).SerialNumbers.Count > 0 Then
                        If String.IsNullOrWhiteSpace(invoiceLineType(i).AccountingCost.Value) Then
                            invoiceLineType(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                        Else
                            invoiceLineType(i).AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                        End If
                    End If
                End If

                Dim lineDiscount As Decimal = 0
                If Order.OrderLines(i).Discount <> 0 Then
                    invoiceLineType(i).AllowanceCharge = {New AllowanceChargeType}
                    invoiceLineType(i).AllowanceCharge(0).ChargeIndicator = New ChargeIndicatorType
                    invoiceLineType(i).AllowanceCharge(0).Amount = New AmountType2
                    invoiceLineType(i).AllowanceCharge(0).AllowanceChargeReason = {New AllowanceChargeReasonType}
                    invoiceLineType(i).AllowanceCharge(0).AllowanceChargeReason(0).Value = Order.OrderLines(i).Discount.ToString("0.##") & "% discount"
                    invoiceLineType(i).AllowanceCharge(0).Amount.currencyID = FaktOne.DocumentCurrencyCode.Value
                    ' The 100 % discount is negated here, because net price × count is
                    ' negative on a credit order. For example, 50 × −2 = −100 gives a discount
                    ' of 100, which is written as an allowance.
                    If Order.OrderLines(i).Discount = 100 Then
                        lineDiscount = -Decimal.Round(Order.GetCurrencyValue(Order.OrderLines(i).NetPrice * Order.OrderLines(i).Count), 2, MidpointRounding.AwayFromZero)
                    Else
                        ' Other discounts use the already negated line amount; for example, 80
                        ' at 20 % gives 80 / 0.8 − 80 = 20.
                        lineDiscount = Decimal.Round((invoiceLineType(i).LineExtensionAmount.Value / (1 - Order.OrderLines(i).Discount / 100)) - invoiceLineType(i).LineExtensionAmount.Value, 2, MidpointRounding.AwayFromZero)
                    End If

                    If lineDiscount > 0 Then
                        invoiceLineType(i).AllowanceCharge(0).ChargeIndicator.Value = False
                        invoiceLineType(i).AllowanceCharge(0).Amount.Value = lineDiscount
                    Else
                        invoiceLineType(i).AllowanceCharge(0).ChargeIndicator.Value = True
                        invoiceLineType(i).AllowanceCharge(0).Amount.Value = -lineDiscount
                    End If
                    invoiceLineType(i).AllowanceCharge(0).MultiplierFactorNumeric = New MultiplierFactorNumericType
                    invoiceLineType(i).AllowanceCharge(0).MultiplierFactorNumeric.Value = Order.OrderLines(i).Discount
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount = New BaseAmountType
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
                    ' The base amount divides the written amount by the percentage, as for
                    ' invoices; for example, 20 / 0.2 = 100.
                    invoiceLineType(i).AllowanceCharge(0).BaseAmount.Value = Math.Round((invoiceLineType(i).AllowanceCharge(0).Amount.Value / (Order.OrderLines(i).Discount / 100)), 2, MidpointRounding.AwayFromZero)
                End If

                invoiceLineType(i).Item = New ItemType
                invoiceLineType(i).Item.Name = New NameType1
                invoiceLineType(i).Item.Name.Value = Order.OrderLines(i).Description
                invoiceLineType(i).Item.SellersItemIdentification = New ItemIdentificationType
                invoiceLineType(i).Item.SellersItemIdentification.ID = New IDType
                invoiceLineType(i).Item.SellersItemIdentification.ID.Value = Order.OrderLines(i).ArticleNo
                If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).SizeColor.EanNoString) AndAlso Ean.IsGTIN13(Order.OrderLines(i).SizeColor.EanNoString) Then
                    invoiceLineType(i).Item.StandardItemIdentification = New ItemIdentificationType
                    invoiceLineType(i).Item.StandardItemIdentification.ID = New IDType
                    invoiceLineType(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).SizeColor.EanNoString
                    invoiceLineType(i).Item.StandardItemIdentification.ID.schemeID = "0088"
                ElseIf Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.FirstEanNo) AndAlso Ean.IsGTIN13(Order.OrderLines(i).Article.FirstEanNo) Then
                    invoiceLineType(i).Item.StandardItemIdentification = New ItemIdentificationType
                    invoiceLineType(i).Item.StandardItemIdentification.ID = New IDType
                    invoiceLineType(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).Article.FirstEanNo
                    invoiceLineType(i).Item.StandardItemIdentification.ID.schemeID = "0088"
                End If
                invoiceLineType(i).Item.ClassifiedTaxCategory = {New TaxCategoryType}
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID = New IDType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID.Value = GetTaxCategory(Order.OrderLines(i).VatPercentage, CType(Order.OrderLines(i).VatBase, VatTypeEnum), isVatRegistered)
                If invoiceLineType(i).Item.ClassifiedTaxCategory(0).ID.Value <> "O" Then
                    invoiceLineType(i).Item.ClassifiedTaxCategory(0).Percent = New PercentType1
                    invoiceLineType(i).Item.ClassifiedTaxCategory(0).Percent.Value = If(Order.OrderLines(i).VatBase = VatBase.Contribution, 0, Order.OrderLines(i).VatPercentage)
                End If
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme = New TaxSchemeType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID = New IDType
                invoiceLineType(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID.Value = "VAT"
                invoiceLineType(i).Price = New PriceType
                invoiceLineType(i).Price.PriceAmount = New PriceAmountType
                If Order.OrderLines(i).Discount = 100 Then
                    invoiceLineType(i).Price.PriceAmount.Value = Order.GetCurrencyValue(Order.OrderLines(i).NetPrice)
                ElseIf Order.OrderLines(i).Discount <> 0 Then
                    ' The unit price comes from the negated line amount and the negated
                    ' quantity; for example, (80 + 20) / 4 = 25.
                    invoiceLineType(i).Price.PriceAmount.Value = ((invoiceLineType(i).LineExtensionAmount.Value + lineDiscount) / invoiceLineType(i).CreditedQuantity.Value) 'reversert fra linjeberegningen
                Else
                    invoiceLineType(i).Price.PriceAmount.Value = invoiceLineType(i).LineExtensionAmount.Value / invoiceLineType(i).CreditedQuantity.Value
                End If
                invoiceLineType(i).Price.PriceAmount.currencyID = FaktOne.DocumentCurrencyCode.Value
            End If
        Next
        FaktOne.CreditNoteLine = invoiceLineType
        Return FaktOne
    End Function

    ''' <summary>
    ''' Chooses the tax category letter from the VAT type, the rate and the supplier's
    ''' registration. For the Normal type, 0 % gives E when registered and O when not, and any
    ''' other rate, including a negative one, gives S. Any other type gives Z when registered
    ''' and O when not, whatever the rate. For example, (25, Normal, True) gives S, (0, Normal,
    ''' False) gives O, and (15, another type, True) gives Z.
    ''' </summary>
    Private Shared Function GetTaxCategory(percentage As Decimal, vatType As VatTypeEnum, isVatRegistered As Boolean) As String
        If vatType = VatTypeEnum.Normal Then
            Select Case percentage
                Case 0D
                    If isVatRegistered Then Return "E"
                    Return "O"
                Case Else
                    Return "S"
            End Select
        Else
            If isVatRegistered Then Return "Z"
            Return "O"
        End If
    End Function

    ''' <summary>
    ''' Holds the gateway's response body, which RestSharp fills by matching property names.
    ''' WriteEhf reads only IsSuccess and ErrorMessage.
    ''' </summary>
    Public Class SendResult
        Public Property Outcome As Integer
        Public Property StatusCode As Integer?
        Public Property SbdhInstanceIdentifier As String
        Public Property As4MessageId As String
        Public Property As4ConversationId As String
        Public Property SendingResult As String
        Public Property ErrorMessage As String
        Public Property RawResponse As String
        Public Property IsSuccess As Boolean
    End Class
    ''' <summary>
    ''' Keeps, in order, only the characters Char.IsDigit accepts; for example, "NO 987 654 321
    ''' MVA" gives 987654321. Nothing, empty or whitespace input gives an empty string.
    ''' Char.IsDigit also accepts decimal digits from other scripts.
    ''' </summary>
    Public Shared Function GetOnlyDigits(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        Else
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To value.Length - 1
                If Char.IsDigit(value, i) Then sb.Append(value(i))
            Next
            Return sb.ToString
        End If
    End Function
    ''' <summary>
    ''' Picks the party scheme from the company number. A leading "SE" or exactly 10 digits
    ''' gives 0007, and a leading "DK" gives 0096. Everything else gives 0192, including a
    ''' leading "NO", 8 digits or any other format. The prefix checks are case-sensitive, so a
    ''' lower-case "se" prefix counts as Swedish only through its digit count. A Nothing company
    ''' number makes StartsWith throw.
    ''' </summary>
    Private Shared Function GetSchemeFromCompanyNo(companyNo As String) As String
        ' The digit count is checked before the DK prefix, so "DK1234567890", which has 10
        ' digits, resolves to 0007.
        If companyNo.StartsWith("SE") OrElse GetOnlyDigits(companyNo).Length = 10 Then Return "0007"
        If companyNo.StartsWith("DK") Then Return "0096"
        If companyNo.StartsWith("NO") Then Return "0192"
        ' The 8-digit return and the final return give the same result, so every number not
        ' matched above ends as 0192.
        If GetOnlyDigits(companyNo).Length = 8 Then Return "0192"
        Return "0192"
    End Function

    ''' <summary>
    ''' Infers the country with the same checks, in the same order, as GetSchemeFromCompanyNo. A
    ''' 10-digit number is SE even with a DK prefix, and anything unrecognized defaults to NO.
    ''' </summary>
    Private Shared Function GetCountryCodeFromCompanyNo(companyNo As String) As String
        If companyNo.StartsWith("SE") OrElse GetOnlyDigits(companyNo).Length = 10 Then Return "SE"
        If companyNo.StartsWith("DK") Then Return "DK"
        If companyNo.StartsWith("NO") Then Return "NO"
        If GetOnlyDigits(companyNo).Length = 8 Then Return "NO"
        Return "NO"
    End Function
End Class
