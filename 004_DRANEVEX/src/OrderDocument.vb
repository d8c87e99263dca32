' Holds the settings of one order document (output channel, copies, footer texts, label layout and
' many print switches) and stores them as one row of the OrderDocuments table. FetchMe reads rows,
' either from its own query or from a reader handed in by fill when an order template loads its
' children. SaveMe writes the fields back as an insert when the ID is 0 and as an update
' otherwise. ValidateMe decides validity from the template link and the name, and SaveMe refuses
' to write an invalid object. The linked print document and label layout are built lazily from
' stored IDs, and their ID changes mark this object dirty through LinkedIDChanged.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name", "Name")>
Public Class OrderDocument
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

#Region " Myfields "
    Private mStatusQR As Boolean
    Private mHideCommentLines As Boolean
    Private mEstimateCurrency As Boolean
    ''' <summary>
    ''' NULL in the database and ClearMe both give DoNotSpecify.
    ''' </summary>
    Private mSpecifyQuantities As SpecifyQuantitiesEnum
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Kept as an Integer although the RuleOperator property exposes it as the RuleOperator enum.
    ''' The property converts in both directions, and the column is written as this integer.
    ''' </summary>
    Private mRuleOperator As Integer
    Private mRaster As Boolean
    Private mSignature As Boolean
    Private mAttachXML As Boolean
    Private mExtraFieldPos As Integer
    Private mSummarizeDiscounts As Boolean
    ''' <summary>
    ''' Stays Nothing until the LabelLayout property is first read. Until then mLabelLayoutID alone
    ''' carries the link, and FetchMe and ClearMe update whichever of the two exists.
    ''' </summary>
    Private mLabelLayout As LabelLayout
    Private mLabelLayoutID As Integer
    Private mLabelCount As Integer
    Private mSendAsSMS As Boolean
    Private mSendAsEmail As Boolean
    Private mPricesWithVat As Boolean
    Private mExtraField As String
    Private mGroupField As String
    Private mShowStandardLocation As Boolean
    Private mPrintComponentLines As Boolean
    Private mDeliveryAsMainAddress As Boolean
    Private mHideAmount As Boolean
    ''' <summary>
    ''' Same lazy pairing as the label layout: the object is built from mPrintDocumentID on first
    ''' access, and before that only the ID field holds the link.
    ''' </summary>
    Private mPrintDocument As PrintDocument
    Private mPrintDocumentID As Integer
    Private mDocumentText2 As String
    Private mA5Size As Boolean
    Private mCopies As Integer
    Private mDocumentText As String
    Private mPrinter As OrderDocumentPrinter
    Private mName As String
    Private mPrintOrderInfo As Boolean
    Private mPrintPlInfo As Boolean
    Private mDefaultDocument As Boolean
    Private mPrintLineInfo As Boolean
    Private mPrintExtraProjectInfo As Boolean
    Private mRentContract As Boolean
    Private mPrintPrices As Boolean
    Private mLineSortField As String
    Private mLineFontSize As Integer
    ''' <summary>
    ''' A set template object or a non-zero template ID satisfies the template check in ValidateMe.
    ''' The object is assigned only by the template constructor; the ID comes only from FetchMe.
    ''' </summary>
    Private mOrderTemplateID As Integer
    Private mOrderTemplate As OrderTemplate
    ''' <summary>
    ''' Accumulated validation text, rebuilt by ValidateMe. It is returned through
    ''' IDataErrorInfo.Error and appended to the SaveMe exception; an empty value means valid.
    ''' </summary>
    Private mError As String
#End Region

#Region " My public properties "
#Region " My public normal properties "
    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Only this setter revalidates, because the name is the only edited value that
            ' ValidateMe checks. Notification and revalidation run only when ChangeProperty
            ' reports a change.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Spesifiser antall")> _
    Public Property SpecifyQuantities() As SpecifyQuantitiesEnum
        Get
            Return mSpecifyQuantities
        End Get
        Set(value As SpecifyQuantitiesEnum)
            If ChangeProperty(mSpecifyQuantities, value) Then
                OnPropertyChange("SpecifyQuantities")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 60, "Skriv ordreinfo")> _
    Public Property PrintOrderInfo() As Boolean
        Get
            Return mPrintOrderInfo
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintOrderInfo, value) Then
                OnPropertyChange("PrintOrderInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Skriv internkommentarer")> _
    Public Property PrintPlInfo() As Boolean
        Get
            Return mPrintPlInfo
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintPlInfo, value) Then
                OnPropertyChange("PrintPlInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 58, "Skriv linjeinfo")> _
    Public Property PrintLineinfo() As Boolean
        Get
            Return mPrintLineInfo
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintLineInfo, value) Then
                OnPropertyChange("PrintLineInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 65, "Utvidet prosjektinfo")> _
    Public Property PrintExtraProjectInfo() As Boolean
        Get
            Return mPrintExtraProjectInfo
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintExtraProjectInfo, value) Then
                OnPropertyChange("PrintExtraProjectInfo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Skriv priser")> _
    Public Property PrintPrices() As Boolean
        Get
            Return mPrintPrices
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintPrices, value) Then
                OnPropertyChange("PrintPrices")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 80, "Sorteringsfelt")> _
    Public Property LineSortField() As String
        Get
            Return mLineSortField
        End Get
        Set(value As String)
            If ChangeProperty(mLineSortField, value) Then
                OnPropertyChange("LineSortField")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Linjefont str")> _
    Public Property LineFontSize() As Integer
        Get
            Return mLineFontSize
        End Get
        Set(value As Integer)
            If ChangeProperty(mLineFontSize, value) Then
                OnPropertyChange("LineFontSize")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Printer")> _
    Public Property Printer() As OrderDocumentPrinter
        Get
            Return mPrinter
        End Get
        Set(value As OrderDocumentPrinter)
            If ChangeProperty(mPrinter, value) Then
                OnPropertyChange("Printer")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Kopier")> _
    Public Property Copies() As Integer
        Get
            Return mCopies
        End Get
        Set(value As Integer)
            If ChangeProperty(mCopies, value) Then
                OnPropertyChange("Copies")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 200, "Bunntekst")> _
    Public Property DocumentText() As String
        Get
            Return mDocumentText
        End Get
        Set(value As String)
            If ChangeProperty(mDocumentText, value) Then
                OnPropertyChange("DocumentText")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "A5 format")> _
    Public Property A5Size() As Boolean
        Get
            Return mA5Size
        End Get
        Set(value As Boolean)
            If ChangeProperty(mA5Size, value) Then
                OnPropertyChange("A5Size")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Bunntekst 2")> _
    Public Property DocumentText2() As String
        Get
            Return mDocumentText2
        End Get
        Set(value As String)
            If ChangeProperty(mDocumentText2, value) Then
                OnPropertyChange("DocumentText2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(2, PropertyType), "", 100, "Printdokument")> _
    Public ReadOnly Property PrintDocument() As PrintDocument
        Get
            ' Built once from mPrintDocumentID, so the IdChanged handler is attached exactly once.
            ' The property is read-only, and the link changes through the returned object's ID,
            ' which reaches LinkedIDChanged.
            If mPrintDocument Is Nothing Then
                mPrintDocument = New PrintDocument(mPrintDocumentID)
                AddHandler mPrintDocument.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mPrintDocument
        End Get
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Skjul beløp")> _
    Public Property HideAmount() As Boolean
        Get
            Return mHideAmount
        End Get
        Set(value As Boolean)
            If ChangeProperty(mHideAmount, value) Then
                OnPropertyChange("HideAmount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 50, "Leveres som hovedadresse")> _
    Public Property DeliveryAsMainAddress() As Boolean
        Get
            Return mDeliveryAsMainAddress
        End Get
        Set(value As Boolean)
            If ChangeProperty(mDeliveryAsMainAddress, value) Then
                OnPropertyChange("DeliveryAsMainAddress")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "EkstraFelt")> _
    Public Property ExtraField() As String
        Get
            Return mExtraField
        End Get
        Set(value As String)
            If ChangeProperty(mExtraField, value) Then
                OnPropertyChange("ExtraField")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Gruppefelt")> _
    Public Property GroupField() As String
        Get
            Return mGroupField
        End Get
        Set(value As String)
            If ChangeProperty(mGroupField, value) Then
                OnPropertyChange("GroupField")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Skriv lokasjon")> _
    Public Property ShowStandardLocation() As Boolean
        Get
            Return mShowStandardLocation
        End Get
        Set(value As Boolean)
            If ChangeProperty(mShowStandardLocation, value) Then
                OnPropertyChange("ShowStandardLocation")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Skriv komponentlinjer")>
    Public Property PrintComponentLines() As Boolean
        Get
            Return mPrintComponentLines
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPrintComponentLines, value) Then
                OnPropertyChange("PrintComponentLines")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 62, "Priser inkl.mva")> _
    Public Property PricesWithVat() As Boolean
        Get
            Return mPricesWithVat
        End Get
        Set(value As Boolean)
            If ChangeProperty(mPricesWithVat, value) Then
                OnPropertyChange("PricesWithVat")
                ' VAT-inclusive prices and currency output exclude each other. Assigning False to
                ' EstimateCurrency cascades no further, because its setter only acts on True, so
                ' the pair cannot loop.
                If mPricesWithVat = True Then
                    EstimateCurrency = False
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 85, "Send som e-post")> _
    Public Property SendAsEmail() As Boolean
        Get
            Return mSendAsEmail
        End Get
        Set(value As Boolean)
            If ChangeProperty(mSendAsEmail, value) Then
                OnPropertyChange("SendAsEmail")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 85, "Send som SMS")> _
    Public Property SendAsSMS() As Boolean
        Get
            Return mSendAsSMS
        End Get
        Set(value As Boolean)
            If ChangeProperty(mSendAsSMS, value) Then
                OnPropertyChange("SendAsSMS")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(2, PropertyType), "", 100, "Etikett")> _
    Public ReadOnly Property LabelLayout() As LabelLayout
        Get
            ' Built lazily from mLabelLayoutID on first read. After that the object is the live
            ' link, which is why ToString and SaveMe pass both the object and the ID to their
            ' helpers.
            If mLabelLayout Is Nothing Then
                mLabelLayout = New LabelLayout(mLabelLayoutID)
                AddHandler mLabelLayout.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mLabelLayout
        End Get
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 60, "Antall etiketter")> _
    Public Property LabelCount() As Integer
        Get
            Return mLabelCount
        End Get
        Set(value As Integer)
            If ChangeProperty(mLabelCount, value) Then
                OnPropertyChange("LabelCount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 65, "Utleiekontrakt")> _
    Public Property RentContract() As Boolean
        Get
            Return mRentContract
        End Get
        Set(value As Boolean)
            If ChangeProperty(mRentContract, value) Then
                OnPropertyChange("RentContract")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 65, "Summer rabatt")> _
    Public Property SummarizeDiscounts() As Boolean
        Get
            Return mSummarizeDiscounts
        End Get
        Set(value As Boolean)
            If ChangeProperty(mSummarizeDiscounts, value) Then
                OnPropertyChange("SummarizeDiscounts")
                ' Same exclusion as PricesWithVat: summed discounts switch currency output off.
                If mSummarizeDiscounts = True Then EstimateCurrency = False
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 60, "Ekstrafeltposisjon")> _
    Public Property ExtraFieldPos() As Integer
        Get
            Return mExtraFieldPos
        End Get
        Set(value As Integer)
            If ChangeProperty(mExtraFieldPos, value) Then
                OnPropertyChange("ExtraFieldPos")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 65, "Avhuket for utskrift")> _
    Public Property DefaultDocument() As Boolean
        Get
            Return mDefaultDocument
        End Get
        Set(value As Boolean)
            If ChangeProperty(mDefaultDocument, value) Then
                OnPropertyChange("DefaultDocument")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 65, "Legg ved XML")> _
    Public Property AttachXML() As Boolean
        Get
            Return mAttachXML
        End Get
        Set(value As Boolean)
            If ChangeProperty(mAttachXML, value) Then
                OnPropertyChange("AttachXML")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 75, "Signaturpad")> _
    Public Property Signature() As Boolean
        Get
            Return mSignature
        End Get
        Set(value As Boolean)
            If ChangeProperty(mSignature, value) Then
                OnPropertyChange("Signature")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 73, "Skyggelegg linjer")> _
    Public Property Raster() As Boolean
        Get
            Return mRaster
        End Get
        Set(value As Boolean)
            If ChangeProperty(mRaster, value) Then
                OnPropertyChange("Raster")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "RegelFelt1")> _
    Public Property RuleField1() As String
        Get
            Return mRuleField1
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField1, value) Then
                OnPropertyChange("RuleField1")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "RegelFelt2")> _
    Public Property RuleField2() As String
        Get
            Return mRuleField2
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField2, value) Then
                OnPropertyChange("RuleField2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Regeloperatør")> _
    Public Property RuleOperator() As RuleOperator
        Get
            ' The stored integer is returned through an implicit conversion to the RuleOperator
            ' enum.
            Return mRuleOperator
        End Get
        Set(value As RuleOperator)
            ' The enum is stored as its integer value, so ChangeProperty compares integers.
            If ChangeProperty(mRuleOperator, CInt(value)) Then
                OnPropertyChange("RuleOperator")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Skriv i valuta")> _
    Public Property EstimateCurrency() As Boolean
        Get
            Return mEstimateCurrency
        End Get
        Set(value As Boolean)
            If ChangeProperty(mEstimateCurrency, value) Then
                OnPropertyChange("EstimateCurrency")
                ' Turning currency on clears both VAT prices and summed discounts. Example: with
                ' PricesWithVat True, setting EstimateCurrency True raises notifications for
                ' EstimateCurrency and then PricesWithVat, leaving PricesWithVat False. The False
                ' assignments cause no reverse cascade.
                If mEstimateCurrency = True Then
                    PricesWithVat = False
                    SummarizeDiscounts = False
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Skjul kommentarlinjer")>
    Public Property HideCommentLines() As Boolean
        Get
            Return mHideCommentLines
        End Get
        Set(value As Boolean)
            If ChangeProperty(mHideCommentLines, value) Then
                OnPropertyChange("HideCommentLines")
            End If
        End Set
    End Property

    <ALTALIOAttribute(CType(0, PropertyType), "", 100, "Status QR")>
    Public Property StatusQR() As Boolean
        Get
            Return mStatusQR
        End Get
        Set(value As Boolean)
            If ChangeProperty(mStatusQR, value) Then
                OnPropertyChange("StatusQR")
            End If
        End Set
    End Property


#End Region
#End Region

#Region " Constructors "
    ''' <summary>
    ''' A fresh unsaved document, with neither a template object nor a template ID set.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        Init()
    End Sub

    Public Sub New(ID As Integer)
        ' An ID of 0 and an ID with no matching row both fall back to Init, giving a new unsaved
        ' document. FetchMe opens its own reader here because it gets Nothing, and it closes that
        ' reader because CloseReader is True.
        If ID = 0 OrElse Not FetchMe(Nothing, "OrderDocumentID=" & ID, True) Then Init()
    End Sub

    ''' <summary>
    ''' Storing the template means the template check in ValidateMe passes even though
    ''' mOrderTemplateID is still 0. Only a blank name then keeps the document invalid.
    ''' </summary>
    Public Sub New(OrderTemplate As IObjectBase)
        MyBase.new()
        mOrderTemplate = OrderTemplate
        Init()
    End Sub

#End Region

#Region " MyBase overrides "
    ''' <summary>
    ''' Deletes the row by mID with a parameterized command on the shared connection. The connection
    ''' is opened only if closed and is always closed in Finally, whether the delete succeeds or
    ''' throws.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderDocumentID", mID)
        SqlCmd.CommandText = "Delete from OrderDocuments where " & _
                             "OrderDocumentID=@OrderDocumentID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, here a row elsewhere that still
            ' refers to this document. It becomes a WarningException naming the document and the
            ' table parsed from the server message. Any other SqlException is rethrown unchanged
            ' by the bare Throw.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName,
                                                         Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Loads one row into the fields. When SqlReader is Nothing, it builds and runs its own query
    ''' and hands the reader back through ByRef. Filter is raw SQL appended after where; an empty
    ''' Filter selects every row, of which only the first is read. With a supplied reader it only
    ''' advances one row, so repeated calls walk a result set.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select OrderDocumentID, Name, PrintOrderInfo, PrintLineInfo, " _
                                        & "PrintExtraProjectInfo, PrintPrices, LineSortField, LineFontSize, OrderTemplateID, Printer, " _
                                        & "Copies, DocumentText, DocumentText2, A5Size, PrintDocumentID, HideAmount, " _
                                        & "DeliveryAsMainAddress, ExtraField, PricesWithVat, SendAsEmail, SendAsSMS, LabelLayoutId, " _
                                        & "LabelCount, RentContract, SummarizeDiscounts, ExtraFieldPos, DefaultDocument, AttachXML, " _
                                        & "Signature, Raster, RuleField1, RuleField2, RuleOperator, PrintPlInfo, SpecifyQuantities, EstimateCurrency, GroupField, ShowStandardLocation, PrintComponentLines, HideCommentLines, StatusQR " _
                                 & "from OrderDocuments"

            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CommandBehavior.CloseConnection ties SqlCon to the reader. Closing the reader, after
            ' a read or in the no-row branch, therefore also closes the connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Values are read by ordinal, so each index must match its position in the Select list
        ' above. A new column belongs at the end of both the list and these reads, and the Insert
        ' and Update texts in SaveMe need it too.
        If SqlReader.Read Then
            mID = CType(SqlReader(0), Integer)
            ' Each IsNull call pairs a column with the fallback given as its second argument.
            ' Several fallbacks repeat the InitMe defaults, such as 10 for LineFontSize, 1 for
            ' Copies and the Printer channel.
            mName = CType(IsNull(SqlReader(1), String.Empty), String)
            mPrintOrderInfo = CType(IsNull(SqlReader(2), False), Boolean)
            mPrintLineInfo = CType(IsNull(SqlReader(3), False), Boolean)
            mPrintExtraProjectInfo = CType(IsNull(SqlReader(4), False), Boolean)
            mPrintPrices = CType(IsNull(SqlReader(5), False), Boolean)
            mLineSortField = CType(IsNull(SqlReader(6), String.Empty), String)
            mLineFontSize = CType(IsNull(SqlReader(7), 10), Integer)
            mOrderTemplateID = CType(IsNull(SqlReader(8), 0), Integer)
            mPrinter = CType(IsNull(SqlReader(9), OrderDocumentPrinter.Printer), OrderDocumentPrinter)
            mCopies = CType(IsNull(SqlReader(10), 1), Integer)
            mDocumentText = CType(IsNull(SqlReader(11), String.Empty), String)
            mDocumentText2 = CType(IsNull(SqlReader(12), String.Empty), String)
            mA5Size = CType(IsNull(SqlReader(13), False), Boolean)
            mPrintDocumentID = CType(IsNull(SqlReader(14), 0), Integer)
            mHideAmount = CType(IsNull(SqlReader(15), False), Boolean)
            mDeliveryAsMainAddress = CType(IsNull(SqlReader(16), False), Boolean)
            mExtraField = CType(IsNull(SqlReader(17), String.Empty), String)
            ' A NULL PricesWithVat loads as True, whereas ClearMe assigns False.
            mPricesWithVat = CType(IsNull(SqlReader(18), True), Boolean)
            mSendAsEmail = CType(IsNull(SqlReader(19), False), Boolean)
            mSendAsSMS = CType(IsNull(SqlReader(20), False), Boolean)
            mLabelLayoutID = CType(IsNull(SqlReader(21), 0), Integer)
            mLabelCount = CType(IsNull(SqlReader(22), 0), Integer)
            mRentContract = CType(IsNull(SqlReader(23), False), Boolean)
            ' Assigned through the property rather than the field, so a stored True also runs the
            ' setter's EstimateCurrency=False cascade. This works only because column 35 is read
            ' later and overwrites mEstimateCurrency with its stored value. Moving this read after
            ' that one would wipe a stored EstimateCurrency.
            If SqlReader.IsDBNull(24) Then
                SummarizeDiscounts = False
            Else
                SummarizeDiscounts = SqlReader.GetBoolean(24)
            End If
            If SqlReader.IsDBNull(25) Then
                ' A NULL position loads as 2, the default that InitMe and ClearMe also use.
                mExtraFieldPos = 2
            Else
                mExtraFieldPos = SqlReader.GetInt32(25)
            End If
            mDefaultDocument = If(SqlReader.IsDBNull(26), False, SqlReader.GetBoolean(26))
            mAttachXML = CType(IsNull(SqlReader(27), False), Boolean)
            mSignature = CType(IsNull(SqlReader(28), False), Boolean)
            mRaster = CType(IsNull(SqlReader(29), False), Boolean)
            mRuleField1 = CType(IsNull(SqlReader(30), String.Empty), String)
            mRuleField2 = CType(IsNull(SqlReader(31), String.Empty), String)
            ' A NULL operator falls back to the enum's zero value, which is stored as its integer.
            mRuleOperator = CType(IsNull(SqlReader(32), CType(0, RuleOperator)), Integer)
            If SqlReader.IsDBNull(33) Then
                mPrintPlInfo = False
            Else
                mPrintPlInfo = SqlReader.GetBoolean(33)
            End If
            If SqlReader.IsDBNull(34) Then
                mSpecifyQuantities = SpecifyQuantitiesEnum.DoNotSpecify
            Else
                ' Any stored integer is cast to the enum as it is; no range check is made here.
                mSpecifyQuantities = CType(SqlReader.GetInt32(34), SpecifyQuantitiesEnum)
            End If
            If SqlReader.IsDBNull(35) Then
                mEstimateCurrency = False
            Else
                mEstimateCurrency = SqlReader.GetBoolean(35)
            End If
            If SqlReader.IsDBNull(36) Then
                mGroupField = String.Empty
            Else
                mGroupField = SqlReader.GetString(36)
            End If
            If SqlReader.IsDBNull(37) Then
                mShowStandardLocation = False
            Else
                mShowStandardLocation = SqlReader.GetBoolean(37)
            End If
            If SqlReader.IsDBNull(38) Then
                mPrintComponentLines = False
            Else
                mPrintComponentLines = SqlReader.GetBoolean(38)
            End If
            ' HideCommentLines and StatusQR are read with GetBoolean and no DBNull check. These
            ' two columns must therefore hold non-NULL values, because GetBoolean throws on NULL.
            mHideCommentLines = SqlReader.GetBoolean(39)
            mStatusQR = SqlReader.GetBoolean(40)

            ' Left open when CloseReader is False, so fill's caller can keep reading later rows
            ' from the same reader.
            If CloseReader Then SqlReader.Close()

            'Update the linked objects
            If mOrderTemplate IsNot Nothing Then mOrderTemplate.ID = mOrderTemplateID
            ' Only linked objects that already exist are updated. One that was never accessed is
            ' built from the new ID on its first read.
            If mPrintDocument IsNot Nothing Then mPrintDocument.ID = mPrintDocumentID
            If mLabelLayout IsNot Nothing Then mLabelLayout.ID = mLabelLayoutID
            ' Set after the linked IDs and SummarizeDiscounts have been assigned, so any dirty or
            ' changed marking raised while loading is overwritten and the loaded object starts
            ' clean.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ' Validates after loading, so IsValid and mError reflect the stored name and template
            ' ID. The empty property name that follows announces every value at once to listeners.
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the fields as one row: an insert when mID is 0, otherwise an update keyed by mID. An
    ''' invalid object is never written.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("PrintOrderInfo", mPrintOrderInfo)
            SqlCmd.Parameters.AddWithValue("PrintLineInfo", mPrintLineInfo)
            SqlCmd.Parameters.AddWithValue("PrintExtraProjectInfo", mPrintExtraProjectInfo)
            SqlCmd.Parameters.AddWithValue("PrintPrices", mPrintPrices)
            SqlCmd.Parameters.AddWithValue("LineSortField", mLineSortField)
            SqlCmd.Parameters.AddWithValue("LineFontSize", mLineFontSize)
            ' The three link columns (template, print document and label layout) go through
            ' IsNullIDDB with both the linked object, which may be Nothing, and its stored ID.
            SqlCmd.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
            SqlCmd.Parameters.AddWithValue("Printer", mPrinter)
            SqlCmd.Parameters.AddWithValue("Copies", mCopies)
            SqlCmd.Parameters.AddWithValue("DocumentText", mDocumentText)
            SqlCmd.Parameters.AddWithValue("DocumentText2", mDocumentText2)
            SqlCmd.Parameters.AddWithValue("A5Size", mA5Size)
            SqlCmd.Parameters.AddWithValue("PrintDocumentID", IsNullIDDB(mPrintDocument, mPrintDocumentID))
            SqlCmd.Parameters.AddWithValue("HideAmount", mHideAmount)
            SqlCmd.Parameters.AddWithValue("DeliveryAsMainAddress", mDeliveryAsMainAddress)
            SqlCmd.Parameters.AddWithValue("ExtraField", mExtraField)
            SqlCmd.Parameters.AddWithValue("PricesWithVat", mPricesWithVat)
            SqlCmd.Parameters.AddWithValue("SendAsEmail", mSendAsEmail)
            SqlCmd.Parameters.AddWithValue("SendAsSMS", mSendAsSMS)
            SqlCmd.Parameters.AddWithValue("LabelLayoutId", IsNullIDDB(mLabelLayout, mLabelLayoutID))
            SqlCmd.Parameters.AddWithValue("LabelCount", mLabelCount)
            SqlCmd.Parameters.AddWithValue("RentContract", mRentContract)
            SqlCmd.Parameters.AddWithValue("SummarizeDiscounts", mSummarizeDiscounts)
            SqlCmd.Parameters.AddWithValue("ExtraFieldPos", mExtraFieldPos)
            SqlCmd.Parameters.AddWithValue("DefaultDocument", mDefaultDocument)
            SqlCmd.Parameters.AddWithValue("AttachXML", mAttachXML)
            SqlCmd.Parameters.AddWithValue("Signature", mSignature)
            SqlCmd.Parameters.AddWithValue("Raster", mRaster)
            SqlCmd.Parameters.AddWithValue("RuleField1", mRuleField1)
            SqlCmd.Parameters.AddWithValue("RuleField2", mRuleField2)
            SqlCmd.Parameters.AddWithValue("RuleOperator", mRuleOperator)
            SqlCmd.Parameters.AddWithValue("PrintPlInfo", mPrintPlInfo)
            SqlCmd.Parameters.AddWithValue("SpecifyQuantities", mSpecifyQuantities)
            SqlCmd.Parameters.AddWithValue("EstimateCurrency", mEstimateCurrency)
            SqlCmd.Parameters.AddWithValue("GroupField", mGroupField)
            SqlCmd.Parameters.AddWithValue("ShowStandardLocation", mShowStandardLocation)
            SqlCmd.Parameters.AddWithValue("PrintComponentLines", mPrintComponentLines)
            SqlCmd.Parameters.AddWithValue("HideCommentLines", mHideCommentLines)
            SqlCmd.Parameters.AddWithValue("StatusQR", mStatusQR)

            ' An mID of 0 marks an object that was never saved. After the insert it holds the new
            ' key, so a second SaveMe takes the update branch.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into OrderDocuments (Name,PrintOrderInfo,PrintLineInfo,PrintExtraProjectInfo,PrintPrices," _
                                     & "LineSortField,LineFontSize,OrderTemplateID,Printer,Copies,DocumentText,DocumentText2,A5Size,PrintDocumentID, HideAmount, DeliveryAsMainAddress, ExtraField, PricesWithVat, SendAsEmail, SendAsSMS, LabelLayoutId, LabelCount, RentContract, SummarizeDiscounts, ExtraFieldPos, DefaultDocument, AttachXML, Signature, Raster, RuleField1, RuleField2, RuleOperator, PrintPlInfo, SpecifyQuantities, EstimateCurrency, GroupField, ShowStandardLocation, PrintComponentLines, HideCommentLines, StatusQR)" _
                                     & " output inserted.OrderDocumentID" _
                                     & " Values (@Name,@PrintOrderInfo,@PrintLineInfo,@PrintExtraProjectInfo,@PrintPrices," _
                                     & "@LineSortField,@LineFontSize,@OrderTemplateID,@Printer,@Copies,@DocumentText,@DocumentText2,@A5Size,@PrintDocumentID,@HideAmount,@DeliveryAsMainAddress,@ExtraField, @PricesWithVat, @SendAsEmail, @SendAsSMS, @LabelLayoutId, @LabelCount, @RentContract, @SummarizeDiscounts, @ExtraFieldPos, @DefaultDocument, @AttachXML, @Signature, @Raster, @RuleField1, @RuleField2, @RuleOperator, @PrintPlInfo, @SpecifyQuantities, @EstimateCurrency, @GroupField, @ShowStandardLocation, @PrintComponentLines, @HideCommentLines, @StatusQR)"
                ' The OUTPUT clause returns the identity of the inserted row as the single scalar.
                ' Storing it through ChangeProperty and then raising ID and IdChanged lets
                ' listeners see the new key.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The key parameter is added only in this branch, because the insert has no
                ' OrderDocumentID column and the database supplies the key.
                SqlCmd.Parameters.AddWithValue("OrderDocumentID", mID)
                SqlCmd.CommandText = "Update OrderDocuments set " _
                                     & "Name=@Name, " _
                                     & "PrintOrderInfo=@PrintOrderInfo, " _
                                     & "PrintLineInfo=@PrintLineInfo, " _
                                     & "PrintExtraProjectInfo=@PrintExtraProjectInfo, " _
                                     & "PrintPrices=@PrintPrices, " _
                                     & "LineSortField=@LineSortField, " _
                                     & "LineFontSize=@LineFontSize," _
                                     & "OrderTemplateID=@OrderTemplateID," _
                                     & "Printer=@Printer," _
                                     & "Copies=@Copies," _
                                     & "DocumentText=@DocumentText," _
                                     & "DocumentText2=@DocumentText2," _
                                     & "A5Size=@A5Size," _
                                     & "PrintDocumentID=@PrintDocumentID," _
                                     & "HideAmount=@HideAmount," _
                                     & "DeliveryAsMainAddress=@DeliveryAsMainAddress," _
                                     & "ExtraField=@ExtraField," _
                                     & "PricesWithVat=@PricesWithVat," _
                                     & "SendAsEmail=@SendAsEmail," _
                                     & "SendAsSMS=@SendAsSMS, " _
                                     & "LabelLayoutId=@LabelLayoutId, " _
                                     & "LabelCount=@LabelCount, " _
                                     & "RentContract=@RentContract, " _
                                     & "SummarizeDiscounts=@SummarizeDiscounts, " _
                                     & "ExtraFieldPos=@ExtraFieldPos, " _
                                     & "DefaultDocument=@DefaultDocument, " _
                                     & "AttachXML=@AttachXML, " _
                                     & "Signature=@Signature, " _
                                     & "Raster=@Raster, " _
                                     & "RuleField1=@RuleField1, " _
                                     & "RuleField2=@RuleField2," _
                                     & "RuleOperator=@RuleOperator, " _
                                     & "PrintPlInfo=@PrintPlInfo, " _
                                     & "SpecifyQuantities=@SpecifyQuantities, " _
                                     & "EstimateCurrency=@EstimateCurrency, " _
                                     & "GroupField=@GroupField, " _
                                     & "ShowStandardLocation=@ShowStandardLocation, " _
                                     & "PrintComponentLines=@PrintComponentLines, " _
                                     & "HideCommentLines=@HideCommentLines, " _
                                     & "StatusQR=@StatusQR " _
                                     & "where OrderDocumentID=@OrderDocumentID"
                SqlCmd.ExecuteNonQuery()
            End If

            ' Closes the connection after either branch, once the insert or update has run.
            SqlCon.Close()
        Else
            ' The thrown message puts the accumulated validation text on a new line after the
            ' fixed heading.
            Throw New WarningException("Ordredokumentet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mError from scratch and sets IsValid from it. Both checks append to the same string
    ''' with no separator. With no template and an empty name, mError holds the template message
    ''' followed directly by the name message, and IsValid is False.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mOrderTemplate Is Nothing AndAlso mOrderTemplateID = 0 Then
            mError = "Hører ikke til noen ordretype"
        End If

        ' Reads Length directly, so mName must not be Nothing here. InitMe, ClearMe and FetchMe
        ' all store String.Empty when there is no name.
        If mName.Length <= 0 Then mError &= "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Sets the defaults for a new document and marks it invalid directly with the blank-name
    ''' message instead of calling ValidateMe, since mName starts empty. New documents start with
    ''' DefaultDocument True, one copy, font size 10 and extra-field position 2.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "OrderDocumentID"
        mName = String.Empty
        mLineSortField = String.Empty
        mLineFontSize = 10
        mCopies = 1
        mExtraFieldPos = 2
        mDefaultDocument = True
        mRentContract = False
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mDocumentText = String.Empty
        mDocumentText2 = String.Empty
        mExtraField = String.Empty
        mGroupField = String.Empty
        mPrinter = OrderDocumentPrinter.Printer
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Resets every print setting to its default but leaves mID, mOrderTemplateID and
    ''' mOrderTemplate untouched. The cleared document keeps its key and template, so after
    ''' ValidateMe the empty name is the only reason it is invalid unless the template is also
    ''' missing.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mLineFontSize = 10
        mCopies = 1
        mSummarizeDiscounts = False
        mSendAsEmail = False
        mSendAsSMS = False
        mExtraFieldPos = 2
        mPricesWithVat = False
        mPrinter = OrderDocumentPrinter.Printer
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mRuleOperator = 0
        mPrintPlInfo = False
        mPrintComponentLines = False
        mEstimateCurrency = False
        mHideCommentLines = False
        mStatusQR = False
        mShowStandardLocation = False
        mLineSortField = String.Empty
        mSpecifyQuantities = SpecifyQuantitiesEnum.DoNotSpecify
        mRentContract = False
        mDeliveryAsMainAddress = False
        mGroupField = String.Empty
        mAttachXML = False
        mDefaultDocument = True
        mExtraField = String.Empty
        mSignature = False
        mRaster = False
        mPrintExtraProjectInfo = False
        mPrintLineInfo = False
        mDocumentText = String.Empty
        mLabelCount = 0
        mLabelLayoutID = 0
        mDocumentText2 = String.Empty
        mA5Size = False
        mPrintOrderInfo = False
        mPrintPrices = False
        mPrintDocumentID = 0
        ' Existing linked objects are cleared in place rather than dropped, so the IdChanged
        ' handlers attached in the lazy getters stay wired.
        If mPrintDocument IsNot Nothing Then mPrintDocument.Clear()
        If mLabelLayout IsNot Nothing Then mLabelLayout.Clear()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' The whole-object error for IDataErrorInfo: the same mError text that ValidateMe builds.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors are reported. Every column name yields an empty string, so bound
    ''' controls show only the object-level Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

#Region " Base methods "
    ''' <summary>
    ''' Labels the document by its channel, checking email first, then SMS, then a label layout, and
    ''' finally the printer value. Example: a document named Invoice with both SendAsEmail and
    ''' SendAsSMS True yields "Invoice (E-post)".
    ''' </summary>
    Public Overrides Function ToString() As String
        If mSendAsEmail Then
            Return mName & " (E-post)"
        ElseIf mSendAsSMS Then
            Return mName & " (SMS)"
        ElseIf ISNullID(mLabelLayout, mLabelLayoutID) > 0 Then
            Return mName & " (Etikett)"
        Else
            ' The printer value becomes text through the TypeConverter that TypeDescriptor finds
            ' for its type, so any converter attached to OrderDocumentPrinter decides the wording.
            Return mName & " (" & ComponentModel.TypeDescriptor.GetConverter(mPrinter).ConvertToString(mPrinter) & ")"
        End If
    End Function
#End Region

#Region " Methods "
    ''' <summary>
    ''' The IChild loading entry. When Reader is Nothing, FetchMe filters by the parent's ID and
    ''' returns the reader it opened through ByRef for the next sibling. When a reader is already
    ''' open, the filter is ignored and one row is consumed. CloseReader False keeps the reader open
    ''' between calls until no row is left.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "OrderTemplateID=" & Parent.ID, False)
    End Function
#End Region

#Region " Eventhandlers "
    ''' <summary>
    ''' Runs when a lazily created print document or label layout changes its ID, the only way these
    ''' read-only links change. It marks this object dirty and changed so the new link counts as an
    ''' unsaved change, and the empty property name refreshes all bound values.
    ''' </summary>
    Private Sub LinkedIDChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub
#End Region
End Class
