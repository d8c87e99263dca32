' Turns one order into a Norwegian EHF document in UBL form and delivers the resulting XML file.
' WriteEhf validates the order and chooses the document kind: GetEhfCreditNote when the order
' amount is negative, GetEhfInvoice otherwise. It serialises the result into an in-memory UTF-8
' stream and copies that stream to a local folder or uploads it over FTP, SFTP or SCP, as
' SetupPrinting dictates. Both builders share GetTaxCategory, GetOnlyDigits and RoundWithReminder,
' so a change there affects invoices and credit notes alike. TestLogin reuses the same delivery
' settings to probe the target without sending anything, and WriteEhf reports its failures as
' Norwegian message strings, with String.Empty meaning success.
Imports C1.C1Pdf
Imports System.IO
Imports System.Xml.Serialization
Imports Renci.SshNet


''' <summary>
''' Holds only Shared members and no fields, so each call works purely from its arguments and from
''' the Setup, SetupPrinting and SetupFactoring objects it creates itself.
''' </summary>
Public Class UBL
    ''' <summary>
    ''' Builds and delivers one EHF file and returns text: String.Empty when the file was written or
    ''' uploaded, otherwise a Norwegian message naming the step that failed. Validation, file
    ''' naming, serialisation and transport errors are caught and turned into that text rather than
    ''' thrown, so callers must treat any non-empty result as a failure. pdf may be Nothing, in
    ''' which case the builders embed no PDF attachment.
    ''' </summary>
    Public Shared Function WriteEhf(ByVal order As Order, ByVal setup As Setup, ByVal setupPrinting As SetupPrinting, ByVal pdf As C1PdfDocument) As String
        ' Collects every validation problem before returning, joined by new lines, so the user
        ' sees all of them in one message. Example: a blank YourRef on a group invoice gives two
        ' lines, and a third is added if the customer's organisation number is also blank.
        Dim missingFields As String = Nothing
        ' YourRef is required because the builders write it both as BuyerReference and as the
        ' customer contact name.
        If String.IsNullOrWhiteSpace(order.YourRef) Then missingFields = "EHF krever Deres Ref på ordren."
        ' The customer's organisation number supplies the digits of the receiver's EndpointID and
        ' legal-entity ID in both builders; without it those values would stay empty.
        If String.IsNullOrWhiteSpace(order.GetCustomer.CompanyNo) Then
            If String.IsNullOrWhiteSpace(missingFields) Then
                missingFields = "EHF krever organisasjonsnummer på mottaker."
            Else
                missingFields &= vbNewLine & "EHF krever organisasjonsnummer på mottaker."
            End If
        End If
        ' Group invoices are refused, so each EHF document produced here always corresponds to
        ' exactly one order.
        If order.GroupInvoice Then
            If String.IsNullOrWhiteSpace(missingFields) Then
                missingFields = "Kan ikke sende samlefaktura som EHF."
            Else
                missingFields &= vbNewLine & "Kan ikke sende samlefaktura som EHF."
            End If
        End If

        ' Returns before defaulting the setup objects, creating any stream or opening any
        ' connection, so a rejected order leaves no file or partial upload behind.
        If Not String.IsNullOrWhiteSpace(missingFields) Then Return missingFields

        ' Defaults are applied only after validation. A Nothing setup or setupPrinting is replaced
        ' by a newly constructed object, and the builders and delivery code then read whatever
        ' that constructor provides.
        If setup Is Nothing Then setup = New Setup
        If setupPrinting Is Nothing Then setupPrinting = New SetupPrinting

        ' The customer's language picks the culture used by the builders to look up the localized
        ' Department, ProjectNo and SerialNo labels written into AccountingCost texts.
        Dim culture = RegionalInfo.GetCultureInfo(order.GetCustomer.Language)

        ' The XML exists only in memory. This stream and its writer are disposed when the method
        ' leaves, whatever the outcome, so only the SaveLocally branch ever leaves a copy on disk.
        Using xmlStream As New MemoryStream
            ' The serializer writes through this UTF-8 StreamWriter into the memory stream, which
            ' is rewound after serialisation so the delivery branch can read it back from the
            ' start.
            Using xmlWriter As New StreamWriter(xmlStream, System.Text.Encoding.UTF8)
                Dim xmlFileName As String
                'Lag en kreditnota
                If order.Amount < 0 Then
                    ' A negative order amount selects a credit note, while zero or positive
                    ' amounts fall through to the invoice branch. Registering the cac and cbc
                    ' prefixes makes the serialised elements use the customary UBL prefixes for
                    ' those two namespaces instead of prefixes generated by the serializer.
                    Dim xmlns As New XmlSerializerNamespaces
                    xmlns.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                    xmlns.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

                    ' Each branch creates its own serializer, because the credit note and the
                    ' invoice are different generated root types.
                    Dim serialiser As New XmlSerializer(GetType(EHF.CreditNoteType))

                    ' Without a configured pattern the name is CN plus the invoice number, so
                    ' invoice 1001 gives CN1001.xml. With a pattern, {0} receives the invoice
                    ' number and {1} the letter K, so the pattern EHF_{1}{0}.xml gives
                    ' EHF_K1001.xml.
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFInvoiceName) Then
                        xmlFileName = "CN" & order.InvoiceNo & ".xml"
                    Else
                        ' String.Format throws on a malformed pattern, such as an unclosed brace
                        ' or an index above {1}. That exception is reported as a setup problem
                        ' instead of propagating to the caller.
                        Try
                            xmlFileName = String.Format(setupPrinting.EHFInvoiceName, order.InvoiceNo, "K")
                        Catch ex As Exception
                            Return "Kunne ikke generere filnavnet til EHF filen. Sjekk oppsettet ditt"
                        End Try
                    End If

                    Try
                        ' GetEhfCreditNote runs inside this Try, so exceptions raised while
                        ' building the object graph, not only while writing XML, are reported here
                        ' with their message.
                        serialiser.Serialize(xmlWriter, GetEhfCreditNote(order, setup, culture, pdf), xmlns)
                    Catch ex As Exception
                        Return "Kunne ikke generere EHF kreditnotaen (" & ex.Message & ")"
                    End Try
                Else
                    Dim xmlns As New XmlSerializerNamespaces
                    xmlns.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
                    xmlns.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")

                    ' Invoice branch: same namespace prefixes as above, but the serializer is
                    ' created for the generated invoice root type.
                    Dim serialiser As New XmlSerializer(GetType(EHF.InvoiceType))

                    If String.IsNullOrWhiteSpace(setupPrinting.EHFInvoiceName) Then
                        xmlFileName = "I" & order.InvoiceNo & ".xml"
                    Else
                        Try
                            xmlFileName = String.Format(setupPrinting.EHFInvoiceName, order.InvoiceNo, "F")
                        Catch ex As Exception
                            Return "Kunne ikke generere filnavnet til EHF filen. Sjekk oppsettet ditt"
                        End Try
                    End If

                    Try
                        ' GetEhfInvoice is evaluated inside the Try, so any exception thrown while
                        ' mapping the order ends up in this message together with serialisation
                        ' errors.
                        serialiser.Serialize(xmlWriter, GetEhfInvoice(order, setup, culture, pdf), xmlns)
                    Catch ex As Exception
                        Return "Kunne ikke generere EHF fakturaen (" & ex.Message & ")"
                    End Try
                End If

                ' Rewinds the stream after serialisation. Every delivery branch below reads from
                ' the current position, so without this step they would copy or upload an empty
                ' file.
                xmlStream.Position = 0
                'lag en inputStream der vi enten kan bruke den for å lagre ned lokalt eller sende som en fil med FTP/SFTP/SCP
                Select Case setupPrinting.EHFDeliveryMethod
                    ' SaveLocally treats EHFInvoicePath as a folder and writes the computed file
                    ' name into it; File.Create replaces an existing file of the same name. An
                    ' EHFDeliveryMethod value matched by none of the cases skips delivery, and the
                    ' method still returns String.Empty.
                    Case EHFDeliveryMethodEnum.SaveLocally
                        Try
                            Using fs = File.Create(Path.Combine(setupPrinting.EHFInvoicePath, xmlFileName))
                                xmlStream.CopyTo(fs)
                            End Using
                        Catch ex As Exception
                            Return "Klarte ikke å lagre EHF filen ned lokalt (" & ex.Message & ")"
                        End Try
                    ' FTP: EHFInvoicePath is used as the server setting, and the user name and
                    ' password come from the same SetupPrinting fields as for SFTP and SCP.
                    Case EHFDeliveryMethodEnum.FTP
                        Try
                            Dim ftp As New PELLANOR.Ftp
                            ftp.Server = setupPrinting.EHFInvoicePath
                            ftp.User = setupPrinting.EHFUserName
                            ftp.Password = setupPrinting.EHFPassword
                            ' UploadFile returns a stream for the remote file named xmlFileName,
                            ' and the rewound XML is copied into it.
                            xmlStream.CopyTo(ftp.UploadFile(xmlFileName))
                            ' CloseStream runs only after the copy succeeded; when CopyTo throws,
                            ' the catch returns the message without reaching this call.
                            ftp.CloseStream()
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen med FTP (" & ex.Message & ")"
                        End Try
                    ' SFTP: a Uri is built from EHFInvoicePath only so that host and port can be
                    ' read from it.
                    Case EHFDeliveryMethodEnum.SFTP
                        Try
                            Dim sftpUri As Uri
                            Try
                                If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("sftp://") Then
                                    sftpUri = New Uri("sftp://" & setupPrinting.EHFInvoicePath.Trim)
                                Else
                                    sftpUri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                                End If
                            Catch ex As Exception
                                ' This WarningException is raised inside the outer Try, so it is
                                ' caught below and returned with the SFTP prefix instead of
                                ' leaving the method.
                                Throw New ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med sftp:// eller kun adressen direkte med eller uten port bak :")
                            End Try

                            ' A blank EHFPrivateKey selects password login. Otherwise the key text
                            ' is used for login and EHFPassword acts as the key's passphrase.
                            If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                                'Bruk filnavn og passord til login
                                Using sftp As New Renci.SshNet.SftpClient(sftpUri.Host, If(sftpUri.IsDefaultPort, 22, sftpUri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                                    ' Connect must come before UploadFile. The upload reads the
                                    ' rewound stream and writes it under xmlFileName relative to
                                    ' the directory the SFTP session starts in.
                                    sftp.Connect()
                                    sftp.UploadFile(xmlStream, xmlFileName)
                                End Using
                            Else
                                'Bruk private key for pålogging
                                Using keyStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                                    ' PrivateKeyFile reads from a stream, so the key text is
                                    ' wrapped in a UTF-8 MemoryStream first. The nested Using
                                    ' blocks dispose the client, then the key, then the key
                                    ' stream.
                                    Using privateKey As New PrivateKeyFile(keyStream, setupPrinting.EHFPassword)
                                        Using sftp As New Renci.SshNet.SftpClient(sftpUri.Host, If(sftpUri.IsDefaultPort, 22, sftpUri.Port), setupPrinting.EHFUserName, privateKey)
                                            sftp.Connect()
                                            sftp.UploadFile(xmlStream, xmlFileName)
                                        End Using
                                    End Using
                                End Using
                            End If
                        Catch ex As Exception
                            Return "Klarte ikke å sende EHF filen med SFTP (" & ex.Message & ")"
                        End Try
                    Case EHFDeliveryMethodEnum.SCP
                        Try
                            Dim scpUri As Uri
                            Try
                                If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("scp://") Then
                                    scpUri = New Uri("scp://" & setupPrinting.EHFInvoicePath.Trim)
                                Else
                                    scpUri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                                End If
                            Catch ex As Exception
                                ' As in the SFTP branch, this exception is caught by the enclosing
                                ' Try and returned with the SCP prefix.
                                Throw New ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med scp:// eller kun adressen direkte med eller uten port bak :")
                            End Try

                            ' Blank EHFPrivateKey means password login; otherwise key login with
                            ' EHFPassword as the passphrase, exactly as for SFTP.
                            If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                                'Bruk filnavn og passord til login
                                Using scp As New Renci.SshNet.ScpClient(scpUri.Host, If(scpUri.IsDefaultPort, 22, scpUri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                                    scp.Connect()
                                    ' ScpClient.Upload takes the stream and the target name. As
                                    ' with SFTP, only the host and port of the address are used.
                                    scp.Upload(xmlStream, xmlFileName)
                                End Using
                            Else
                                'Bruk private key for pålogging
                                Using keyStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                                    Using privateKey As New PrivateKeyFile(keyStream, setupPrinting.EHFPassword)
                                        Using scp As New Renci.SshNet.ScpClient(scpUri.Host, If(scpUri.IsDefaultPort, 22, scpUri.Port), setupPrinting.EHFUserName, privateKey)
                                            scp.Connect()
                                            scp.Upload(xmlStream, xmlFileName)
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

        ' Reached when the delivery case finished without returning an error, or when no delivery
        ' case matched.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Probes the configured delivery target without writing any EHF file and returns text for the
    ''' user: a file listing, a connection note or an error message. When EHFDeliveryMethod matches
    ''' no case, the function ends without a Return statement and so yields Nothing.
    ''' </summary>
    Public Shared Function TestLogin(ByVal setupPrinting As SetupPrinting) As String
        Select Case setupPrinting.EHFDeliveryMethod
            Case EHFDeliveryMethodEnum.SaveLocally
                Try
                    ' Lists the full paths of the files in EHFInvoicePath, one per line. An empty
                    ' folder gives an empty string, so here an empty result does not mean failure.
                    Return Join(Directory.GetFiles(setupPrinting.EHFInvoicePath), vbNewLine)
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene fra lokal katalog (" & ex.Message & ")"
                End Try
            Case EHFDeliveryMethodEnum.FTP
                Try
                    ' The FTP listing uses the directory part of the EHFInvoiceName pattern, not
                    ' EHFInvoicePath. Example: out/EHF_{0}.xml lists out, and a pattern without a
                    ' folder gives an empty directory name.
                    Dim ftp As New PELLANOR.Ftp
                    ftp.Server = setupPrinting.EHFInvoicePath
                    ftp.User = setupPrinting.EHFUserName
                    ftp.Password = setupPrinting.EHFPassword
                    Return ftp.ListDirectory(Path.GetDirectoryName(setupPrinting.EHFInvoiceName))
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene på FTP (" & ex.Message & ")"
                End Try
            Case EHFDeliveryMethodEnum.SFTP
                Try
                    Dim sftpUri As Uri
                    Try
                        If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("sftp://") Then
                            sftpUri = New Uri("sftp://" & setupPrinting.EHFInvoicePath.Trim)
                        Else
                            sftpUri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                        End If
                    Catch ex As Exception
                        ' Raised inside the outer Try, so it comes back as text with the SFTP
                        ' listing prefix.
                        Throw New ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med sftp:// eller kun adressen direkte med eller uten port bak :")
                    End Try

                    ' Password login lists the folder taken from the EHFInvoiceName pattern, while
                    ' key login lists the current directory ".", so the two login kinds can show
                    ' different folders.
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                        'Bruk filnavn og passord til login
                        Using sftp As New Renci.SshNet.SftpClient(sftpUri.Host, If(sftpUri.IsDefaultPort, 22, sftpUri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                            sftp.Connect()
                            Dim fileList As New List(Of String)
                            For Each f In sftp.ListDirectory(Path.GetDirectoryName(setupPrinting.EHFInvoiceName))
                                fileList.Add(f.FullName)
                            Next
                            ' FullName values are joined with new lines; an empty directory yields
                            ' an empty string.
                            Return Join(fileList.ToArray, vbNewLine)
                        End Using
                    Else
                        'Bruk private key for pålogging
                        Using keyStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                            Using privateKey As New PrivateKeyFile(keyStream, setupPrinting.EHFPassword)
                                Using sftp As New Renci.SshNet.SftpClient(sftpUri.Host, If(sftpUri.IsDefaultPort, 22, sftpUri.Port), setupPrinting.EHFUserName, privateKey)
                                    sftp.Connect()
                                    Dim fileList As New List(Of String)
                                    ' Key login lists "." instead of the pattern's folder.
                                    For Each f In sftp.ListDirectory(".")
                                        fileList.Add(f.FullName)
                                    Next
                                    Return Join(fileList.ToArray, vbNewLine)
                                End Using
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Return "Klarte ikke å liste opp filene med SFTP (" & ex.Message & ")"
                End Try
            Case EHFDeliveryMethodEnum.SCP
                ' The address is parsed outside the Try that follows, so the WarningException for
                ' an unreadable address propagates to the caller instead of coming back as text.
                Dim scpUri As Uri
                Try
                    If Not setupPrinting.EHFInvoicePath.ToLower.StartsWith("scp://") Then
                        scpUri = New Uri("scp://" & setupPrinting.EHFInvoicePath.Trim)
                    Else
                        scpUri = New Uri(setupPrinting.EHFInvoicePath.Trim)
                    End If
                Catch ex As Exception
                    Throw New ComponentModel.WarningException("Kjenner ikke igjen formatet på EHF stien. Den må enten starte med scp:// eller kun adressen direkte med eller uten port bak :")
                End Try

                Try
                    ' SCP has no listing call, so both login kinds only connect. A successful
                    ' Connect returns the fixed note, and any connection or login exception
                    ' becomes the message below.
                    If String.IsNullOrWhiteSpace(setupPrinting.EHFPrivateKey) Then
                        'Bruk filnavn og passord til login
                        Using scp As New Renci.SshNet.ScpClient(scpUri.Host, If(scpUri.IsDefaultPort, 22, scpUri.Port), setupPrinting.EHFUserName, setupPrinting.EHFPassword)
                            scp.Connect()
                            Return "SCP klarte å koble seg opp til serveren (SCP har ingen funksjon for å liste opp filer)"
                        End Using
                    Else
                        'Bruk private key for pålogging
                        Using keyStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(setupPrinting.EHFPrivateKey))
                            Using privateKey As New PrivateKeyFile(keyStream, setupPrinting.EHFPassword)
                                Using scp As New Renci.SshNet.ScpClient(scpUri.Host, If(scpUri.IsDefaultPort, 22, scpUri.Port), setupPrinting.EHFUserName, privateKey)
                                    scp.Connect()
                                    Return "SCP klarte å koble seg opp til serveren (SCP har ingen funksjon for å liste opp filer)"
                                End Using
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    Return "Klarte ikke å sende EHF filen med SCP (" & ex.Message & ")"
                End Try
        End Select

    End Function

#Region "Private/internal"
    ''' <summary>
    ''' Maps the order, the company setup and the customer onto an EHF.InvoiceType object graph
    ''' field by field; apart from saving the optional PDF into memory it does no I/O.
    ''' Document-level amounts pass through Order.GetCurrencyValue and are rounded to two decimals
    ''' away from zero, while line totals go through RoundWithReminder. The generated types start
    ''' with Nothing members, so arrays are sized with ReDim and each element is created before its
    ''' members are set.
    ''' </summary>
    Private Shared Function GetEhfInvoice(ByVal Order As Order, ByVal setup As Setup, ByVal Culture As System.Globalization.CultureInfo, ByVal pdf As C1PdfDocument) As EHF.InvoiceType
        Dim invoice As New EHF.InvoiceType

        invoice.CustomizationID = New EHF.CustomizationIDType
        ' These two URNs mark the document as following the Peppol billing specification they
        ' name; the credit note builder writes the same pair.
        invoice.CustomizationID.Value = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
        invoice.ProfileID = New EHF.ProfileIDType
        invoice.ProfileID.Value = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
        invoice.ID = New EHF.IDType
        ' The invoice number identifies the document, and the issue and due dates are copied from
        ' the order unchanged.
        invoice.ID.Value = Order.InvoiceNo
        invoice.IssueDate = New EHF.IssueDateType
        invoice.IssueDate.Value = Order.InvoiceDate
        invoice.DueDate = New EHF.DueDateType
        invoice.DueDate.Value = Order.DueDate
        'InvoiceTypeCode fra 2018 standarder 
        invoice.InvoiceTypeCode = New EHF.InvoiceTypeCodeType
        ' The fixed type code 380 here, against 381 in GetEhfCreditNote, is what separates the two
        ' document kinds for the receiver.
        invoice.InvoiceTypeCode.Value = "380"

        'Deres Ref
        '---------
        ReDim invoice.AdditionalDocumentReference(0)
        ' Slot 0 of AdditionalDocumentReference always holds the internal order ID with scheme VN
        ' and document type code 130. The PDF, when supplied, goes into slot 1.
        invoice.AdditionalDocumentReference(0) = New EHF.DocumentReferenceType
        invoice.AdditionalDocumentReference(0).ID = New EHF.IDType
        invoice.AdditionalDocumentReference(0).ID.schemeID = "VN"
        invoice.AdditionalDocumentReference(0).ID.Value = Order.ID
        'faktura fra 2018 standarder
        invoice.AdditionalDocumentReference(0).DocumentTypeCode = New EHF.DocumentTypeCodeType
        invoice.AdditionalDocumentReference(0).DocumentTypeCode.Value = "130"
        'PDF (fra 2018 standarder)
        '------------
        If pdf IsNot Nothing Then
            ' ReDim Preserve keeps the order reference in slot 0 while adding slot 1 for the PDF.
            ReDim Preserve invoice.AdditionalDocumentReference(1)
            invoice.AdditionalDocumentReference(1) = New EHF.DocumentReferenceType
            invoice.AdditionalDocumentReference(1).ID = New EHF.IDType
            invoice.AdditionalDocumentReference(1).ID.Value = "Faktura " & Order.InvoiceNo
            ReDim invoice.AdditionalDocumentReference(1).DocumentDescription(0)
            invoice.AdditionalDocumentReference(1).DocumentDescription(0) = New EHF.DocumentDescriptionType
            invoice.AdditionalDocumentReference(1).DocumentDescription(0).Value = "commercial invoice"
            invoice.AdditionalDocumentReference(1).Attachment = New EHF.AttachmentType
            invoice.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject = New EHF.EmbeddedDocumentBinaryObjectType
            Using ms As New MemoryStream
                ' The whole PDF is saved into memory and embedded as a byte array, which
                ' XmlSerializer writes as base64 text. For invoice 1001 the attachment is named
                ' Faktura1001.pdf and labelled "Faktura 1001".
                pdf.Save(ms)
                invoice.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.Value = ms.ToArray
                invoice.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.mimeCode = "application/pdf"
                invoice.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.filename = "Faktura" & Order.InvoiceNo & ".pdf"
            End Using
        End If
        'Fritekst
        '--------
        If Not String.IsNullOrWhiteSpace(Order.Info) Then
            ' A document note is written only when Order.Info has visible text.
            ReDim invoice.Note(0)
            invoice.Note(0) = New EHF.NoteType
            invoice.Note(0).Value = Order.Info
        End If

        'Valutakode (Kun et fåtall tillatt)
        '----------------------------------
        invoice.DocumentCurrencyCode = New EHF.DocumentCurrencyCodeType
        ' An ExchangeRate of 0 marks a home-currency order and gives NOK; any other rate uses
        ' Order.CurrencyISO. This code becomes the currencyID of every amount below and decides
        ' whether the NOK tax total is added.
        If Order.ExchangeRate = 0 Then
            invoice.DocumentCurrencyCode.Value = "NOK"
        Else
            invoice.DocumentCurrencyCode.Value = Order.CurrencyISO
        End If

        'Avdeling/Prosjekt
        '-----------------
        If Order.Department.ID > 0 OrElse Order.Project.ID > 0 Then
            ' The department label and name come first; a project adds its label, number and name.
            ' Example: department Sales and project 12 Web give the Department label, ": Sales",
            ' two spaces, then the ProjectNo label and ": 12 Web", with the labels taken from the
            ' customer-culture resources.
            invoice.AccountingCost = New EHF.AccountingCostType
            If Order.Department.ID > 0 Then invoice.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture) & ": " & Order.Department.Name
            If Order.Project.ID > 0 Then
                ' The project text replaces the value when no department text was written, and is
                ' appended after two spaces otherwise.
                If String.IsNullOrWhiteSpace(invoice.AccountingCost.Value) Then
                    invoice.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                Else
                    invoice.AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                End If
            End If
        End If

        'Referanse vår (kun koden)
        '-------------------------
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            ' WriteEhf has already rejected a blank YourRef, so when called from there this block
            ' always runs.
            invoice.BuyerReference = New EHF.BuyerReferenceType
            invoice.BuyerReference.Value = Order.YourRef
        End If
        'Ordrereferanser
        '---------------
        invoice.OrderReference = New EHF.OrderReferenceType
        invoice.OrderReference.ID = New EHF.IDType
        ' OrderReference ID falls back to the literal NA when the order has no Reference, so the
        ' element is never empty. SalesOrderID always carries the internal order ID.
        If String.IsNullOrWhiteSpace(Order.Reference) Then invoice.OrderReference.ID.Value = "NA" Else invoice.OrderReference.ID.Value = Order.Reference
        invoice.OrderReference.SalesOrderID = New EHF.SalesOrderIDType
        invoice.OrderReference.SalesOrderID.Value = Order.ID

        'Leverandør
        '==========
        invoice.AccountingSupplierParty = New EHF.SupplierPartyType
        invoice.AccountingSupplierParty.Party = New EHF.PartyType

        'EndpointID
        '----------
        invoice.AccountingSupplierParty.Party.EndpointID = New EHF.EndpointIDType
        ' The supplier endpoint is the digits of setup.CompanyNo under scheme 0192. Example: "987
        ' 654 321 MVA" gives 987654321, and a blank CompanyNo gives an empty value because
        ' GetOnlyDigits returns String.Empty.
        invoice.AccountingSupplierParty.Party.EndpointID.Value = GetOnlyDigits(setup.CompanyNo)
        invoice.AccountingSupplierParty.Party.EndpointID.schemeID = "0192"

        'PartyIdentification
        '-------------------
        If Not String.IsNullOrWhiteSpace(setup.Gln) Then
            ' With a GLN the array gets two entries: the organisation digits under 0192 first and
            ' the GLN under 0088 second. Without a GLN only the organisation entry is written.
            ReDim invoice.AccountingSupplierParty.Party.PartyIdentification(1)
            invoice.AccountingSupplierParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID = New EHF.IDType
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = "0192"
            invoice.AccountingSupplierParty.Party.PartyIdentification(1) = New EHF.PartyIdentificationType
            invoice.AccountingSupplierParty.Party.PartyIdentification(1).ID = New EHF.IDType
            invoice.AccountingSupplierParty.Party.PartyIdentification(1).ID.Value = setup.Gln
            invoice.AccountingSupplierParty.Party.PartyIdentification(1).ID.schemeID = "0088"
        Else
            ReDim invoice.AccountingSupplierParty.Party.PartyIdentification(0)
            invoice.AccountingSupplierParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID = New EHF.IDType
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            invoice.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = "0192"
        End If

        'PartyName
        '---------
        ReDim invoice.AccountingSupplierParty.Party.PartyName(0)
        invoice.AccountingSupplierParty.Party.PartyName(0) = New EHF.PartyNameType
        invoice.AccountingSupplierParty.Party.PartyName(0).Name = New EHF.NameType1
        ' The supplier's trade name is setup.Name; the legal name is chosen separately below.
        invoice.AccountingSupplierParty.Party.PartyName(0).Name.Value = setup.Name

        'PostAddress
        '-----------
        invoice.AccountingSupplierParty.Party.PostalAddress = New EHF.AddressType
        ' The supplier address uses the setup's mailing fields unconditionally and a fixed country
        ' NO, whereas the customer address leaves blank fields out.
        invoice.AccountingSupplierParty.Party.PostalAddress.StreetName = New EHF.StreetNameType
        invoice.AccountingSupplierParty.Party.PostalAddress.StreetName.Value = setup.MailingAddress
        invoice.AccountingSupplierParty.Party.PostalAddress.PostalZone = New EHF.PostalZoneType
        invoice.AccountingSupplierParty.Party.PostalAddress.PostalZone.Value = setup.MailingZip
        invoice.AccountingSupplierParty.Party.PostalAddress.CityName = New EHF.CityNameType
        invoice.AccountingSupplierParty.Party.PostalAddress.CityName.Value = setup.MailingCity
        invoice.AccountingSupplierParty.Party.PostalAddress.Country = New EHF.CountryType
        invoice.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode = New EHF.IdentificationCodeType
        invoice.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"

        'PartyTaxScheme
        '--------------
        Dim vatRegistered As Boolean = False
        ' vatRegistered is derived from the text of setup.CompanyNo rather than a separate flag:
        ' any casing of "mva" counts. It later steers GetTaxCategory for the fee, the VAT
        ' subtotals and every line, e.g. a 0% rate becomes E when registered and O when not.
        If setup.CompanyNo.ToLower.Contains("mva") Then
            vatRegistered = True
            ReDim invoice.AccountingSupplierParty.Party.PartyTaxScheme(0)
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0) = New EHF.PartyTaxSchemeType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New EHF.CompanyIDType
            ' The VAT ID is NO plus the digits plus MVA, so "987654321 MVA" gives NO987654321MVA.
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "NO" & GetOnlyDigits(setup.CompanyNo) & "MVA"
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New EHF.TaxSchemeType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New EHF.IDType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        End If
        If setup.CompanyNo.ToLower.Contains("foretaksregisteret") Then
            ' A CompanyNo that mentions Foretaksregisteret adds one more entry with tax scheme
            ' TAX. The ReDim Preserve grows the array by one, to a single slot when no VAT entry
            ' exists or to two slots after it, and the new entry is always written at Length - 1.
            ReDim Preserve invoice.AccountingSupplierParty.Party.PartyTaxScheme(If(invoice.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length))
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New EHF.PartyTaxSchemeType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New EHF.CompanyIDType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Foretaksregisteret"
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New EHF.TaxSchemeType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New EHF.IDType
            invoice.AccountingSupplierParty.Party.PartyTaxScheme(invoice.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        End If
        'PartyLegalEntity
        '----------------
        ReDim invoice.AccountingSupplierParty.Party.PartyLegalEntity(0)
        invoice.AccountingSupplierParty.Party.PartyLegalEntity(0) = New EHF.PartyLegalEntityType
        invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName = New EHF.RegistrationNameType
        ' The legal registration name is Name2 only when it ends with " AS", with the space and
        ' case-sensitive; otherwise setup.Name is used.
        If setup.Name2.EndsWith(" AS") Then
            invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name2
        Else
            invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name
        End If
        invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID = New EHF.CompanyIDType
        invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(setup.CompanyNo)
        invoice.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"

        'contact
        '-------
        invoice.AccountingSupplierParty.Party.Contact = New EHF.ContactType
        ' The contact name is always the order's employee. Phone and e-mail come from the employee
        ' and fall back to the company's telephone and e-mail; each element is left out when both
        ' sources are blank.
        invoice.AccountingSupplierParty.Party.Contact.Name = New EHF.NameType1
        invoice.AccountingSupplierParty.Party.Contact.Name.Value = Order.Employee.Name
        If String.IsNullOrWhiteSpace(Order.Employee.Phone) Then
            If Not String.IsNullOrWhiteSpace(setup.Telephone) Then
                invoice.AccountingSupplierParty.Party.Contact.Telephone = New EHF.TelephoneType
                invoice.AccountingSupplierParty.Party.Contact.Telephone.Value = setup.Telephone
            End If
        Else
            invoice.AccountingSupplierParty.Party.Contact.Telephone = New EHF.TelephoneType
            invoice.AccountingSupplierParty.Party.Contact.Telephone.Value = Order.Employee.Phone
        End If
        If String.IsNullOrWhiteSpace(Order.Employee.Email) Then
            If Not String.IsNullOrWhiteSpace(setup.CompanyEmail) Then
                invoice.AccountingSupplierParty.Party.Contact.ElectronicMail = New EHF.ElectronicMailType
                invoice.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = setup.CompanyEmail
            End If
        Else
            invoice.AccountingSupplierParty.Party.Contact.ElectronicMail = New EHF.ElectronicMailType
            invoice.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = Order.Employee.Email
        End If

        ' Kjøper/mottaker
        '================
        invoice.AccountingCustomerParty = New EHF.CustomerPartyType
        invoice.AccountingCustomerParty.Party = New EHF.PartyType

        'EndpointID
        '----------
        invoice.AccountingCustomerParty.Party.EndpointID = New EHF.EndpointIDType
        ' The customer endpoint gets a value only with a non-blank CompanyNo, which WriteEhf
        ' already requires. The endpoint value is the digits of that number.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            invoice.AccountingCustomerParty.Party.EndpointID = New EHF.EndpointIDType
            invoice.AccountingCustomerParty.Party.EndpointID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            ' The scheme follows the customer's mailing country: no country (ID 0) or NO gives
            ' 0192, SE gives 0007 and DK gives 0096. Any other country leaves schemeID unset.
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                invoice.AccountingCustomerParty.Party.EndpointID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                invoice.AccountingCustomerParty.Party.EndpointID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                invoice.AccountingCustomerParty.Party.EndpointID.schemeID = "0096"
            End If
        End If

        'PartyIdentification
        '-------------------
        ReDim invoice.AccountingCustomerParty.Party.PartyIdentification(0)
        invoice.AccountingCustomerParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
        invoice.AccountingCustomerParty.Party.PartyIdentification(0).ID = New EHF.IDType
        ' PartyIdentification carries the internal customer number without a scheme.
        invoice.AccountingCustomerParty.Party.PartyIdentification(0).ID.Value = Order.GetCustomer.CustomerNo

        'PartyName
        '---------
        ReDim invoice.AccountingCustomerParty.Party.PartyName(0)
        invoice.AccountingCustomerParty.Party.PartyName(0) = New EHF.PartyNameType
        invoice.AccountingCustomerParty.Party.PartyName(0).Name = New EHF.NameType1
        invoice.AccountingCustomerParty.Party.PartyName(0).Name.Value = Order.GetCustomer.Name

        'PostAddress
        '-----------
        invoice.AccountingCustomerParty.Party.PostalAddress = New EHF.AddressType
        ' Unlike the supplier address, each blank customer address field is left out instead of
        ' being written empty.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingAddress) Then
            invoice.AccountingCustomerParty.Party.PostalAddress.StreetName = New EHF.StreetNameType
            invoice.AccountingCustomerParty.Party.PostalAddress.StreetName.Value = Order.GetCustomer.MailingAddress
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingZip) Then
            invoice.AccountingCustomerParty.Party.PostalAddress.PostalZone = New EHF.PostalZoneType
            invoice.AccountingCustomerParty.Party.PostalAddress.PostalZone.Value = Order.GetCustomer.MailingZip
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCity) Then
            invoice.AccountingCustomerParty.Party.PostalAddress.CityName = New EHF.CityNameType
            invoice.AccountingCustomerParty.Party.PostalAddress.CityName.Value = Order.GetCustomer.MailingCity
        End If
        invoice.AccountingCustomerParty.Party.PostalAddress.Country = New EHF.CountryType
        invoice.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode = New EHF.IdentificationCodeType
        ' A customer without an Alpha2 country code is written as NO.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCountry.Alpha2) Then
            invoice.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = Order.GetCustomer.MailingCountry.Alpha2
        Else
            invoice.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"
        End If


        'PartyLegalEntity
        '----------------
        ReDim invoice.AccountingCustomerParty.Party.PartyLegalEntity(0)
        invoice.AccountingCustomerParty.Party.PartyLegalEntity(0) = New EHF.PartyLegalEntityType
        invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName = New EHF.RegistrationNameType
        ' The legal name is always the customer's name; the organisation digits are added only
        ' when CompanyNo is set.
        invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName.Value = Order.GetCustomer.Name
        ' The scheme uses the same country rule as the endpoint: ID 0 or NO gives 0192, SE gives
        ' 0007, DK gives 0096, and other countries get no scheme.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID = New EHF.CompanyIDType
            invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                invoice.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0096"
            End If
        End If
        'Contact
        '-------
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            ' The customer's contact name is YourRef, the same text that went into BuyerReference.
            invoice.AccountingCustomerParty.Party.Contact = New EHF.ContactType
            invoice.AccountingCustomerParty.Party.Contact.Name = New EHF.NameType1
            invoice.AccountingCustomerParty.Party.Contact.Name.Value = Order.YourRef
        End If

        ' Delivery - (CII44 og 1, BG24 og 34 og 29 (Delivery location id(34 schemeId default endres ikke))
        '================================================================================================
        ReDim invoice.Delivery(0)
        ' Exactly one delivery block is always written, and its party, location, address and
        ' country objects are created up front so both branches below only fill values.
        invoice.Delivery(0) = New EHF.DeliveryType
        invoice.Delivery(0).ActualDeliveryDate = New EHF.ActualDeliveryDateType
        ' The delivery date falls back from DeliveryDate to InvoiceDate and finally to the current
        ' time, using If() coalescing over the nullable dates.
        invoice.Delivery(0).ActualDeliveryDate.Value = If(Order.DeliveryDate, If(Order.InvoiceDate, Now))
        invoice.Delivery(0).DeliveryParty = New EHF.PartyType
        invoice.Delivery(0).DeliveryLocation = New EHF.LocationType1
        invoice.Delivery(0).DeliveryLocation.Address = New EHF.AddressType
        invoice.Delivery(0).DeliveryLocation.Address.Country = New EHF.CountryType
        invoice.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode = New EHF.IdentificationCodeType

        ' A non-blank DeliveryName means the order carries its own delivery address: its name,
        ' street, zip and city are used, and the country is fixed to NO.
        If Not String.IsNullOrWhiteSpace(Order.DeliveryName) Then
            'leveringsadresse er forskjellig fra kundens visitingadresse
            ReDim invoice.Delivery(0).DeliveryParty.PartyName(0)
            invoice.Delivery(0).DeliveryParty.PartyName(0) = New EHF.PartyNameType
            invoice.Delivery(0).DeliveryParty.PartyName(0).Name = New EHF.NameType1
            invoice.Delivery(0).DeliveryParty.PartyName(0).Name.Value = Order.DeliveryName

            If Not String.IsNullOrWhiteSpace(Order.DeliveryAddress1) Then
                invoice.Delivery(0).DeliveryLocation.Address.StreetName = New EHF.StreetNameType
                invoice.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.DeliveryAddress1
            End If
            If Not String.IsNullOrWhiteSpace(Order.DeliveryZip) Then
                invoice.Delivery(0).DeliveryLocation.Address.PostalZone = New EHF.PostalZoneType
                invoice.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.DeliveryZip
            End If
            If Not String.IsNullOrWhiteSpace(Order.DeliveryCity) Then
                invoice.Delivery(0).DeliveryLocation.Address.CityName = New EHF.CityNameType
                invoice.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.DeliveryCity
            End If
            invoice.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = "NO"
        Else
            ReDim invoice.Delivery(0).DeliveryParty.PartyName(0)
            invoice.Delivery(0).DeliveryParty.PartyName(0) = New EHF.PartyNameType
            invoice.Delivery(0).DeliveryParty.PartyName(0).Name = New EHF.NameType1
            invoice.Delivery(0).DeliveryParty.PartyName(0).Name.Value = Order.Customer.Name

            ' Otherwise the customer's name is used. A blank visiting street switches all three
            ' address fields to the mailing ones, even when a visiting zip or city exists.
            If String.IsNullOrWhiteSpace(Order.Customer.VisitingAddress) Then
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingAddress) Then
                    invoice.Delivery(0).DeliveryLocation.Address.StreetName = New EHF.StreetNameType
                    invoice.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.Customer.MailingAddress
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingZip) Then
                    invoice.Delivery(0).DeliveryLocation.Address.PostalZone = New EHF.PostalZoneType
                    invoice.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.Customer.MailingZip
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.MailingCity) Then
                    invoice.Delivery(0).DeliveryLocation.Address.CityName = New EHF.CityNameType
                    invoice.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.Customer.MailingCity
                End If
            Else
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingAddress) Then
                    invoice.Delivery(0).DeliveryLocation.Address.StreetName = New EHF.StreetNameType
                    invoice.Delivery(0).DeliveryLocation.Address.StreetName.Value = Order.Customer.VisitingAddress
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingZip) Then
                    invoice.Delivery(0).DeliveryLocation.Address.PostalZone = New EHF.PostalZoneType
                    invoice.Delivery(0).DeliveryLocation.Address.PostalZone.Value = Order.Customer.VisitingZip
                End If
                If Not String.IsNullOrWhiteSpace(Order.Customer.VisitingCity) Then
                    invoice.Delivery(0).DeliveryLocation.Address.CityName = New EHF.CityNameType
                    invoice.Delivery(0).DeliveryLocation.Address.CityName.Value = Order.Customer.VisitingCity
                End If
            End If
            ' The delivery country in this branch comes from the customer's mailing country, with
            ' NO as the fallback when it has no Alpha2 code.
            If String.IsNullOrWhiteSpace(Order.Customer.MailingCountry.Alpha2) Then
                invoice.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = "NO"
            Else
                invoice.Delivery(0).DeliveryLocation.Address.Country.IdentificationCode.Value = Order.Customer.MailingCountry.Alpha2
            End If
        End If

        'Payment means - (CII44 og 1, BG24 og 29, FII og 2,BG 63 og 10)
        '==============================================================
        ' der F-kontoen,om lagt inn mottakernummer, veksles med faktura kontonummer
        Dim orderCurrency As Currency = Nothing
        ' orderCurrency is loaded only for foreign-currency orders; with ExchangeRate 0 it stays
        ' Nothing and the first branch below applies.
        If Order.ExchangeRate <> 0 Then orderCurrency = Order.GetCurrency
        ' The first branch covers home-currency orders, factoring orders and currencies without
        ' their own IBAN: a domestic account, plus an IBAN entry when the company setup has one.
        ' Only a foreign-currency order without factoring, whose currency has an IBAN, takes the
        ' Else branch and pays to that currency account.
        If Order.ExchangeRate = 0 OrElse Order.Factoring OrElse orderCurrency Is Nothing OrElse String.IsNullOrWhiteSpace(orderCurrency.IBAN) Then
            ReDim invoice.PaymentMeans(0)
            invoice.PaymentMeans(0) = New EHF.PaymentMeansType
            invoice.PaymentMeans(0).PaymentMeansCode = New EHF.PaymentMeansCodeType
            ' Every payment entry in this method uses code 31, and the KID, when present, is
            ' attached as PaymentID to each entry.
            invoice.PaymentMeans(0).PaymentMeansCode.Value = "31"
            If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                ReDim invoice.PaymentMeans(0).PaymentID(0)
                invoice.PaymentMeans(0).PaymentID(0) = New EHF.PaymentIDType
                invoice.PaymentMeans(0).PaymentID(0).Value = Order.KidCode
            End If
            Dim bankAccountNo As String
            ' With factoring the domestic account comes from a freshly constructed SetupFactoring,
            ' and the factoring name becomes PayeeParty so the buyer sees who receives the
            ' payment.
            If Order.Factoring Then
                ' Account numbers keep only their digits, so "1234.56.78901" becomes 12345678901.
                Dim setupFactoring As New SetupFactoring
                bankAccountNo = GetOnlyDigits(setupFactoring.BankAccount)
                If Not String.IsNullOrWhiteSpace(setupFactoring.Name) Then
                    invoice.PayeeParty = New EHF.PartyType
                    ReDim invoice.PayeeParty.PartyName(0)
                    invoice.PayeeParty.PartyName(0) = New EHF.PartyNameType
                    invoice.PayeeParty.PartyName(0).Name = New EHF.NameType1
                    invoice.PayeeParty.PartyName(0).Name.Value = setupFactoring.Name
                End If
            Else
                bankAccountNo = GetOnlyDigits(setup.BankAccount)
            End If
            ' A blank account after stripping leaves PayeeFinancialAccount out of the first entry,
            ' while the payment code and KID remain.
            If Not String.IsNullOrWhiteSpace(bankAccountNo) Then
                invoice.PaymentMeans(0).PayeeFinancialAccount = New EHF.FinancialAccountType
                invoice.PaymentMeans(0).PayeeFinancialAccount.ID = New EHF.IDType
                invoice.PaymentMeans(0).PayeeFinancialAccount.ID.Value = bankAccountNo
            End If
            If Not String.IsNullOrWhiteSpace(setup.IBAN) Then
                ' A company IBAN adds a second payment entry in slot 1 with the same code and KID.
                ' This IBAN comes from the company setup, even for factoring orders.
                ReDim Preserve invoice.PaymentMeans(2)
                invoice.PaymentMeans(1) = New EHF.PaymentMeansType
                invoice.PaymentMeans(1).PaymentMeansCode = New EHF.PaymentMeansCodeType
                invoice.PaymentMeans(1).PaymentMeansCode.Value = "31"
                If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                    ReDim invoice.PaymentMeans(1).PaymentID(0)
                    invoice.PaymentMeans(1).PaymentID(0) = New EHF.PaymentIDType
                    invoice.PaymentMeans(1).PaymentID(0).Value = Order.KidCode
                End If
                invoice.PaymentMeans(1).PayeeFinancialAccount = New EHF.FinancialAccountType
                invoice.PaymentMeans(1).PayeeFinancialAccount.ID = New EHF.IDType
                ' Spaces are removed and letters upper-cased, so "no12 3456 7890" becomes
                ' NO1234567890; the BIC, when set, becomes the branch ID.
                invoice.PaymentMeans(1).PayeeFinancialAccount.ID.Value = setup.IBAN.Replace(" ", "").ToUpper
                If Not String.IsNullOrWhiteSpace(setup.BIC) Then
                    invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch = New EHF.BranchType
                    invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New EHF.IDType
                    invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = setup.BIC
                End If
            End If

        Else 'denne delen kan bare være en waitingfor ho eller en multikurrency ordre hvor valuta konto er forskjellig fra kontoen i bedriftsoppsettet
            ' Else branch: a single payment entry is written into slot 1, using the currency's own
            ' IBAN and BIC with the same code and KID handling as above.
            ReDim Preserve invoice.PaymentMeans(2)
            invoice.PaymentMeans(1) = New EHF.PaymentMeansType
            invoice.PaymentMeans(1).PaymentMeansCode = New EHF.PaymentMeansCodeType
            invoice.PaymentMeans(1).PaymentMeansCode.Value = "31"
            If Not String.IsNullOrWhiteSpace(Order.KidCode) Then
                ReDim invoice.PaymentMeans(1).PaymentID(0)
                invoice.PaymentMeans(1).PaymentID(0) = New EHF.PaymentIDType
                invoice.PaymentMeans(1).PaymentID(0).Value = Order.KidCode
            End If
            invoice.PaymentMeans(1).PayeeFinancialAccount = New EHF.FinancialAccountType
            invoice.PaymentMeans(1).PayeeFinancialAccount.ID = New EHF.IDType
            ' The currency IBAN is normalised the same way as the company IBAN: spaces removed and
            ' upper-cased.
            invoice.PaymentMeans(1).PayeeFinancialAccount.ID.Value = orderCurrency.IBAN.Replace(" ", "").ToUpper
            If Not String.IsNullOrWhiteSpace(orderCurrency.BIC) Then
                invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch = New EHF.BranchType
                invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID = New EHF.IDType
                invoice.PaymentMeans(1).PayeeFinancialAccount.FinancialInstitutionBranch.ID.Value = orderCurrency.BIC
            End If
        End If

        'Betalingsbetingelser ikke i bruk iht BG 16
        '===========================================================================================

        'allowances and Charges
        '======================
        'delsummen, som skal stå på fakturaen til høyre (netto minus fordelingsgebyr og ubetalt vatLine.GetCurrencyValue(.VatAmount)
        Dim vatSpecifications As List(Of VatSpecification) = Order.VatSpecification
        ' The non-deductible VAT specification, if any, contributes its Vat to the net totals
        ' below; without one the amount is 0.
        Dim vatSpec As VatSpecification = VatSpecification.GetNotDecuctable(vatSpecifications)
        Dim notDeductableAmount As Decimal = If(vatSpec Is Nothing, 0, vatSpec.Vat)

        invoice.LegalMonetaryTotal = New EHF.MonetaryTotalType
        invoice.LegalMonetaryTotal.LineExtensionAmount = New EHF.LineExtensionAmountType
        ' Example with already converted values: NetAmount 1000, no non-deductible VAT, fee 50 and
        ' Amount 1250 give LineExtension 950, TaxExclusive 1000, and TaxInclusive and Payable 1250
        ' each. The fee is taken out of LineExtension because it is declared separately as a
        ' document-level charge below.
        invoice.LegalMonetaryTotal.LineExtensionAmount.Value = Math.Round(Order.GetCurrencyValue((Order.NetAmount + notDeductableAmount - Order.InvoiceFeeAmount)), 2, MidpointRounding.AwayFromZero)
        invoice.LegalMonetaryTotal.LineExtensionAmount.currencyID = invoice.DocumentCurrencyCode.Value
        invoice.LegalMonetaryTotal.TaxExclusiveAmount = New EHF.TaxExclusiveAmountType
        invoice.LegalMonetaryTotal.TaxExclusiveAmount.Value = Math.Round(Order.GetCurrencyValue((Order.NetAmount + notDeductableAmount)), 2, MidpointRounding.AwayFromZero)
        invoice.LegalMonetaryTotal.TaxExclusiveAmount.currencyID = invoice.DocumentCurrencyCode.Value
        invoice.LegalMonetaryTotal.TaxInclusiveAmount = New EHF.TaxInclusiveAmountType
        ' TaxInclusive and Payable are the same converted order amount, so no prepaid or rounding
        ' amount enters the totals.
        invoice.LegalMonetaryTotal.TaxInclusiveAmount.Value = Math.Round(Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        invoice.LegalMonetaryTotal.TaxInclusiveAmount.currencyID = invoice.DocumentCurrencyCode.Value
        invoice.LegalMonetaryTotal.PayableAmount = New EHF.PayableAmountType
        invoice.LegalMonetaryTotal.PayableAmount.Value = Math.Round(Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        invoice.LegalMonetaryTotal.PayableAmount.currencyID = invoice.DocumentCurrencyCode.Value

        'Fordelingsgebyr til høyre
        '========================
        If Order.InvoiceFeeAmount <> 0 Then
            ' A non-zero fee becomes the single document-level AllowanceCharge, with the same tax
            ' category as the fee and a reason text from SetupPrinting.
            ReDim invoice.AllowanceCharge(0)
            invoice.AllowanceCharge(0) = New EHF.AllowanceChargeType
            invoice.AllowanceCharge(0).ChargeIndicator = New EHF.ChargeIndicatorType
            ReDim invoice.AllowanceCharge(0).AllowanceChargeReason(0)
            invoice.AllowanceCharge(0).AllowanceChargeReason(0) = New EHF.AllowanceChargeReasonType
            ' A new SetupPrinting is created just to read InvoiceFeeName, since the instance
            ' passed to WriteEhf does not reach this method.
            Dim s As New SetupPrinting
            invoice.AllowanceCharge(0).AllowanceChargeReason(0).Value = s.InvoiceFeeName
            invoice.AllowanceCharge(0).Amount = New EHF.AmountType2
            invoice.AllowanceCharge(0).Amount.currencyID = invoice.DocumentCurrencyCode.Value
            ' A negative fee becomes an allowance (indicator False, code 95) with its sign
            ' flipped, so -30 is written as 30 and summed in AllowanceTotalAmount. A positive fee
            ' becomes a charge (indicator True, code HD) summed in ChargeTotalAmount.
            If Order.InvoiceFeeAmount < 0 Then 'reduksjon (Rabatt)
                invoice.AllowanceCharge(0).ChargeIndicator.Value = False
                invoice.AllowanceCharge(0).AllowanceChargeReasonCode = New EHF.AllowanceChargeReasonCodeType
                invoice.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "95"
                invoice.AllowanceCharge(0).Amount.Value = Math.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
                invoice.LegalMonetaryTotal.AllowanceTotalAmount = New EHF.AllowanceTotalAmountType
                invoice.LegalMonetaryTotal.AllowanceTotalAmount.currencyID = invoice.DocumentCurrencyCode.Value
                invoice.LegalMonetaryTotal.AllowanceTotalAmount.Value = Math.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            Else 'økning
                invoice.AllowanceCharge(0).ChargeIndicator.Value = True
                invoice.AllowanceCharge(0).AllowanceChargeReasonCode = New EHF.AllowanceChargeReasonCodeType
                invoice.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "HD"
                invoice.AllowanceCharge(0).Amount.Value = Math.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
                invoice.LegalMonetaryTotal.ChargeTotalAmount = New EHF.ChargeTotalAmountType
                invoice.LegalMonetaryTotal.ChargeTotalAmount.currencyID = invoice.DocumentCurrencyCode.Value
                invoice.LegalMonetaryTotal.ChargeTotalAmount.Value = Math.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            End If
            ReDim invoice.AllowanceCharge(0).TaxCategory(0)
            invoice.AllowanceCharge(0).TaxCategory(0) = New EHF.TaxCategoryType
            invoice.AllowanceCharge(0).TaxCategory(0).ID = New EHF.IDType
            ' The fee is classified as Normal VAT at Order.InvoiceFeeVat. For example, 25 gives S
            ' with percent 25, while 0 without VAT registration gives O and no percent.
            invoice.AllowanceCharge(0).TaxCategory(0).ID.Value = GetTaxCategory(Order.InvoiceFeeVat, VatTypeEnum.Normal, vatRegistered)
            ' Percent is left out only for category O.
            If invoice.AllowanceCharge(0).TaxCategory(0).ID.Value <> "O" Then
                invoice.AllowanceCharge(0).TaxCategory(0).Percent = New EHF.PercentType1
                invoice.AllowanceCharge(0).TaxCategory(0).Percent.Value = Math.Round(Order.InvoiceFeeVat, 2, MidpointRounding.AwayFromZero)
            End If
            invoice.AllowanceCharge(0).TaxCategory(0).TaxScheme = New EHF.TaxSchemeType
            invoice.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID = New EHF.IDType
            invoice.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID.Value = "VAT"
        End If

        'Tax spesification  for hver prosentserie (mva linjer)
        '=====================================================
        ReDim invoice.TaxTotal(0)
        ' Exactly one TaxTotal in the document currency always comes first; the NOK total, when
        ' needed, follows in slot 1.
        invoice.TaxTotal(0) = New EHF.TaxTotalType
        invoice.TaxTotal(0).TaxAmount = New EHF.TaxAmountType
        ' The document tax is the difference of the two rounded totals rather than a sum of the
        ' subtotals, so it always equals TaxInclusive minus TaxExclusive, e.g. 1250 - 1000 = 250.
        invoice.TaxTotal(0).TaxAmount.Value = invoice.LegalMonetaryTotal.TaxInclusiveAmount.Value - invoice.LegalMonetaryTotal.TaxExclusiveAmount.Value
        invoice.TaxTotal(0).TaxAmount.currencyID = invoice.DocumentCurrencyCode.Value

        ' One TaxSubtotal per VAT specification; an empty specification list gives a zero-length
        ' array.
        Dim subTotals(vatSpecifications.Count - 1) As EHF.TaxSubtotalType
        invoice.TaxTotal(0).TaxSubtotal = subTotals
        For i = 0 To vatSpecifications.Count - 1
            invoice.TaxTotal(0).TaxSubtotal(i) = New EHF.TaxSubtotalType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxableAmount = New EHF.TaxableAmountType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxAmount = New EHF.TaxAmountType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory = New EHF.TaxCategoryType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent = New EHF.PercentType1
            ' A non-deductible specification is listed at 0% with zero tax and its Amount as the
            ' taxable base. Other rows use Base, Percentage and Vat, each rounded to two decimals,
            ' e.g. base 800 at 25 gives taxable 800, percent 25 and tax 200.
            If vatSpecifications(i).VatType = VatTypeEnum.NotDecuctable Then
                invoice.TaxTotal(0).TaxSubtotal(i).TaxableAmount.Value = Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Amount), 2, MidpointRounding.AwayFromZero)
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent.Value = 0
                invoice.TaxTotal(0).TaxSubtotal(i).TaxAmount.Value = 0
            Else
                invoice.TaxTotal(0).TaxSubtotal(i).TaxableAmount.Value = Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Base), 2, MidpointRounding.AwayFromZero)
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent.Value = Math.Round(vatSpecifications(i).Percentage, 2, MidpointRounding.AwayFromZero)
                invoice.TaxTotal(0).TaxSubtotal(i).TaxAmount.Value = Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Vat), 2, MidpointRounding.AwayFromZero)
            End If
            invoice.TaxTotal(0).TaxSubtotal(i).TaxableAmount.currencyID = invoice.TaxTotal(0).TaxAmount.currencyID
            invoice.TaxTotal(0).TaxSubtotal(i).TaxAmount.currencyID = invoice.TaxTotal(0).TaxAmount.currencyID

            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID = New EHF.IDType
            ' The category comes from GetTaxCategory. Rows with E or O also carry an exemption
            ' reason text, attached for exactly those two letters.
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = GetTaxCategory(vatSpecifications(i).Percentage, vatSpecifications(i).VatType, vatRegistered)
            If invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = "E" Then
                ReDim invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0)
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0) = New EHF.TaxExemptionReasonType
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0).Value = "Fritt salg"
            ElseIf invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = "O" Then
                ReDim invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0)
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0) = New EHF.TaxExemptionReasonType
                invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0).Value = "Ikke mva pliktig"
            End If
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme = New EHF.TaxSchemeType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme.ID = New EHF.IDType
            invoice.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme.ID.Value = "VAT"
        Next

        'Valuta mva
        '----------
        If invoice.DocumentCurrencyCode.Value <> "NOK" Then
            ' For documents not in NOK, a second TaxTotal reports Order.VatAmount without
            ' conversion and tagged NOK, and TaxCurrencyCode is set to NOK. ReDim Preserve keeps
            ' the first TaxTotal.
            ReDim Preserve invoice.TaxTotal(1)
            invoice.TaxTotal(1) = New EHF.TaxTotalType
            invoice.TaxTotal(1).TaxAmount = New EHF.TaxAmountType
            invoice.TaxTotal(1).TaxAmount.Value = Order.VatAmount
            invoice.TaxTotal(1).TaxAmount.currencyID = "NOK"
            invoice.TaxCurrencyCode = New EHF.TaxCurrencyCodeType
            invoice.TaxCurrencyCode.Value = "NOK"
        End If

        'Fakturalinjer (tax, artikkler og kombinasjonen
        '==============================================
        ReDim invoice.InvoiceLine(Order.OrderLines.Count - 1)
        ' reminderDecimal carries rounding leftovers from one line to the next through
        ' RoundWithReminder, so the rounded line totals stay close to the sum of the unrounded
        ' ones.
        Dim reminderDecimal As Decimal = 0
        For i = 0 To Order.OrderLines.Count - 1
            If Order.OrderLines(i).Article.HideOnInvoice AndAlso Order.OrderLines(i).NetAmount = 0 Then Continue For 'dvs ikke generer linje for denne hvis artikkelen skal være skjult og nettoen er 0
            invoice.InvoiceLine(i) = New EHF.InvoiceLineType
            invoice.InvoiceLine(i).ID = New EHF.IDType
            ' Line IDs follow the position in Order.OrderLines, so a skipped hidden zero-amount
            ' line leaves its slot unset and its number unused, while later lines keep i + 1.
            invoice.InvoiceLine(i).ID.Value = (i + 1)

            'Linjetekst
            '----------
            If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Info) Then
                ReDim invoice.InvoiceLine(i).Note(0)
                invoice.InvoiceLine(i).Note(0) = New EHF.NoteType
                invoice.InvoiceLine(i).Note(0).Value = Order.OrderLines(i).Info
            End If
            'fakturert mengde
            invoice.InvoiceLine(i).InvoicedQuantity = New EHF.InvoicedQuantityType
            ' The quantity is the order line count as it stands, without conversion or rounding.
            invoice.InvoiceLine(i).InvoicedQuantity.Value = Order.OrderLines(i).Count
            ' Lines whose article has no unit, or a unit without a UNECERec20 code, get the
            ' default unit code NAR.
            If Order.OrderLines(i).Article.Unit.ID = 0 OrElse String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.Unit.UNECERec20) Then
                invoice.InvoiceLine(i).InvoicedQuantity.unitCode = "NAR"
            Else
                invoice.InvoiceLine(i).InvoicedQuantity.unitCode = Order.OrderLines(i).Article.Unit.UNECERec20
            End If
            'Netto summen
            invoice.InvoiceLine(i).LineExtensionAmount = New EHF.LineExtensionAmountType
            ' Lines with VatBase Contribution use Amount instead of NetAmount as their total, and
            ' their tax percent is written as 0 further down.
            If Order.OrderLines(i).VatBase = VatBase.Contribution Then
                'ETT (om ikke fradragsberettiget)
                invoice.InvoiceLine(i).LineExtensionAmount.Value = RoundWithReminder(Order.GetCurrencyValue(Order.OrderLines(i).Amount), reminderDecimal)
            Else
                invoice.InvoiceLine(i).LineExtensionAmount.Value = RoundWithReminder(Order.GetCurrencyValue(Order.OrderLines(i).NetAmount), reminderDecimal)
            End If
            invoice.InvoiceLine(i).LineExtensionAmount.currencyID = invoice.DocumentCurrencyCode.Value

            ' A line gets AccountingCost when it has serial numbers, or when its project differs
            ' from the order's project and setup.NoOrderdocumentsCashOrder is off. The project
            ' text comes first, and the serial numbers follow after two spaces as the SerialNo
            ' label and SerialNumbersString.
            If Order.OrderLines(i).SerialNumbers.Count > 0 OrElse Not (Order.OrderLines(i).Project.ID = Order.Project.ID OrElse setup.NoOrderdocumentsCashOrder) Then
                invoice.InvoiceLine(i).AccountingCost = New EHF.AccountingCostType
                'prosjekt
                If Not (Order.OrderLines(i).Project.ID = Order.Project.ID OrElse setup.NoOrderdocumentsCashOrder) Then invoice.InvoiceLine(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.OrderLines(i).Project.ProjectNo & " " & Order.OrderLines(i).Project.Name

                If Order.OrderLines(i).SerialNumbers.Count > 0 Then
                    If String.IsNullOrWhiteSpace(invoice.InvoiceLine(i).AccountingCost.Value) Then
                        invoice.InvoiceLine(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                    Else
                        invoice.InvoiceLine(i).AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                    End If
                End If
            End If
            ' lowerPrice holds the line's discount amount and is reused below to rebuild the unit
            ' price; it stays 0 for lines without a discount.
            Dim lowerPrice As Decimal = 0
            'Rabatt
            '------
            If Order.OrderLines(i).Discount <> 0 Then
                ' The reason reads like "20% discount" (format 0.##), while the amount is worked
                ' back from the line total already rounded above.
                ReDim invoice.InvoiceLine(i).AllowanceCharge(0)
                invoice.InvoiceLine(i).AllowanceCharge(0) = New EHF.AllowanceChargeType
                invoice.InvoiceLine(i).AllowanceCharge(0).ChargeIndicator = New EHF.ChargeIndicatorType
                invoice.InvoiceLine(i).AllowanceCharge(0).Amount = New EHF.AmountType2
                ReDim invoice.InvoiceLine(i).AllowanceCharge(0).AllowanceChargeReason(0)
                invoice.InvoiceLine(i).AllowanceCharge(0).AllowanceChargeReason(0) = New EHF.AllowanceChargeReasonType
                invoice.InvoiceLine(i).AllowanceCharge(0).AllowanceChargeReason(0).Value = Order.OrderLines(i).Discount.ToString("0.##") & "% discount"
                invoice.InvoiceLine(i).AllowanceCharge(0).Amount.currencyID = invoice.DocumentCurrencyCode.Value
                'navnet viser prosentrabatt, beløpet regnes fra nettosummen som faktisk ble fakturert for denne linja
                If Order.OrderLines(i).Discount = 100 Then
                    ' At 100% the line total is 0 and cannot be divided back by (1 - 1), so the
                    ' discount is taken as NetPrice times Count, e.g. 50 x 2 = 100.
                    lowerPrice = Math.Round(Order.GetCurrencyValue(Order.OrderLines(i).NetPrice * Order.OrderLines(i).Count), 2, MidpointRounding.AwayFromZero)
                Else
                    ' Other rates divide the line total back to its gross value: a line of 80 at
                    ' 20% gives 80 / 0.8 - 80 = 20.
                    lowerPrice = Math.Round(invoice.InvoiceLine(i).LineExtensionAmount.Value / (1 - (Order.OrderLines(i).Discount / 100)) - invoice.InvoiceLine(i).LineExtensionAmount.Value, 2, MidpointRounding.AwayFromZero)
                End If

                ' A positive result is written as an allowance; zero or negative turns the entry
                ' into a charge with the sign flipped, so Amount is never negative.
                If lowerPrice > 0 Then
                    invoice.InvoiceLine(i).AllowanceCharge(0).ChargeIndicator.Value = False
                    invoice.InvoiceLine(i).AllowanceCharge(0).Amount.Value = lowerPrice
                Else
                    invoice.InvoiceLine(i).AllowanceCharge(0).ChargeIndicator.Value = True
                    invoice.InvoiceLine(i).AllowanceCharge(0).Amount.Value = -lowerPrice
                End If
                invoice.InvoiceLine(i).AllowanceCharge(0).MultiplierFactorNumeric = New EHF.MultiplierFactorNumericType
                invoice.InvoiceLine(i).AllowanceCharge(0).MultiplierFactorNumeric.Value = Order.OrderLines(i).Discount  'antall% som rabatteres
                invoice.InvoiceLine(i).AllowanceCharge(0).BaseAmount = New EHF.BaseAmountType
                invoice.InvoiceLine(i).AllowanceCharge(0).BaseAmount.currencyID = invoice.DocumentCurrencyCode.Value
                ' BaseAmount is the amount divided by the rate: 20 / 0.2 = 100 in the example
                ' above, and at 100% the base equals the amount.
                invoice.InvoiceLine(i).AllowanceCharge(0).BaseAmount.Value = Math.Round(invoice.InvoiceLine(i).AllowanceCharge(0).Amount.Value / (Order.OrderLines(i).Discount / 100), 2, MidpointRounding.AwayFromZero)
            End If

            'Item
            '----
            invoice.InvoiceLine(i).Item = New EHF.ItemType
            invoice.InvoiceLine(i).Item.Name = New EHF.NameType1
            ' The item name is the line description, and the seller's item ID is the article
            ' number.
            invoice.InvoiceLine(i).Item.Name.Value = Order.OrderLines(i).Description
            invoice.InvoiceLine(i).Item.SellersItemIdentification = New EHF.ItemIdentificationType
            invoice.InvoiceLine(i).Item.SellersItemIdentification.ID = New EHF.IDType
            invoice.InvoiceLine(i).Item.SellersItemIdentification.ID.Value = Order.OrderLines(i).ArticleNo

            ' The size/colour EAN is preferred over the article's first EAN. Only a value that
            ' PELLANOR.Ean.IsGTIN13 accepts is written, under scheme 0088.
            If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).SizeColor.EanNoString) AndAlso PELLANOR.Ean.IsGTIN13(Order.OrderLines(i).SizeColor.EanNoString) Then
                invoice.InvoiceLine(i).Item.StandardItemIdentification = New EHF.ItemIdentificationType
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID = New EHF.IDType
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).SizeColor.EanNoString
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID.schemeID = "0088"
            ElseIf Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.FirstEanNo) AndAlso PELLANOR.Ean.IsGTIN13(Order.OrderLines(i).Article.FirstEanNo) Then
                invoice.InvoiceLine(i).Item.StandardItemIdentification = New EHF.ItemIdentificationType
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID = New EHF.IDType
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).Article.FirstEanNo
                invoice.InvoiceLine(i).Item.StandardItemIdentification.ID.schemeID = "0088"
            End If

            'taxCategory
            ReDim invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0)
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0) = New EHF.TaxCategoryType
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).ID = New EHF.IDType
            ' The line category comes from the line's VAT percentage and VatBase combined with the
            ' supplier's vatRegistered flag.
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).ID.Value = GetTaxCategory(Order.OrderLines(i).VatPercentage, Order.OrderLines(i).VatBase, vatRegistered)
            If invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).ID.Value <> "O" Then
                invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).Percent = New EHF.PercentType1
                ' Percent is omitted for category O; Contribution lines are written with 0 even
                ' when their VatPercentage is not zero.
                invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).Percent.Value = If(Order.OrderLines(i).VatBase = VatBase.Contribution, 0, Order.OrderLines(i).VatPercentage)
            End If
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).TaxScheme = New EHF.TaxSchemeType
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID = New EHF.IDType
            invoice.InvoiceLine(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID.Value = "VAT"

            invoice.InvoiceLine(i).Price = New EHF.PriceType
            invoice.InvoiceLine(i).Price.PriceAmount = New EHF.PriceAmountType
            ' Unit price: at 100% discount the converted NetPrice, unrounded. With another
            ' discount it is (line total + lowerPrice) / quantity, e.g. (80 + 20) / 2 = 50.
            ' Without a discount it is the line total divided by quantity, e.g. 90 / 3 = 30.
            If Order.OrderLines(i).Discount = 100 Then
                'hvis det er 100% rabbat så er enhetsprisen (utpreget/pr stykk) lik pris i ordrelinja og ikke "nettopris"
                invoice.InvoiceLine(i).Price.PriceAmount.Value = Order.GetCurrencyValue(Order.OrderLines(i).NetPrice)
            ElseIf Order.OrderLines(i).Discount <> 0 Then
                'bruk oppgitt linjesum og reverser prisjusteringsbeløpet fra prisen, og del på antall
                invoice.InvoiceLine(i).Price.PriceAmount.Value = ((invoice.InvoiceLine(i).LineExtensionAmount.Value + lowerPrice) / invoice.InvoiceLine(i).InvoicedQuantity.Value)
            Else
                'bruk oppgitt linjesum delt på antallet som ble ført
                invoice.InvoiceLine(i).Price.PriceAmount.Value = invoice.InvoiceLine(i).LineExtensionAmount.Value / invoice.InvoiceLine(i).InvoicedQuantity.Value
            End If
            invoice.InvoiceLine(i).Price.PriceAmount.currencyID = invoice.DocumentCurrencyCode.Value
        Next

        Return invoice
    End Function
    ''' <summary>
    ''' Rounds value plus the carried remainder to two decimals and stores the new leftover in
    ''' reminder, so rounding differences do not pile up across a sequence of lines. Callers must
    ''' start reminder at 0 and pass the same variable for every line of one document.
    ''' </summary>
    Private Shared Function RoundWithReminder(value As Decimal, ByRef reminder As Decimal) As Decimal
        ' Math.Round with two arguments uses banker's rounding, unlike the AwayFromZero rounding
        ' used elsewhere. Example with two values of 1.005: the first rounds to 1.00 and leaves
        ' 0.005, the second rounds 1.010 to 1.01 and leaves 0, totalling 2.01 like the exact sum.
        Dim result = Math.Round(value + reminder, 2)
        reminder = value + reminder - result
        Return result
    End Function

    ''' <summary>
    ''' Builds the credit-note counterpart of GetEhfInvoice for an order with a negative amount. The
    ''' order's amounts are negated, so the document carries positive values: Amount -1250 gives
    ''' PayableAmount 1250. Because of that negation, the allowance and charge roles of the fee are
    ''' swapped and the line discount signs are handled accordingly. It sets no due date, delivery
    ''' block or payment means.
    ''' </summary>
    Private Shared Function GetEhfCreditNote(ByVal Order As Order, ByVal setup As Setup, ByVal Culture As System.Globalization.CultureInfo, ByVal pdf As C1PdfDocument) As EHF.CreditNoteType
        Dim creditNote As New EHF.CreditNoteType

        creditNote.CustomizationID = New EHF.CustomizationIDType
        creditNote.CustomizationID.Value = "urn:cen.eu:en16931:2017#compliant#urn:fdc:peppol.eu:2017:poacc:billing:3.0"
        creditNote.ProfileID = New EHF.ProfileIDType
        creditNote.ProfileID.Value = "urn:fdc:peppol.eu:2017:poacc:billing:01:1.0"
        creditNote.ID = New EHF.IDType
        creditNote.ID.Value = Order.InvoiceNo
        creditNote.IssueDate = New EHF.IssueDateType
        creditNote.IssueDate.Value = Order.InvoiceDate
        creditNote.CreditNoteTypeCode = New EHF.CreditNoteTypeCodeType
        ' Type code 381 is what makes the receiver read this document as a credit note rather than
        ' an invoice.
        creditNote.CreditNoteTypeCode.Value = "381"

        'Fritekst
        '--------
        If Not String.IsNullOrWhiteSpace(Order.Info) Then
            ReDim creditNote.Note(0)
            creditNote.Note(0) = New EHF.NoteType
            creditNote.Note(0).Value = Order.Info
        End If

        'Valutakode (Kun et fåtall tillatt)
        '----------------------------------
        creditNote.DocumentCurrencyCode = New EHF.DocumentCurrencyCodeType
        ' Same currency rule as the invoice: an ExchangeRate of 0 gives NOK, otherwise
        ' Order.CurrencyISO.
        If Order.ExchangeRate = 0 Then
            creditNote.DocumentCurrencyCode.Value = "NOK"
        Else
            creditNote.DocumentCurrencyCode.Value = Order.CurrencyISO
        End If

        'Referanse vår (kun koden)
        '-------------------------
        If Not String.IsNullOrWhiteSpace(Order.YourRef) Then
            creditNote.BuyerReference = New EHF.BuyerReferenceType
            creditNote.BuyerReference.Value = Order.YourRef
        End If

        'Avdeling/Prosjekt
        '-----------------
        If Order.Department.ID > 0 OrElse Order.Project.ID > 0 Then
            creditNote.AccountingCost = New EHF.AccountingCostType
            If Order.Department.ID > 0 Then creditNote.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Department", Culture) & ": " & Order.Department.Name
            If Order.Project.ID > 0 Then
                If String.IsNullOrWhiteSpace(creditNote.AccountingCost.Value) Then
                    creditNote.AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                Else
                    creditNote.AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.Project.ProjectNo & " " & Order.Project.Name
                End If
            End If
        End If

        'Ordrereferanser
        '---------------
        creditNote.OrderReference = New EHF.OrderReferenceType
        creditNote.OrderReference.ID = New EHF.IDType
        ' As on the invoice, a missing Reference is written as the literal NA.
        If String.IsNullOrWhiteSpace(Order.Reference) Then creditNote.OrderReference.ID.Value = "NA" Else creditNote.OrderReference.ID.Value = Order.Reference
        creditNote.OrderReference.SalesOrderID = New EHF.SalesOrderIDType
        creditNote.OrderReference.SalesOrderID.Value = Order.ID

        'Deres referanse
        '---------------
        ReDim creditNote.AdditionalDocumentReference(0)
        creditNote.AdditionalDocumentReference(0) = New EHF.DocumentReferenceType
        creditNote.AdditionalDocumentReference(0).ID = New EHF.IDType
        creditNote.AdditionalDocumentReference(0).ID.schemeID = "VN"
        ' Slot 0 always holds the order ID with scheme VN and document type 130; the PDF, when
        ' given, goes into slot 1.
        creditNote.AdditionalDocumentReference(0).ID.Value = Order.ID
        creditNote.AdditionalDocumentReference(0).DocumentTypeCode = New EHF.DocumentTypeCodeType
        creditNote.AdditionalDocumentReference(0).DocumentTypeCode.Value = "130"
        'PDF (fra 2018 standarder)
        '------------
        If pdf IsNot Nothing Then
            ' The attachment is labelled "Kreditnota" plus the number and described as "credit
            ' note"; for invoice number 1001 the file is named Kreditnota1001.pdf.
            ReDim Preserve creditNote.AdditionalDocumentReference(1)
            creditNote.AdditionalDocumentReference(1) = New EHF.DocumentReferenceType
            creditNote.AdditionalDocumentReference(1).ID = New EHF.IDType
            creditNote.AdditionalDocumentReference(1).ID.Value = "Kreditnota " & Order.InvoiceNo
            ReDim creditNote.AdditionalDocumentReference(1).DocumentDescription(0)
            creditNote.AdditionalDocumentReference(1).DocumentDescription(0) = New EHF.DocumentDescriptionType
            creditNote.AdditionalDocumentReference(1).DocumentDescription(0).Value = "credit note"
            creditNote.AdditionalDocumentReference(1).Attachment = New EHF.AttachmentType
            creditNote.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject = New EHF.EmbeddedDocumentBinaryObjectType
            Using ms As New MemoryStream
                pdf.Save(ms)
                creditNote.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.Value = ms.ToArray
                creditNote.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.mimeCode = "application/pdf"
                creditNote.AdditionalDocumentReference(1).Attachment.EmbeddedDocumentBinaryObject.filename = "Kreditnota" & Order.InvoiceNo & ".pdf"
            End Using
        End If

        ' Leverandør
        '===========
        creditNote.AccountingSupplierParty = New EHF.SupplierPartyType
        creditNote.AccountingSupplierParty.Party = New EHF.PartyType

        'EndpointID
        '----------
        creditNote.AccountingSupplierParty.Party.EndpointID = New EHF.EndpointIDType
        ' The supplier's endpoint and identifications follow the same rules as in GetEhfInvoice:
        ' organisation digits under 0192, plus the GLN under 0088 when set.
        creditNote.AccountingSupplierParty.Party.EndpointID.Value = GetOnlyDigits(setup.CompanyNo)
        creditNote.AccountingSupplierParty.Party.EndpointID.schemeID = "0192"

        'PartyIdentification
        '-------------------
        If Not String.IsNullOrWhiteSpace(setup.Gln) Then
            ReDim creditNote.AccountingSupplierParty.Party.PartyIdentification(1)
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID = New EHF.IDType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = "0192"
            creditNote.AccountingSupplierParty.Party.PartyIdentification(1) = New EHF.PartyIdentificationType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(1).ID = New EHF.IDType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(1).ID.Value = setup.Gln
            creditNote.AccountingSupplierParty.Party.PartyIdentification(1).ID.schemeID = "0088"
        Else
            ReDim creditNote.AccountingSupplierParty.Party.PartyIdentification(0)
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID = New EHF.IDType
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID.Value = GetOnlyDigits(setup.CompanyNo)
            creditNote.AccountingSupplierParty.Party.PartyIdentification(0).ID.schemeID = "0192"
        End If
        'PartyName
        '---------
        ReDim creditNote.AccountingSupplierParty.Party.PartyName(0)
        creditNote.AccountingSupplierParty.Party.PartyName(0) = New EHF.PartyNameType
        creditNote.AccountingSupplierParty.Party.PartyName(0).Name = New EHF.NameType1
        creditNote.AccountingSupplierParty.Party.PartyName(0).Name.Value = setup.Name

        'PostAddress
        '-----------
        creditNote.AccountingSupplierParty.Party.PostalAddress = New EHF.AddressType
        creditNote.AccountingSupplierParty.Party.PostalAddress.StreetName = New EHF.StreetNameType
        creditNote.AccountingSupplierParty.Party.PostalAddress.StreetName.Value = setup.MailingAddress
        creditNote.AccountingSupplierParty.Party.PostalAddress.PostalZone = New EHF.PostalZoneType
        creditNote.AccountingSupplierParty.Party.PostalAddress.PostalZone.Value = setup.MailingZip
        creditNote.AccountingSupplierParty.Party.PostalAddress.CityName = New EHF.CityNameType
        creditNote.AccountingSupplierParty.Party.PostalAddress.CityName.Value = setup.MailingCity
        creditNote.AccountingSupplierParty.Party.PostalAddress.Country = New EHF.CountryType
        creditNote.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode = New EHF.IdentificationCodeType
        creditNote.AccountingSupplierParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"

        'PartyTaxScheme
        '--------------
        Dim vatRegistered As Boolean = False
        ' vatRegistered is detected from the "mva" text in CompanyNo, as on the invoice, and
        ' steers every GetTaxCategory call below.
        If setup.CompanyNo.ToLower.Contains("mva") Then
            vatRegistered = True
            ReDim creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0)
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0) = New EHF.PartyTaxSchemeType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID = New EHF.CompanyIDType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0).CompanyID.Value = "NO" & GetOnlyDigits(setup.CompanyNo) & "MVA"
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme = New EHF.TaxSchemeType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID = New EHF.IDType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(0).TaxScheme.ID.Value = "VAT"
        End If
        ' Adds the TAX entry behind the VAT entry, or as the only entry, using the same
        ' grow-by-one ReDim Preserve as the invoice.
        If setup.CompanyNo.ToLower.Contains("foretaksregisteret") Then
            ReDim Preserve creditNote.AccountingSupplierParty.Party.PartyTaxScheme(If(creditNote.AccountingSupplierParty.Party.PartyTaxScheme Is Nothing, 0, creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length))
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1) = New EHF.PartyTaxSchemeType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID = New EHF.CompanyIDType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).CompanyID.Value = "Foretaksregisteret"
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme = New EHF.TaxSchemeType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID = New EHF.IDType
            creditNote.AccountingSupplierParty.Party.PartyTaxScheme(creditNote.AccountingSupplierParty.Party.PartyTaxScheme.Length - 1).TaxScheme.ID.Value = "TAX"
        End If
        'PartyLegalEntity
        '----------------
        ReDim creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0)
        creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0) = New EHF.PartyLegalEntityType
        creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName = New EHF.RegistrationNameType
        ' Here any Name2 ending in "AS" counts, with or without a preceding space, e.g. both
        ' "Firma AS" and "FIRMAAS"; otherwise setup.Name is used.
        If setup.Name2.EndsWith("AS") Then
            creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name2
        Else
            creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).RegistrationName.Value = setup.Name
        End If
        creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID = New EHF.CompanyIDType
        creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(setup.CompanyNo)
        creditNote.AccountingSupplierParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"

        'contact
        '-------
        creditNote.AccountingSupplierParty.Party.Contact = New EHF.ContactType
        creditNote.AccountingSupplierParty.Party.Contact.Name = New EHF.NameType1
        creditNote.AccountingSupplierParty.Party.Contact.Name.Value = Order.Employee.Name
        If String.IsNullOrWhiteSpace(Order.Employee.Phone) Then
            If Not String.IsNullOrWhiteSpace(setup.Telephone) Then
                creditNote.AccountingSupplierParty.Party.Contact.Telephone = New EHF.TelephoneType
                creditNote.AccountingSupplierParty.Party.Contact.Telephone.Value = setup.Telephone
            End If
        Else
            creditNote.AccountingSupplierParty.Party.Contact.Telephone = New EHF.TelephoneType
            creditNote.AccountingSupplierParty.Party.Contact.Telephone.Value = Order.Employee.Phone
        End If
        If String.IsNullOrWhiteSpace(Order.Employee.Email) Then
            If Not String.IsNullOrWhiteSpace(setup.CompanyEmail) Then
                creditNote.AccountingSupplierParty.Party.Contact.ElectronicMail = New EHF.ElectronicMailType
                creditNote.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = setup.CompanyEmail
            End If
        Else
            creditNote.AccountingSupplierParty.Party.Contact.ElectronicMail = New EHF.ElectronicMailType
            creditNote.AccountingSupplierParty.Party.Contact.ElectronicMail.Value = Order.Employee.Email
        End If

        ' Kjøper
        '=======
        creditNote.AccountingCustomerParty = New EHF.CustomerPartyType
        creditNote.AccountingCustomerParty.Party = New EHF.PartyType
        'EndpointID
        '----------
        creditNote.AccountingCustomerParty.Party.EndpointID = New EHF.EndpointIDType
        ' The customer's endpoint and legal-entity scheme come from the mailing country: ID 0 or
        ' NO gives 0192, SE gives 0007, DK gives 0096, and other countries get no scheme.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            creditNote.AccountingCustomerParty.Party.EndpointID = New EHF.EndpointIDType
            creditNote.AccountingCustomerParty.Party.EndpointID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                creditNote.AccountingCustomerParty.Party.EndpointID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                creditNote.AccountingCustomerParty.Party.EndpointID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                creditNote.AccountingCustomerParty.Party.EndpointID.schemeID = "0096"
            End If
        End If

        'PartyIdentification
        '-------------------
        ReDim creditNote.AccountingCustomerParty.Party.PartyIdentification(0)
        creditNote.AccountingCustomerParty.Party.PartyIdentification(0) = New EHF.PartyIdentificationType
        creditNote.AccountingCustomerParty.Party.PartyIdentification(0).ID = New EHF.IDType
        ' Customer number, name and address are mapped exactly as on the invoice, with blank
        ' address fields left out.
        creditNote.AccountingCustomerParty.Party.PartyIdentification(0).ID.Value = Order.GetCustomer.CustomerNo

        'PartyName
        '---------
        ReDim creditNote.AccountingCustomerParty.Party.PartyName(0)
        creditNote.AccountingCustomerParty.Party.PartyName(0) = New EHF.PartyNameType
        creditNote.AccountingCustomerParty.Party.PartyName(0).Name = New EHF.NameType1
        creditNote.AccountingCustomerParty.Party.PartyName(0).Name.Value = Order.GetCustomer.Name

        'PostAddress
        '-----------
        creditNote.AccountingCustomerParty.Party.PostalAddress = New EHF.AddressType
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingAddress) Then
            creditNote.AccountingCustomerParty.Party.PostalAddress.StreetName = New EHF.StreetNameType
            creditNote.AccountingCustomerParty.Party.PostalAddress.StreetName.Value = Order.GetCustomer.MailingAddress
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingZip) Then
            creditNote.AccountingCustomerParty.Party.PostalAddress.PostalZone = New EHF.PostalZoneType
            creditNote.AccountingCustomerParty.Party.PostalAddress.PostalZone.Value = Order.GetCustomer.MailingZip
        End If
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCity) Then
            creditNote.AccountingCustomerParty.Party.PostalAddress.CityName = New EHF.CityNameType
            creditNote.AccountingCustomerParty.Party.PostalAddress.CityName.Value = Order.GetCustomer.MailingCity
        End If
        creditNote.AccountingCustomerParty.Party.PostalAddress.Country = New EHF.CountryType
        creditNote.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode = New EHF.IdentificationCodeType
        ' Missing country code falls back to NO, as on the invoice.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.MailingCountry.Alpha2) Then
            creditNote.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = Order.GetCustomer.MailingCountry.Alpha2
        Else
            creditNote.AccountingCustomerParty.Party.PostalAddress.Country.IdentificationCode.Value = "NO"
        End If
        'PartyLegalEntity
        '----------------
        ReDim creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0)
        creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0) = New EHF.PartyLegalEntityType
        creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName = New EHF.RegistrationNameType
        creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).RegistrationName.Value = Order.GetCustomer.Name
        ' The organisation digits are written only when CompanyNo has visible text, which WriteEhf
        ' requires anyway.
        If Not String.IsNullOrWhiteSpace(Order.GetCustomer.CompanyNo) Then
            creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID = New EHF.CompanyIDType
            creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.Value = GetOnlyDigits(Order.GetCustomer.CompanyNo)
            If Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "NO" Then
                creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0192"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "SE" Then
                creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0007"
            ElseIf Order.GetCustomer.MailingCountry.ID = 0 OrElse Order.GetCustomer.MailingCountry.Alpha2.ToUpper = "DK" Then
                creditNote.AccountingCustomerParty.Party.PartyLegalEntity(0).CompanyID.schemeID = "0096"
            End If
        End If

        ' Kredittnotaene
        '==============
        'allowances and Charges
        '======================
        'delsummen, som skal stå på fakturaen til høyre (netto minus fordelingsgebyr og ubetalt vatLine.GetCurrencyValue(.VatAmount)
        Dim vatSpecifications As List(Of VatSpecification) = Order.VatSpecification
        Dim vatSpec As VatSpecification = VatSpecification.GetNotDecuctable(vatSpecifications)
        ' With no non-deductible specification the added amount is 0.
        Dim notDeductableAmount As Decimal = If(vatSpec Is Nothing, 0, vatSpec.Vat)

        creditNote.LegalMonetaryTotal = New EHF.MonetaryTotalType
        creditNote.LegalMonetaryTotal.LineExtensionAmount = New EHF.LineExtensionAmountType
        ' These are the invoice formulas negated. With converted values NetAmount -1000, fee -50
        ' and Amount -1250, LineExtension is 950, TaxExclusive 1000, and TaxInclusive and Payable
        ' 1250 each.
        creditNote.LegalMonetaryTotal.LineExtensionAmount.Value = Math.Round(-Order.GetCurrencyValue((Order.NetAmount + notDeductableAmount - Order.InvoiceFeeAmount)), 2, MidpointRounding.AwayFromZero)
        creditNote.LegalMonetaryTotal.LineExtensionAmount.currencyID = creditNote.DocumentCurrencyCode.Value
        creditNote.LegalMonetaryTotal.TaxExclusiveAmount = New EHF.TaxExclusiveAmountType
        creditNote.LegalMonetaryTotal.TaxExclusiveAmount.Value = Math.Round(-Order.GetCurrencyValue((Order.NetAmount + notDeductableAmount)), 2, MidpointRounding.AwayFromZero)
        creditNote.LegalMonetaryTotal.TaxExclusiveAmount.currencyID = creditNote.DocumentCurrencyCode.Value
        'Ubetalt merverdi
        '----------------
        creditNote.LegalMonetaryTotal.TaxInclusiveAmount = New EHF.TaxInclusiveAmountType
        ' TaxInclusive and Payable are the same negated amount, so nothing is deducted as prepaid.
        creditNote.LegalMonetaryTotal.TaxInclusiveAmount.Value = Math.Round(-Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        creditNote.LegalMonetaryTotal.TaxInclusiveAmount.currencyID = creditNote.DocumentCurrencyCode.Value


        creditNote.LegalMonetaryTotal.PayableAmount = New EHF.PayableAmountType
        creditNote.LegalMonetaryTotal.PayableAmount.Value = Math.Round(-Order.GetCurrencyValue(Order.Amount), 2, MidpointRounding.AwayFromZero)
        creditNote.LegalMonetaryTotal.PayableAmount.currencyID = creditNote.DocumentCurrencyCode.Value

        'Fordelingsgebyr til høyre
        '========================
        If Order.InvoiceFeeAmount <> 0 Then
            ' The fee again becomes one document-level AllowanceCharge, with its reason text read
            ' from a new SetupPrinting.
            ReDim creditNote.AllowanceCharge(0)
            creditNote.AllowanceCharge(0) = New EHF.AllowanceChargeType
            creditNote.AllowanceCharge(0).ChargeIndicator = New EHF.ChargeIndicatorType
            ReDim creditNote.AllowanceCharge(0).AllowanceChargeReason(0)
            creditNote.AllowanceCharge(0).AllowanceChargeReason(0) = New EHF.AllowanceChargeReasonType
            Dim s As New SetupPrinting
            creditNote.AllowanceCharge(0).AllowanceChargeReason(0).Value = s.InvoiceFeeName
            creditNote.AllowanceCharge(0).Amount = New EHF.AmountType2
            creditNote.AllowanceCharge(0).Amount.currencyID = creditNote.DocumentCurrencyCode.Value
            If Order.InvoiceFeeAmount < 0 Then 'reduksjon (Rabatt)
                ' The roles are swapped relative to the invoice because the credit note flips the
                ' sign. A negative fee on the credit order becomes a charge (True, HD) of the
                ' positive amount, so -50 is written as 50 in ChargeTotalAmount. A positive fee
                ' becomes an allowance (False, 95).
                creditNote.AllowanceCharge(0).ChargeIndicator.Value = True
                creditNote.AllowanceCharge(0).AllowanceChargeReasonCode = New EHF.AllowanceChargeReasonCodeType
                creditNote.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "HD"
                creditNote.AllowanceCharge(0).Amount.Value = Math.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
                creditNote.LegalMonetaryTotal.ChargeTotalAmount = New EHF.ChargeTotalAmountType
                creditNote.LegalMonetaryTotal.ChargeTotalAmount.currencyID = creditNote.DocumentCurrencyCode.Value
                creditNote.LegalMonetaryTotal.ChargeTotalAmount.Value = Math.Round(-Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            Else 'økning
                creditNote.AllowanceCharge(0).ChargeIndicator.Value = False
                creditNote.AllowanceCharge(0).AllowanceChargeReasonCode = New EHF.AllowanceChargeReasonCodeType
                creditNote.AllowanceCharge(0).AllowanceChargeReasonCode.Value = "95"
                creditNote.AllowanceCharge(0).Amount.Value = Math.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
                creditNote.LegalMonetaryTotal.AllowanceTotalAmount = New EHF.AllowanceTotalAmountType
                creditNote.LegalMonetaryTotal.AllowanceTotalAmount.currencyID = creditNote.DocumentCurrencyCode.Value
                creditNote.LegalMonetaryTotal.AllowanceTotalAmount.Value = Math.Round(Order.GetCurrencyValue(Order.InvoiceFeeAmount), 2, MidpointRounding.AwayFromZero)
            End If
            ReDim creditNote.AllowanceCharge(0).TaxCategory(0)
            creditNote.AllowanceCharge(0).TaxCategory(0) = New EHF.TaxCategoryType
            creditNote.AllowanceCharge(0).TaxCategory(0).ID = New EHF.IDType
            ' The fee is classified as Normal VAT at InvoiceFeeVat; only category O drops the
            ' percent.
            creditNote.AllowanceCharge(0).TaxCategory(0).ID.Value = GetTaxCategory(Order.InvoiceFeeVat, VatTypeEnum.Normal, vatRegistered)
            If creditNote.AllowanceCharge(0).TaxCategory(0).ID.Value <> "O" Then
                creditNote.AllowanceCharge(0).TaxCategory(0).Percent = New EHF.PercentType1
                creditNote.AllowanceCharge(0).TaxCategory(0).Percent.Value = Math.Round(Order.InvoiceFeeVat, 2, MidpointRounding.AwayFromZero)
            End If
            creditNote.AllowanceCharge(0).TaxCategory(0).TaxScheme = New EHF.TaxSchemeType
            creditNote.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID = New EHF.IDType
            creditNote.AllowanceCharge(0).TaxCategory(0).TaxScheme.ID.Value = "VAT"
        End If

        'Tax spesification  for hver prosentserie (mva linjer)
        '=====================================================
        ReDim creditNote.TaxTotal(0)
        creditNote.TaxTotal(0) = New EHF.TaxTotalType
        creditNote.TaxTotal(0).TaxAmount = New EHF.TaxAmountType
        ' The document tax is again the difference of the two rounded, already negated totals,
        ' e.g. 1250 - 1000 = 250.
        creditNote.TaxTotal(0).TaxAmount.Value = creditNote.LegalMonetaryTotal.TaxInclusiveAmount.Value - creditNote.LegalMonetaryTotal.TaxExclusiveAmount.Value
        creditNote.TaxTotal(0).TaxAmount.currencyID = creditNote.DocumentCurrencyCode.Value
        Dim subTotals(vatSpecifications.Count - 1) As EHF.TaxSubtotalType
        creditNote.TaxTotal(0).TaxSubtotal = subTotals
        For i = 0 To vatSpecifications.Count - 1
            creditNote.TaxTotal(0).TaxSubtotal(i) = New EHF.TaxSubtotalType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxableAmount = New EHF.TaxableAmountType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxAmount = New EHF.TaxAmountType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory = New EHF.TaxCategoryType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent = New EHF.PercentType1
            If vatSpecifications(i).VatType = VatTypeEnum.NotDecuctable Then
                ' Subtotal amounts are rounded first and then negated, so -800 at 25 in the
                ' specification is written as taxable 800 with tax 200; the percent itself is
                ' never negated.
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxableAmount.Value = -(Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Amount), 2, MidpointRounding.AwayFromZero))
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent.Value = 0
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxAmount.Value = 0
            Else
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxableAmount.Value = -(Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Base), 2, MidpointRounding.AwayFromZero))
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.Percent.Value = Math.Round(vatSpecifications(i).Percentage, 2, MidpointRounding.AwayFromZero)
                ' Non-deductible rows keep 0% and zero tax, as on the invoice.
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxAmount.Value = -(Math.Round(Order.GetCurrencyValue(vatSpecifications(i).Vat), 2, MidpointRounding.AwayFromZero))
            End If
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxableAmount.currencyID = creditNote.TaxTotal(0).TaxAmount.currencyID
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxAmount.currencyID = creditNote.TaxTotal(0).TaxAmount.currencyID

            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID = New EHF.IDType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = GetTaxCategory(vatSpecifications(i).Percentage, vatSpecifications(i).VatType, vatRegistered)
            If creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = "E" Then
                ReDim creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0)
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0) = New EHF.TaxExemptionReasonType
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0).Value = "Fritt salg"
            ElseIf creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.ID.Value = "O" Then
                ReDim creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0)
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0) = New EHF.TaxExemptionReasonType
                creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxExemptionReason(0).Value = "Ikke mva pliktig"
            End If
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme = New EHF.TaxSchemeType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme.ID = New EHF.IDType
            creditNote.TaxTotal(0).TaxSubtotal(i).TaxCategory.TaxScheme.ID.Value = "VAT"
        Next

        'Valuta mva
        '----------
        If creditNote.DocumentCurrencyCode.Value <> "NOK" Then
            ReDim Preserve creditNote.TaxTotal(1)
            creditNote.TaxTotal(1) = New EHF.TaxTotalType
            creditNote.TaxTotal(1).TaxAmount = New EHF.TaxAmountType
            ' The NOK tax total negates Order.VatAmount without currency conversion, matching the
            ' sign flip of the other totals.
            creditNote.TaxTotal(1).TaxAmount.Value = -Order.VatAmount
            creditNote.TaxTotal(1).TaxAmount.currencyID = "NOK"
            creditNote.TaxCurrencyCode = New EHF.TaxCurrencyCodeType
            creditNote.TaxCurrencyCode.Value = "NOK"
        End If

        'Fakturalinjer (tax, artikkler og kombinasjonen
        '==============================================
        ReDim creditNote.CreditNoteLine(Order.OrderLines.Count - 1)
        ' Starts the remainder at 0 for this document's lines; it is shared across all credit note
        ' lines in order.
        Dim reminderDecimal As Decimal = 0
        For i = 0 To Order.OrderLines.Count - 1
            If Order.OrderLines(i).Article.HideOnInvoice AndAlso Order.OrderLines(i).NetAmount = 0 Then Continue For 'dvs ikke generer linje for denne hvis artikkelen skal være skjult og nettoen er 0
            creditNote.CreditNoteLine(i) = New EHF.CreditNoteLineType
            creditNote.CreditNoteLine(i).ID = New EHF.IDType
            creditNote.CreditNoteLine(i).ID.Value = (i + 1)

            'Linjetekst
            '----------
            If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Info) Then
                ReDim creditNote.CreditNoteLine(i).Note(0)
                creditNote.CreditNoteLine(i).Note(0) = New EHF.NoteType
                creditNote.CreditNoteLine(i).Note(0).Value = Order.OrderLines(i).Info
            End If
            'fakturert mengde
            creditNote.CreditNoteLine(i).CreditedQuantity = New EHF.CreditedQuantityType
            ' CreditedQuantity negates the line count, and the line total below is negated too, so
            ' a line with Count -2 and NetAmount -80 gives quantity 2 and amount 80, and its unit
            ' price stays positive.
            creditNote.CreditNoteLine(i).CreditedQuantity.Value = -Order.OrderLines(i).Count
            If Order.OrderLines(i).Article.Unit.ID = 0 OrElse String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.Unit.UNECERec20) Then
                creditNote.CreditNoteLine(i).CreditedQuantity.unitCode = "NAR"
            Else
                creditNote.CreditNoteLine(i).CreditedQuantity.unitCode = Order.OrderLines(i).Article.Unit.UNECERec20
            End If
            'Netto summen
            creditNote.CreditNoteLine(i).LineExtensionAmount = New EHF.LineExtensionAmountType
            ' The negation happens before RoundWithReminder, so the carried remainder runs in the
            ' sign of the document values, not of the order.
            If Order.OrderLines(i).VatBase = VatBase.Contribution Then
                'ETT (om ikke fradragsberettiget)
                creditNote.CreditNoteLine(i).LineExtensionAmount.Value = RoundWithReminder(-Order.GetCurrencyValue(Order.OrderLines(i).Amount), reminderDecimal)
            Else
                creditNote.CreditNoteLine(i).LineExtensionAmount.Value = RoundWithReminder(-Order.GetCurrencyValue(Order.OrderLines(i).NetAmount), reminderDecimal)
            End If
            creditNote.CreditNoteLine(i).LineExtensionAmount.currencyID = creditNote.DocumentCurrencyCode.Value
            ' A line carries AccountingCost under the same rule as on the invoice: serial numbers,
            ' or a project other than the order's while setup.NoOrderdocumentsCashOrder is off.
            If Order.OrderLines(i).SerialNumbers.Count > 0 OrElse Not (Order.OrderLines(i).Project.ID = Order.Project.ID OrElse setup.NoOrderdocumentsCashOrder) Then
                creditNote.CreditNoteLine(i).AccountingCost = New EHF.AccountingCostType
                'prosjekt
                If Not (Order.OrderLines(i).Project.ID = Order.Project.ID OrElse setup.NoOrderdocumentsCashOrder) Then creditNote.CreditNoteLine(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ProjectNo", Culture) & ": " & Order.OrderLines(i).Project.ProjectNo & " " & Order.OrderLines(i).Project.Name

                If Order.OrderLines(i).SerialNumbers.Count > 0 Then
                    If String.IsNullOrWhiteSpace(creditNote.CreditNoteLine(i).AccountingCost.Value) Then
                        creditNote.CreditNoteLine(i).AccountingCost.Value = My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                    Else
                        creditNote.CreditNoteLine(i).AccountingCost.Value &= "  " & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("SerialNo", Culture) & ": " & Order.OrderLines(i).SerialNumbersString
                    End If
                End If
            End If

            ' Holds the discount amount in document sign, reused below to rebuild the unit price;
            ' 0 for lines without a discount.
            Dim lowerPrice As Decimal = 0
            'Rabatt
            '------
            If Order.OrderLines(i).Discount <> 0 Then
                ' The reason text is built as on the invoice, e.g. "20% discount".
                ReDim creditNote.CreditNoteLine(i).AllowanceCharge(0)
                creditNote.CreditNoteLine(i).AllowanceCharge(0) = New EHF.AllowanceChargeType
                creditNote.CreditNoteLine(i).AllowanceCharge(0).ChargeIndicator = New EHF.ChargeIndicatorType
                creditNote.CreditNoteLine(i).AllowanceCharge(0).Amount = New EHF.AmountType2
                ReDim creditNote.CreditNoteLine(i).AllowanceCharge(0).AllowanceChargeReason(0)
                creditNote.CreditNoteLine(i).AllowanceCharge(0).AllowanceChargeReason(0) = New EHF.AllowanceChargeReasonType
                creditNote.CreditNoteLine(i).AllowanceCharge(0).AllowanceChargeReason(0).Value = Order.OrderLines(i).Discount.ToString("0.##") & "% discount"
                creditNote.CreditNoteLine(i).AllowanceCharge(0).Amount.currencyID = creditNote.DocumentCurrencyCode.Value
                'navnet viser prosentrabatt, beløpet regnes fra nettosummen som faktisk ble fakturert for denne linja
                If Order.OrderLines(i).Discount = 100 Then
                    ' At 100% the product is negated to match the document sign: price 50 times
                    ' Count -2 gives -100, negated to 100, which the check below writes as an
                    ' allowance of 100.
                    lowerPrice = -(Math.Round(Order.GetCurrencyValue(Order.OrderLines(i).NetPrice * Order.OrderLines(i).Count), 2, MidpointRounding.AwayFromZero))
                Else
                    ' Other discounts divide back from the already negated line total: 80 at 20%
                    ' gives 80 / 0.8 - 80 = 20, an allowance of 20, while a negative line total
                    ' turns the entry into a charge.
                    lowerPrice = Math.Round(creditNote.CreditNoteLine(i).LineExtensionAmount.Value / (1 - (Order.OrderLines(i).Discount / 100)) - creditNote.CreditNoteLine(i).LineExtensionAmount.Value, 2, MidpointRounding.AwayFromZero)
                End If

                ' The amount written is always positive: a positive result becomes an allowance,
                ' zero or negative a charge with the sign flipped.
                If lowerPrice > 0 Then
                    creditNote.CreditNoteLine(i).AllowanceCharge(0).ChargeIndicator.Value = False
                    creditNote.CreditNoteLine(i).AllowanceCharge(0).Amount.Value = lowerPrice
                Else
                    creditNote.CreditNoteLine(i).AllowanceCharge(0).ChargeIndicator.Value = True
                    creditNote.CreditNoteLine(i).AllowanceCharge(0).Amount.Value = -lowerPrice
                End If
                creditNote.CreditNoteLine(i).AllowanceCharge(0).MultiplierFactorNumeric = New EHF.MultiplierFactorNumericType
                creditNote.CreditNoteLine(i).AllowanceCharge(0).MultiplierFactorNumeric.Value = Order.OrderLines(i).Discount  'antall% som rabatteres
                creditNote.CreditNoteLine(i).AllowanceCharge(0).BaseAmount = New EHF.BaseAmountType
                creditNote.CreditNoteLine(i).AllowanceCharge(0).BaseAmount.currencyID = creditNote.DocumentCurrencyCode.Value
                ' BaseAmount = amount / rate, e.g. 20 / 0.2 = 100.
                creditNote.CreditNoteLine(i).AllowanceCharge(0).BaseAmount.Value = Math.Round(creditNote.CreditNoteLine(i).AllowanceCharge(0).Amount.Value / (Order.OrderLines(i).Discount / 100), 2, MidpointRounding.AwayFromZero)
            End If

            'Item
            '----
            creditNote.CreditNoteLine(i).Item = New EHF.ItemType
            creditNote.CreditNoteLine(i).Item.Name = New EHF.NameType1
            creditNote.CreditNoteLine(i).Item.Name.Value = Order.OrderLines(i).Description
            creditNote.CreditNoteLine(i).Item.SellersItemIdentification = New EHF.ItemIdentificationType
            creditNote.CreditNoteLine(i).Item.SellersItemIdentification.ID = New EHF.IDType
            creditNote.CreditNoteLine(i).Item.SellersItemIdentification.ID.Value = Order.OrderLines(i).ArticleNo
            ' Prefers the size/colour EAN over the article's first EAN, writing only values that
            ' PELLANOR.Ean.IsGTIN13 accepts, under scheme 0088.
            If Not String.IsNullOrWhiteSpace(Order.OrderLines(i).SizeColor.EanNoString) AndAlso PELLANOR.Ean.IsGTIN13(Order.OrderLines(i).SizeColor.EanNoString) Then
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification = New EHF.ItemIdentificationType
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID = New EHF.IDType
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).SizeColor.EanNoString
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID.schemeID = "0088"
            ElseIf Not String.IsNullOrWhiteSpace(Order.OrderLines(i).Article.FirstEanNo) AndAlso PELLANOR.Ean.IsGTIN13(Order.OrderLines(i).Article.FirstEanNo) Then
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification = New EHF.ItemIdentificationType
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID = New EHF.IDType
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID.Value = Order.OrderLines(i).Article.FirstEanNo
                creditNote.CreditNoteLine(i).Item.StandardItemIdentification.ID.schemeID = "0088"
            End If
            'taxCategory
            ReDim creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0)
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0) = New EHF.TaxCategoryType
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).ID = New EHF.IDType
            ' The category uses the line's VAT percentage and VatBase with the supplier's
            ' vatRegistered flag, and Contribution lines get percent 0.
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).ID.Value = GetTaxCategory(Order.OrderLines(i).VatPercentage, Order.OrderLines(i).VatBase, vatRegistered)
            If creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).ID.Value <> "O" Then
                creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).Percent = New EHF.PercentType1
                creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).Percent.Value = If(Order.OrderLines(i).VatBase = VatBase.Contribution, 0, Order.OrderLines(i).VatPercentage)
            End If
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).TaxScheme = New EHF.TaxSchemeType
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID = New EHF.IDType
            creditNote.CreditNoteLine(i).Item.ClassifiedTaxCategory(0).TaxScheme.ID.Value = "VAT"
            'enhetspris
            '----------
            creditNote.CreditNoteLine(i).Price = New EHF.PriceType
            creditNote.CreditNoteLine(i).Price.PriceAmount = New EHF.PriceAmountType
            ' Unit price uses the same three cases as the invoice, dividing by the negated
            ' quantity: with a discount (80 + 20) / 2 = 50, without one 90 / 3 = 30, and at 100%
            ' the converted NetPrice.
            If Order.OrderLines(i).Discount = 100 Then
                'hvis det er 100% rabbat så er enhetsprisen (utpreget/pr stykk) lik pris i ordrelinja og ikke "nettopris"
                creditNote.CreditNoteLine(i).Price.PriceAmount.Value = Order.GetCurrencyValue(Order.OrderLines(i).NetPrice)
            ElseIf Order.OrderLines(i).Discount <> 0 Then
                'bruk oppgitt linjesum og reverser prisjusteringsbeløpet fra prisen, og del på antall
                creditNote.CreditNoteLine(i).Price.PriceAmount.Value = ((creditNote.CreditNoteLine(i).LineExtensionAmount.Value + lowerPrice) / creditNote.CreditNoteLine(i).CreditedQuantity.Value)
            Else
                'bruk oppgitt linjesum delt på antallet som ble ført
                creditNote.CreditNoteLine(i).Price.PriceAmount.Value = creditNote.CreditNoteLine(i).LineExtensionAmount.Value / creditNote.CreditNoteLine(i).CreditedQuantity.Value
            End If
            ' Every amount on the line carries the document currency code chosen above.
            creditNote.CreditNoteLine(i).Price.PriceAmount.currencyID = creditNote.DocumentCurrencyCode.Value
        Next

        ' The returned graph is serialised by WriteEhf; this method itself writes nothing.
        Return creditNote
    End Function

    ''' <summary>
    ''' Maps a VAT rate and type to a tax category letter. A Normal type with a non-zero rate always
    ''' gives S, whatever the registration. Callers drop the Percent element only when this returns
    ''' O.
    ''' </summary>
    Private Shared Function GetTaxCategory(ByVal percentage As Decimal, ByVal vatType As VatTypeEnum, ByVal isVatRegistered As Boolean) As String
        ' Normal type at 0% gives E for a VAT-registered seller and O otherwise, so (0, Normal,
        ' True) gives E and (25, Normal, False) still gives S.
        If vatType = VatTypeEnum.Normal Then
            If percentage = 0 Then
                If isVatRegistered Then
                    Return "E" 'Fritt salg
                Else
                    Return "O" 'ikke mva pliktig
                End If
            Else
                Return "S"
            End If
        Else
            ' Any non-Normal type gives Z when registered and O otherwise, regardless of the rate;
            ' (0, NotDecuctable, True) gives Z.
            If isVatRegistered Then
                Return "Z"
            Else
                Return "O" 'ikke mva pliktig
            End If
        End If

    End Function

    ''' <summary>
    ''' Keeps, in order, only the characters that Char.IsDigit accepts, so "NO 987 654 321 MVA"
    ''' gives 987654321. It is Public, so callers outside the builders rely on this behaviour too.
    ''' </summary>
    Public Shared Function GetOnlyDigits(ByVal value As String) As String
        ' Nothing, empty or whitespace-only input returns String.Empty instead of throwing, which
        ' lets the builders pass blank setup fields straight in.
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Dim sb As New System.Text.StringBuilder
        For i = 0 To value.Length - 1
            ' Char.IsDigit also accepts decimal digits from other Unicode scripts, and those pass
            ' through unchanged.
            If Char.IsDigit(value, i) Then sb.Append(value(i))
        Next i
        Return sb.ToString
    End Function
#End Region
End Class
