' Drives a locally installed refund provider component to issue, void, reissue and reprint
' tax-free forms for orders. The shared constructor finds the component's folder through its COM
' registration and loads its I1COM type once; each public operation then fails early with a
' message if that did not succeed. Each operation serializes a request object to XML, creates the
' component by late binding and passes it the XML. It then restores the thread culture and working
' directory and parses the XML reply for a response code. Successful issue, reissue and void calls
' add, change or delete the order's document reference in ExternalReferences, and the instance
' keeps the last DocumentID and failure Message.
Imports System
Imports System.Windows
Imports System.Globalization
Imports PELLANOR
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Collections.Generic
Imports DRANEVEX.GlobalBlue

Public Class Taxfree

    ''' <summary>
    ''' Type loaded from the component assembly and shared by all instances; each operation creates
    ''' a fresh object from it.
    ''' </summary>
    Private Shared GBI1COM_I1COM_Type As Type
    ''' <summary>
    ''' Whether the component was found and its assembly loaded; the public operations refuse to run
    ''' while this is False.
    ''' </summary>
    Private Shared mActive As Boolean = False
    Private Shared mPath As String
    ''' <summary>
    ''' Runs once before the class is first used, so the registry lookup and assembly load happen
    ''' only once per process.
    ''' </summary>
    Shared Sub New()
        CheckActive()
        If mActive Then
            Try
                Dim ass = System.Reflection.Assembly.LoadFrom(String.Format("{0}\{1}.dll", mPath, "GBI1COM"))
                GBI1COM_I1COM_Type = ass.GetType("GBI1COM.I1COM")

            Catch ex As System.Exception
                ' A failed load counts as not installed, so the operations later report the
                ' missing-program message instead of throwing.
                mActive = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks up the registration of the component's COM class, first in the native registry view
    ''' and then under Wow6432Node for 32-bit registrations. mActive becomes True only when a
    ''' non-blank CodeBase is found, and any exception leaves it False. Calling this again updates
    ''' mActive and mPath but does not reload the type.
    ''' </summary>
    Public Shared Sub CheckActive()
        mActive = False
        Try
            Dim RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\CLSID\{5FA4F560-1379-3961-B8E9-A497134EBFC3}\InprocServer32")
            If RegKey Is Nothing Then
                RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Classes\CLSID\{5FA4F560-1379-3961-B8E9-A497134EBFC3}\InprocServer32")
            End If
            If RegKey Is Nothing Then Exit Sub
            Dim s As String = CType(RegKey.GetValue("CodeBase"), String)
            If String.IsNullOrWhiteSpace(s) Then Exit Sub
            mPath = System.IO.Path.GetDirectoryName(s.Replace("file:///", ""))
            mActive = True
        Catch ex As System.Exception
        End Try
    End Sub

    Public Shared Function IsActive() As Boolean
        Return mActive
    End Function

    ''' <summary>
    ''' Document ID from the last successful issue, reissue or void reply; empty when that reply
    ''' carried none.
    ''' </summary>
    Private mDocumentID As String

    Public ReadOnly Property DocumentID As String
        Get
            Return mDocumentID
        End Get
    End Property

    ''' <summary>
    ''' User-facing text of the last failure; a later successful call does not clear it.
    ''' </summary>
    Private mMessage As String

    Public ReadOnly Property Message As String
        Get
            Return mMessage
        End Get
    End Property


    ''' <summary>
    ''' Issues a form for a saved order, optionally merged with a second saved order into one form.
    ''' If exactly one of the two orders already has a form, that form is voided first so both
    ''' orders end up under the new one. The call is refused if both orders already have forms, or
    ''' if the main order has one and no second order is given. Every refusal returns False with
    ''' Message set.
    ''' </summary>
    Public Function IssueTaxFreeForm(order As Order, Optional CountryCode As String = "", Optional AdditionalOrder As Order = Nothing) As Boolean
        If Not mActive Then
            mMessage = "Global Blue programmet er ikke installert"
            Return False
        End If
        If order Is Nothing Then
            mMessage = "Du må angi en ordre"
            Return False
        End If
        If order.ID > 0 Then
            ' A stored TaxFreeDocumentId reference means a form was already issued for this order.
            Dim Reference As String = ExternalReferences.GetReference(ReferenceType.TaxFreeDocumentId, order.ID)
            If Not String.IsNullOrEmpty(Reference) Then
                'Scenarie: Order allerde skrevet ut.
                If AdditionalOrder Is Nothing Then
                    mMessage = "Denne er skrevet ut før..."
                    Return False
                Else
                    'Vi skal slå sammen 2 ordre
                    If AdditionalOrder.ID > 0 Then
                        Reference = ExternalReferences.GetReference(ReferenceType.TaxFreeDocumentId, AdditionalOrder.ID)
                        If Not String.IsNullOrEmpty(Reference) Then
                            mMessage = "Begge ordre er skrevet ut før..."
                            Return False
                        Else
                            ' The main order's existing form is voided so its lines can go out
                            ' again together with the additional order.
                            If VoidTaxFreeForm(order) Then
                                'Vi har annullert ordren som er skrevet ut tidligere
                            Else
                                mMessage = "Kunne ikke annulere ordren før sammenslåing."
                                Return False
                            End If
                        End If
                    Else
                        mMessage = "Tilleggsordren er ikke lagret"
                        Return False
                    End If
                End If

            Else
                ' The main order has no form yet; an additional order that already has one is
                ' voided before merging.
                If Not AdditionalOrder Is Nothing Then
                    If AdditionalOrder.ID > 0 Then
                        Reference = ExternalReferences.GetReference(ReferenceType.TaxFreeDocumentId, AdditionalOrder.ID)
                        If Not String.IsNullOrEmpty(Reference) Then
                            If VoidTaxFreeForm(AdditionalOrder) Then
                                'Vi har annullert ordren som er skrevet ut tidligere
                            Else
                                mMessage = "Kunne ikke annulere tillegsordren før sammenslåing."
                                Return False
                            End If
                        End If
                    Else
                        mMessage = "Tilleggsordren er ikke lagret"
                        Return False
                    End If
                End If
            End If
            ' By this point any earlier form on either order has been voided.
            Return GBIssue(order, CountryCode, AdditionalOrder)
        Else
            mMessage = "Ordren er ikke lagret"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Voids the form recorded for an order and sends its document ID with a gross amount. The
    ''' amount is the sum over every line with a positive count and a VAT rate above zero, without
    ''' the rate and limit selection used when issuing.
    ''' </summary>
    Public Function VoidTaxFreeForm(Order As Order) As Boolean
        If Not mActive Then
            mMessage = "Global Blue programmet er ikke installert"
            Return False
        End If

        Dim AmountTotal As Decimal = 0
        Dim ReferenceNo As String = Nothing
        If Not Order Is Nothing Then
            ReferenceNo = ExternalReferences.GetReference(ReferenceType.TaxFreeDocumentId, Order.ID)
            If String.IsNullOrEmpty(ReferenceNo) Then
                mMessage = "Kan ikke se at det er skrevet ut noe TaxFree skjema på denne før"
                Return False
            End If
            For Each line In Order.OrderLines
                If line.Count > 0 AndAlso line.VatPercentage > 0 Then
                    AmountTotal += line.Amount
                End If
            Next
        End If


        Dim messageVoid As New MessageVoidRequest()
        messageVoid.DocID = ReferenceNo
        messageVoid.GrossAmount = AmountTotal

        Dim message As New GlobalBlue.Message()
        message.Item = messageVoid

        ' Serializing with an empty prefix and namespace mapping keeps the default xsi and xsd
        ' namespace declarations out of the XML handed to the component.
        Dim serializer As New XmlSerializer(GetType(GlobalBlue.Message))
        Dim writer As New PELLANOR.StringWriterUtf8()
        Dim nss As New XmlSerializerNamespaces
        nss.Add("", "")
        serializer.Serialize(writer, message, nss)

        ' The UI culture and current directory are saved before the component call and restored
        ' after it, so later formatting and relative paths in this process behave as before the
        ' call. CurrentCulture is set to the saved UI culture, not to its own earlier value.
        Dim culture As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture

        Dim PrintString As String
        Dim Path = System.IO.Directory.GetCurrentDirectory()
        ' The instance is typed as Object, so VoidCheque is bound by name at run time; a missing
        ' member or an error inside the component surfaces as an exception here.
        Dim dllTaxfree = Activator.CreateInstance(GBI1COM_I1COM_Type)
        PrintString = dllTaxfree.VoidCheque(writer.ToString())
        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        System.IO.Directory.SetCurrentDirectory(Path)

        Dim response As New XmlDocument()
        ' The reply is parsed as XML, and the paths below are resolved relative to its root
        ' element.
        response.LoadXml(PrintString)
        Dim responseCode As XmlNode = response.DocumentElement.SelectSingleNode("VoidResponse/ResponseCode")
        If responseCode Is Nothing Then
            mMessage = "Ugyldig svar fra TaxFree"
            Return False
        End If

        ' A response code of 0 means success. Any other code is a failure, described by
        ' ResponseMessage or, when that is missing or empty, by the bare code.
        If responseCode.InnerText = "0" Then
            Dim n = response.DocumentElement.SelectSingleNode("VoidResponse/DocID")
            If Not n Is Nothing Then
                mDocumentID = n.InnerText
            Else
                mDocumentID = String.Empty
            End If
            ' The stored reference is removed by the DocID returned in the reply.
            ExternalReferences.DeleteReference(ReferenceType.TaxFreeDocumentId, mDocumentID)
            Return True
        Else
            Dim n = response.DocumentElement.SelectSingleNode("VoidResponse/ResponseMessage")
            If n Is Nothing OrElse String.IsNullOrEmpty(n.InnerText) Then
                mMessage = "Feilkode " & responseCode.InnerText
            Else
                mMessage = n.InnerText
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Asks the component to reprint its last form. The request carries no order data, and success
    ''' changes neither DocumentID nor any stored reference.
    ''' </summary>
    Public Function ReprintTaxFreeForm() As Boolean
        If Not mActive Then
            mMessage = "Global Blue programmet er ikke installert"
            Return False
        End If

        Dim messageReprint = New MessageReprintRequest()


        Dim message = New GlobalBlue.Message
        message.Item = messageReprint

        Dim serializer = New XmlSerializer(GetType(GlobalBlue.Message))
        Dim writer = New PELLANOR.StringWriterUtf8
        Dim nss As New XmlSerializerNamespaces
        nss.Add("", "")
        serializer.Serialize(writer, message, nss)

        Dim culture As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture

        Dim PrintString As String
        Dim Path = System.IO.Directory.GetCurrentDirectory()
        Dim dllTaxfree = Activator.CreateInstance(GBI1COM_I1COM_Type)
        PrintString = dllTaxfree.ReprintLastCheque(writer.ToString())
        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        System.IO.Directory.SetCurrentDirectory(Path)

        Dim response As New XmlDocument()
        response.LoadXml(PrintString)
        Dim responseCode As XmlNode = response.DocumentElement.SelectSingleNode("ReprintResponse/ResponseCode")
        If responseCode Is Nothing Then
            mMessage = "Ugyldig svar fra TaxFree"
            Return False
        End If

        If responseCode.InnerText = "0" Then
            Return True
        Else
            Dim n = response.DocumentElement.SelectSingleNode("ReprintResponse/ResponseMessage")
            If n Is Nothing OrElse String.IsNullOrEmpty(n.InnerText) Then
                mMessage = "Feilkode " & responseCode.InnerText
            Else
                mMessage = n.InnerText
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reissues the form recorded for an order, using the same document ID lookup and gross amount
    ''' rule as voiding. On success the stored reference is moved from the old ID to the returned
    ''' one.
    ''' </summary>
    Public Function ReIssueTaxFreeForm(order As Order) As Boolean
        If Not mActive Then
            mMessage = "Global Blue programmet er ikke installert"
            Return False
        End If


        Dim AmountTotal As Decimal = 0
        Dim ReferenceNo As String = Nothing
        If Not order Is Nothing Then
            ReferenceNo = ExternalReferences.GetReference(ReferenceType.TaxFreeDocumentId, order.ID)
            If String.IsNullOrEmpty(ReferenceNo) Then
                mMessage = "Kan ikke se at det er skrevet ut noe TaxFree skjema på denne før"
                Return False
            End If
            For Each line In order.OrderLines
                If line.Count > 0 AndAlso line.VatPercentage > 0 Then
                    AmountTotal += line.Amount
                End If
            Next
        End If

        Dim messageReissue As New MessageReissueRequest()
        messageReissue.DocID = ReferenceNo
        messageReissue.GrossAmount = AmountTotal

        Dim message As New GlobalBlue.Message()
        message.Item = messageReissue

        Dim serializer As New XmlSerializer(GetType(GlobalBlue.Message))
        Dim writer As New PELLANOR.StringWriterUtf8()
        Dim nss As New XmlSerializerNamespaces
        nss.Add("", "")
        serializer.Serialize(writer, message, nss)

        Dim culture As CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture

        Dim PrintString As String
        Dim Path = System.IO.Directory.GetCurrentDirectory()
        Dim dllTaxfree = Activator.CreateInstance(GBI1COM_I1COM_Type)
        PrintString = dllTaxfree.ReissueCheque(writer.ToString())
        System.Threading.Thread.CurrentThread.CurrentUICulture = culture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        System.IO.Directory.SetCurrentDirectory(Path)

        Dim response As New XmlDocument()
        response.LoadXml(PrintString)
        Dim responseCode As XmlNode = response.DocumentElement.SelectSingleNode("ReissueResponse/ResponseCode")
        If responseCode Is Nothing Then
            mMessage = "Ugyldig svar fra TaxFree"
            Return False
        End If

        If responseCode.InnerText = "0" Then
            Dim n = response.DocumentElement.SelectSingleNode("ReissueResponse/DocID")
            If Not n Is Nothing Then
                mDocumentID = n.InnerText
            Else
                mDocumentID = String.Empty
            End If
            If Not String.IsNullOrEmpty(mDocumentID) Then
                ' Only a non-empty new ID replaces the old reference, so an empty DocID leaves the
                ' existing link in place.
                ExternalReferences.AlterReference(ReferenceType.TaxFreeDocumentId, ReferenceNo, mDocumentID)
            End If
            Return True
        Else
            Dim n = response.DocumentElement.SelectSingleNode("ReissueResponse/ResponseMessage")
            If n Is Nothing OrElse String.IsNullOrEmpty(n.InnerText) Then
                mMessage = "Feilkode " & responseCode.InnerText
            Else
                mMessage = n.InnerText
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds and sends the issue request, turning each qualifying line from GetValidLines into one
    ''' detailed amount. The returned document ID is stored against the main order and, when
    ''' merging, against the additional order as well.
    ''' </summary>
    Private Function GBIssue(Order As Order, CountryCode As String, AdditionalOrder As Order) As Boolean
        Dim Message As New GlobalBlue.Message()
        Dim request As New MessageChequeRequest()
        request.ChequeDetails = New MessageChequeRequestChequeDetails()

        Dim Amounts As New List(Of MessageChequeRequestChequeDetailsDetailedAmount)
        Dim Lines As List(Of OrderLine)
        If AdditionalOrder Is Nothing Then
            Lines = GetValidLines(Order.OrderLines, Nothing)
        Else
            Lines = GetValidLines(Order.OrderLines, AdditionalOrder.OrderLines)
        End If
        ' Items and ItemsElementName are parallel arrays: entry n of the values is tagged by entry
        ' n of the element names, so each pair of Add calls must stay together and in step.
        For Each line As OrderLine In Lines
            Dim values As New List(Of String)
            Dim Items As New List(Of GlobalBlue.ItemsChoiceType)

            values.Add(line.VatPercentage)
            Items.Add(GlobalBlue.ItemsChoiceType.VATRate)

            values.Add(line.Amount)
            Items.Add(GlobalBlue.ItemsChoiceType.GrossAmount)

            ' Quantity is formatted with no decimal places, so fractional counts are rounded to a
            ' whole number.
            values.Add(line.Count.ToString("0"))
            Items.Add(GlobalBlue.ItemsChoiceType.Quantity)

            ' Descriptions are split across two fields. For a 120-character text, the first 50
            ' characters go to GoodDescription and the remaining 70 to DetailedGoodDescription;
            ' anything beyond 150 characters is dropped.
            values.Add(Left(line.Description, 50))
            Items.Add(GlobalBlue.ItemsChoiceType.GoodDescription)

            If line.Description.Length > 50 Then
                values.Add(Left(line.Description.Substring(50), 100))
                Items.Add(GlobalBlue.ItemsChoiceType.DetailedGoodDescription)
            End If

            values.Add(line.ArticleNo)
            Items.Add(GlobalBlue.ItemsChoiceType.ProductCode)

            ' ReceiptNumber is the main order's ID, even for lines taken from the additional
            ' order.
            values.Add(Order.ID)
            Items.Add(GlobalBlue.ItemsChoiceType.ReceiptNumber)

            ' The receipt date is sent in the sortable s pattern, and only when the order has an
            ' invoice date.
            If Order.InvoiceDate.HasValue Then
                values.Add(Order.InvoiceDate.Value.ToString("s"))
                Items.Add(GlobalBlue.ItemsChoiceType.ReceiptDate)
            End If


            Dim ADetail As New MessageChequeRequestChequeDetailsDetailedAmount
            ADetail.Items = values.ToArray
            ADetail.ItemsElementName = Items.ToArray
            Amounts.Add(ADetail)
        Next line
        ' With no qualifying lines there is nothing to refund, so no request is sent.
        If Amounts.Count = 0 Then
            mMessage = "Ingen linjer å sende. linjene må være med positivt antall og med MVA, samt over grensebeløpet"
            Return False
        End If

        request.ChequeDetails.Amounts = Amounts.ToArray
        'NB! Kan ikke være fritekst
        If Not String.IsNullOrEmpty(CountryCode) Then
            ' TouristInfo is created only when a country code was supplied; otherwise the element
            ' is left out.
            request.TouristInfo = New MessageChequeRequestTouristInfo()
            request.TouristInfo.CountryCode = CountryCode
        End If
        ' The main order's ID also serves as the shop invoice number.
        request.ShopInvoiceNumber = Order.ID

        Message.Item = request

        Dim serializer As New XmlSerializer(GetType(GlobalBlue.Message))
        Dim writer As New PELLANOR.StringWriterUtf8()
        Dim nss As New XmlSerializerNamespaces
        nss.Add("", "")
        serializer.Serialize(writer, Message, nss)

        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture

        Dim PrintString As String
        Dim Path = System.IO.Directory.GetCurrentDirectory()
        Dim dllTaxfree = Activator.CreateInstance(GBI1COM_I1COM_Type)
        PrintString = dllTaxfree.IssueCheque(writer.ToString())
        Threading.Thread.CurrentThread.CurrentUICulture = culture
        Threading.Thread.CurrentThread.CurrentCulture = Threading.Thread.CurrentThread.CurrentUICulture
        System.IO.Directory.SetCurrentDirectory(Path)

        Dim response As New XmlDocument()
        response.LoadXml(PrintString)
        Dim responseCode As XmlNode = response.DocumentElement.SelectSingleNode("ChequeResponse/ResponseCode")
        If responseCode Is Nothing Then
            mMessage = "Ugyldig svar fra TaxFree"
            Return False
        End If
        If responseCode.InnerText = "0" Then
            Dim n = response.DocumentElement.SelectSingleNode("ChequeResponse/DocID")
            If Not n Is Nothing Then
                mDocumentID = n.InnerText
            Else
                mDocumentID = String.Empty
            End If
            If Not String.IsNullOrEmpty(mDocumentID) Then
                ' Both orders are linked to the same document ID, so a later void or reissue finds
                ' it through either order's ID.
                ExternalReferences.AddReference(ReferenceType.TaxFreeDocumentId, mDocumentID, Order.ID)
                If Not AdditionalOrder Is Nothing Then
                    ExternalReferences.AddReference(ReferenceType.TaxFreeDocumentId, mDocumentID, AdditionalOrder.ID)
                End If
            End If
            Return True
        Else
            Dim n = response.DocumentElement.SelectSingleNode("ChequeResponse/ResponseMessage")
            If n Is Nothing OrElse String.IsNullOrEmpty(n.InnerText) Then
                mMessage = "Feilkode " & responseCode.InnerText
            Else
                mMessage = n.InnerText
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Selects the lines that may go on a form: positive count, not excluded by the configurable
    ''' deny filter, and a VAT rate equal to the food or normal rate setting. Lines from both orders
    ''' are pooled per rate, and each pool is kept only if its total reaches that rate's limit.
    ''' </summary>
    Private Shared Function GetValidLines(Lines As SmartList(Of OrderLine), AdditionalLines As SmartList(Of OrderLine)) As List(Of OrderLine)
        Dim TotalFood As New List(Of OrderLine)
        Dim TotalNormal As New List(Of OrderLine)
        Dim LineFilter As FilterRule(Of OrderLine)
        ' The filter is built only when GBDenyProperty names a property the lines actually have.
        ' Otherwise LineFilter stays Nothing and no line is excluded by it.
        If Not String.IsNullOrWhiteSpace(My.Settings.GBDenyProperty) Then
            Dim ItemProp = Lines.GetItemProperties.Find(My.Settings.GBDenyProperty, True)
            If ItemProp IsNot Nothing Then
                LineFilter = New FilterRule(Of OrderLine)(New FilterExpression(FilterOperation.NotEquals, ItemProp, My.Settings.GBDenyValue))
            End If
        End If
        For Each line As OrderLine In Lines
            ' A line passes when there is no filter, or when the filter rule reports it as not
            ' valid for the NotEquals expression.
            If line.Count > 0 AndAlso (LineFilter Is Nothing OrElse Not LineFilter.Valid(line)) Then
                ' Articles whose posting group defines an alternative VAT qualify only at the
                ' GBFootVat rate, never in the normal pool.
                If line.Article.PostingGroup.AlternativeVatDefined = False Then
                    If line.VatPercentage = My.Settings.GBFootVat Then TotalFood.Add(line)
                    If line.VatPercentage = My.Settings.GBNormalVat Then TotalNormal.Add(line)
                Else
                    If line.VatPercentage = My.Settings.GBFootVat Then TotalFood.Add(line)
                End If
            End If
        Next
        If AdditionalLines IsNot Nothing Then
            For Each line As OrderLine In AdditionalLines
                If line.Count > 0 AndAlso (LineFilter Is Nothing OrElse Not LineFilter.Valid(line)) Then
                    If line.Article.PostingGroup.AlternativeVatDefined = False Then
                        If line.VatPercentage = My.Settings.GBFootVat Then TotalFood.Add(line)
                        If line.VatPercentage = My.Settings.GBNormalVat Then TotalNormal.Add(line)
                    Else
                        If line.VatPercentage = My.Settings.GBFootVat Then TotalFood.Add(line)
                    End If
                End If
            Next
        End If
        Dim Total As New List(Of OrderLine)
        Dim Amount As Decimal = 0
        ' Take food lines of 100 and 150 against a food limit of 200: they total 250, so both are
        ' kept. A single normal line of 80 against a normal limit of 300 is dropped, since each
        ' pool is judged on its own.
        For Each Line In TotalFood
            Amount += Line.Amount
        Next
        If Amount >= My.Settings.GBFoodLimit Then Total.AddRange(TotalFood)
        Amount = 0
        For Each Line In TotalNormal
            Amount += Line.Amount
        Next
        If Amount >= My.Settings.GBNormalLimit Then Total.AddRange(TotalNormal)
        ' Food lines come before normal lines in the result, which can be empty.
        Return Total
    End Function

End Class
