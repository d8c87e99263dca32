' Holds one row of the OrderDocuments table as an editable object with about forty output
' settings: flags, texts, a printer, a copy count, rule fields and links to a print document and a
' label layout. FetchMe loads a row by filter or from a reader shared with a parent, SaveMe
' inserts or updates it, and DeleteMe removes it, all through the inherited SqlCon connection.
' Each setter reports a change only when the value differs, and the Name setter also revalidates.
' ValidateMe keeps mError current for SaveMe and IDataErrorInfo. Linked objects are created on
' first access, and their IdChanged events mark this document as changed.
Option Explicit On

<PELLANOR.ALTALIOClass("ID,Name", "Name")>
Public Class OrderDocument
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements PELLANOR.IChild

    Private mStatusQR As Boolean
    Private mHideCommentLines As Boolean
    Private mEstimateCurrency As Boolean
    Private mSpecifyQuantities As SpecifyQuantitiesEnum
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Stored as an Integer so it can be loaded, compared and saved as a plain number; the
    ''' RuleOperator property converts to and from the enum.
    ''' </summary>
    Private mRuleOperator As Integer
    Private mRaster As Boolean
    Private mSignature As Boolean
    Private mAttachXML As Boolean
    Private mExtraFieldPos As Integer
    Private mSummarizeDiscounts As Boolean
    ''' <summary>
    ''' The linked layout object is built lazily from mLabelLayoutID; until then only the ID is
    ''' known, so code that needs the link must consider both fields.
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
    ''' Same lazy pairing as the label layout: the object exists only after the PrintDocument
    ''' property is first read, and mPrintDocumentID is the value loaded from the database.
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
    ''' Filled from the OrderTemplateID column, while mOrderTemplate is set only by the constructor
    ''' that receives the parent; ValidateMe accepts either one as proof that the document belongs
    ''' to a template.
    ''' </summary>
    Private mOrderTemplateID As Integer
    Private mOrderTemplate As OrderTemplate

    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' Loads the row with this ID. If ID is 0 or no row matches, the object is initialised as new
    ''' instead, so callers get an object in either case and must check its ID to know whether it
    ''' was found.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        ' OrElse skips the database call when ID is 0. FetchMe closes its own reader here because
        ' it is passed True.
        If ID = 0 OrElse Not FetchMe(Nothing, "OrderDocumentID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Used when a template creates a new document: keeping the parent reference lets ValidateMe
    ''' pass the template check even though mOrderTemplateID is still 0 before the first save.
    ''' </summary>
    Public Sub New(ByVal OrderTemplate As PELLANOR.IObjectBase)
        Me.mOrderTemplate = OrderTemplate
        Init()
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Name is the only setter that revalidates. Setting it from empty to any text clears
            ' the blank-name error, so SaveMe can succeed if a template is known.
            If ChangeProperty(mName, Value) Then OnPropertyChange("Name") : ValidateMe()
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Spesifiser antall")> _
    Public Property SpecifyQuantities() As DRANEVEX.SpecifyQuantitiesEnum
        Get
            Return mSpecifyQuantities
        End Get
        Set(ByVal value As DRANEVEX.SpecifyQuantitiesEnum)
            If ChangeProperty(mSpecifyQuantities, value) Then OnPropertyChange("SpecifyQuantities")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 60, "Skriv ordreinfo")> _
    Public Property PrintOrderInfo() As Boolean
        Get
            Return mPrintOrderInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintOrderInfo, value) Then OnPropertyChange("PrintOrderInfo")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Skriv internkommentarer")> _
    Public Property PrintPlInfo() As Boolean
        Get
            Return mPrintPlInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintPlInfo, value) Then OnPropertyChange("PrintPlInfo")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 58, "Skriv linjeinfo")> _
    Public Property PrintLineinfo() As Boolean
        Get
            Return mPrintLineInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintLineInfo, value) Then OnPropertyChange("PrintLineInfo")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 65, "Utvidet prosjektinfo")> _
    Public Property PrintExtraProjectInfo() As Boolean
        Get
            Return mPrintExtraProjectInfo
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintExtraProjectInfo, value) Then OnPropertyChange("PrintExtraProjectInfo")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Skriv priser")> _
    Public Property PrintPrices() As Boolean
        Get
            Return mPrintPrices
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintPrices, value) Then OnPropertyChange("PrintPrices")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 80, "Sorteringsfelt")> _
    Public Property LineSortField() As String
        Get
            Return mLineSortField
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mLineSortField, value) Then OnPropertyChange("LineSortField")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Linjefont str")> _
    Public Property LineFontSize() As Integer
        Get
            Return mLineFontSize
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLineFontSize, value) Then OnPropertyChange("LineFontSize")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Printer")> _
    Public Property Printer() As OrderDocumentPrinter
        Get
            Return mPrinter
        End Get
        Set(ByVal value As OrderDocumentPrinter)
            If ChangeProperty(mPrinter, value) Then OnPropertyChange("Printer")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Kopier")> _
    Public Property Copies() As Integer
        Get
            Return mCopies
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mCopies, value) Then OnPropertyChange("Copies")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 200, "Bunntekst")> _
    Public Property DocumentText() As String
        Get
            Return mDocumentText
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDocumentText, value) Then OnPropertyChange("DocumentText")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "A5 format")> _
    Public Property A5Size() As Boolean
        Get
            Return mA5Size
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mA5Size, value) Then OnPropertyChange("A5Size")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Bunntekst 2")> _
    Public Property DocumentText2() As String
        Get
            Return mDocumentText2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDocumentText2, value) Then OnPropertyChange("DocumentText2")
        End Set
    End Property


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, , 100, "Printdokument")> _
    Public ReadOnly Property PrintDocument() As PrintDocument
        Get
            ' The first read creates the object from the stored ID and subscribes to its IdChanged
            ' event. Later reads return the same instance, so the handler is attached only once.
            If mPrintDocument Is Nothing Then
                mPrintDocument = New PrintDocument(mPrintDocumentID)
                ' When the user points the linked object at a different row, LinkedIDChanged marks
                ' this document as changed so that the new PrintDocumentID gets saved.
                AddHandler mPrintDocument.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mPrintDocument
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Skjul beløp")> _
    Public Property HideAmount() As Boolean
        Get
            Return mHideAmount
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mHideAmount, value) Then OnPropertyChange("HideAmount")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 50, "Leveres som hovedadresse")> _
    Public Property DeliveryAsMainAddress() As Boolean
        Get
            Return mDeliveryAsMainAddress
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mDeliveryAsMainAddress, value) Then OnPropertyChange("DeliveryAsMainAddress")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "EkstraFelt")> _
    Public Property ExtraField() As String
        Get
            Return mExtraField
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mExtraField, value) Then OnPropertyChange("ExtraField")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Gruppefelt")> _
    Public Property GroupField() As String
        Get
            Return mGroupField
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mGroupField, value) Then OnPropertyChange("GroupField")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Skriv lokasjon")> _
    Public Property ShowStandardLocation() As Boolean
        Get
            Return mShowStandardLocation
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mShowStandardLocation, value) Then OnPropertyChange("ShowStandardLocation")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Skriv komponentlinjer")> _
    Public Property PrintComponentLines() As Boolean
        Get
            Return mPrintComponentLines
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintComponentLines, value) Then OnPropertyChange("PrintComponentLines")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 62, "Priser inkl.mva")> _
    Public Property PricesWithVat() As Boolean
        Get
            Return mPricesWithVat
        End Get
        Set(ByVal value As Boolean)
            ' Keeps prices with VAT and currency printing exclusive. Turning this on clears
            ' EstimateCurrency, whose setter then sees mEstimateCurrency False and does not reach
            ' back, so the chain stops after one step.
            If ChangeProperty(mPricesWithVat, value) Then OnPropertyChange("PricesWithVat") : If mPricesWithVat Then EstimateCurrency = False
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 85, "Send som e-post")> _
    Public Property SendAsEmail() As Boolean
        Get
            Return mSendAsEmail
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSendAsEmail, value) Then OnPropertyChange("SendAsEmail")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 85, "Send som SMS")> _
    Public Property SendAsSMS() As Boolean
        Get
            Return mSendAsSMS
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSendAsSMS, value) Then OnPropertyChange("SendAsSMS")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, , 100, "Etikett")> _
    Public ReadOnly Property LabelLayout() As LabelLayout
        Get
            ' Built lazily like PrintDocument. FetchMe later updates the ID of an already created
            ' layout instead of replacing the object.
            If mLabelLayout Is Nothing Then
                mLabelLayout = New LabelLayout(mLabelLayoutID)
                AddHandler mLabelLayout.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mLabelLayout
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 60, "Antall etiketter")> _
    Public Property LabelCount() As Integer
        Get
            Return mLabelCount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLabelCount, value) Then OnPropertyChange("LabelCount")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 65, "Utleiekontrakt")> _
    Public Property RentContract() As Boolean
        Get
            Return mRentContract
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mRentContract, value) Then OnPropertyChange("RentContract")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 65, "Summer rabatt")> _
    Public Property SummarizeDiscounts() As Boolean
        Get
            Return mSummarizeDiscounts
        End Get
        Set(ByVal value As Boolean)
            ' Summarised discounts and currency printing are also kept exclusive. For example,
            ' with EstimateCurrency True, setting this to True makes EstimateCurrency False, while
            ' PricesWithVat is left as it is.
            If ChangeProperty(mSummarizeDiscounts, value) Then OnPropertyChange("SummarizeDiscounts") : If mSummarizeDiscounts Then EstimateCurrency = False
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 60, "Ekstrafeltposisjon")> _
    Public Property ExtraFieldPos() As Integer
        Get
            Return mExtraFieldPos
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mExtraFieldPos, value) Then OnPropertyChange("ExtraFieldPos")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 65, "Avhuket for utskrift")> _
    Public Property DefaultDocument() As Boolean
        Get
            Return mDefaultDocument
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mDefaultDocument, value) Then OnPropertyChange("DefaultDocument")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 65, "Legg ved XML")> _
    Public Property AttachXML() As Boolean
        Get
            Return mAttachXML
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mAttachXML, value) Then OnPropertyChange("AttachXML")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 75, "Signaturpad")> _
    Public Property Signature() As Boolean
        Get
            Return mSignature
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mSignature, value) Then OnPropertyChange("Signature")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 73, "Skyggelegg linjer")> _
    Public Property Raster() As Boolean
        Get
            Return mRaster
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mRaster, value) Then OnPropertyChange("Raster")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "RegelFelt1")> _
    Public Property RuleField1 As String
        Get
            Return mRuleField1
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField1, value) Then OnPropertyChange("RuleField1")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "RegelFelt2")> _
    Public Property RuleField2 As String
        Get
            Return mRuleField2
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField2, value) Then OnPropertyChange("RuleField2")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Regeloperatør")> _
    Public Property RuleOperator As PELLANOR.RuleOperator
        Get
            ' The stored Integer is returned as the enum; values written directly to the field by
            ' FetchMe or ClearMe need not be defined members.
            Return mRuleOperator
        End Get
        Set(value As PELLANOR.RuleOperator)
            ' CInt lets ChangeProperty compare and store the enum value in the Integer field.
            If ChangeProperty(mRuleOperator, CInt(value)) Then OnPropertyChange("RuleOperator")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Skriv i valuta")> _
    Public Property EstimateCurrency As Boolean
        Get
            Return mEstimateCurrency
        End Get
        Set(value As Boolean)
            ' In a one-line If, every statement after the inner Then belongs to the inner If, so
            ' both PricesWithVat and SummarizeDiscounts are cleared only when currency printing is
            ' switched on. Their setters see the new False values and make no further changes.
            If ChangeProperty(mEstimateCurrency, value) Then OnPropertyChange("EstimateCurrency") : If mEstimateCurrency Then PricesWithVat = False : SummarizeDiscounts = False
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Skjul kommentarlinjer")> _
    Public Property HideCommentLines As Boolean
        Get
            Return mHideCommentLines
        End Get
        Set(value As Boolean)
            If ChangeProperty(mHideCommentLines, value) Then OnPropertyChange("HideCommentLines")
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, , 100, "Status QR")> _
    Public Property StatusQR As Boolean
        Get
            Return mStatusQR
        End Get
        Set(value As Boolean)
            If ChangeProperty(mStatusQR, value) Then OnPropertyChange("StatusQR")
        End Set
    End Property


    ''' <summary>
    ''' Deletes the row with the current mID using a parameterised command and closes the connection
    ''' whether or not the delete fails.
    ''' </summary>
    Protected Overrides Sub DeleteMe()

        Dim cm As SqlClient.SqlCommand

        cm = SqlCon.CreateCommand
        cm.Parameters.AddWithValue("OrderDocumentID", mID)
        cm.CommandText = "Delete from OrderDocuments where OrderDocumentID=@OrderDocumentID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cm.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' that names this document and the table that still refers to it; every other
            ' SqlException is rethrown unchanged.
            If ex.Number = 547 Then ' foreign key violation
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Loads one row into the fields. With no reader, it runs its own SELECT, adding the filter as
    ''' a where clause. With a reader from a parent, it ignores Filter and reads that reader's next
    ''' row. It returns True if a row was read and False once the reader is exhausted, and it closes
    ''' the reader in that case even when CloseReader is False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cm As SqlClient.SqlCommand

            cm = SqlCon.CreateCommand
            ' Every value below is read by column position, so this list and the indices 0 to 40
            ' that follow must stay in the same order whenever a column is added or moved.
            cm.CommandText = "Select OrderDocumentID, Name, PrintOrderInfo, PrintLineInfo, PrintExtraProjectInfo, PrintPrices, LineSortField, LineFontSize, OrderTemplateID, Printer, Copies, DocumentText, DocumentText2, A5Size, PrintDocumentID, HideAmount, DeliveryAsMainAddress, ExtraField, PricesWithVat, SendAsEmail, SendAsSMS, LabelLayoutId, LabelCount, RentContract, SummarizeDiscounts, ExtraFieldPos, DefaultDocument, AttachXML, Signature, Raster, RuleField1, RuleField2, RuleOperator, PrintPlInfo, SpecifyQuantities, EstimateCurrency, GroupField, ShowStandardLocation, PrintComponentLines, HideCommentLines, StatusQR from OrderDocuments"
            If Filter <> "" Then cm.CommandText += " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon, so this path does not
            ' close the connection itself.
            SqlReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mName = IsNull(SqlReader(1), String.Empty)
            mPrintOrderInfo = IsNull(SqlReader(2), False)
            mPrintLineInfo = IsNull(SqlReader(3), False)
            mPrintExtraProjectInfo = IsNull(SqlReader(4), False)
            mPrintPrices = IsNull(SqlReader(5), False)
            mLineSortField = IsNull(SqlReader(6), String.Empty)
            ' Column defaults apply only when the column is NULL: font size 10, one copy and the
            ' Printer output, matching InitMe. PricesWithVat below defaults to True, while ClearMe
            ' resets it to False.
            mLineFontSize = IsNull(SqlReader(7), 10)
            mOrderTemplateID = IsNull(SqlReader(8), 0)
            mPrinter = IsNull(SqlReader(9), OrderDocumentPrinter.Printer)
            mCopies = IsNull(SqlReader(10), 1)
            mDocumentText = IsNull(SqlReader(11), String.Empty)
            mDocumentText2 = IsNull(SqlReader(12), String.Empty)
            mA5Size = IsNull(SqlReader(13), False)
            mPrintDocumentID = IsNull(SqlReader(14), 0)
            mHideAmount = IsNull(SqlReader(15), False)
            mDeliveryAsMainAddress = IsNull(SqlReader(16), False)
            mExtraField = IsNull(SqlReader(17), String.Empty)
            mPricesWithVat = IsNull(SqlReader(18), True)
            mSendAsEmail = IsNull(SqlReader(19), False)
            mSendAsSMS = IsNull(SqlReader(20), False)
            mLabelLayoutID = IsNull(SqlReader(21), 0)
            mLabelCount = IsNull(SqlReader(22), 0)
            mRentContract = IsNull(SqlReader(23), False)
            ' This goes through the property rather than the field, so a True value also clears
            ' EstimateCurrency. Column 35 is read afterwards and overwrites mEstimateCurrency, so
            ' the stored value wins. SetIsChanged(False) further down discards the change flag
            ' these setters may raise.
            If SqlReader.IsDBNull(24) Then
                SummarizeDiscounts = False
            Else
                SummarizeDiscounts = SqlReader.GetBoolean(24)
            End If
            If SqlReader.IsDBNull(25) Then
                mExtraFieldPos = 2
            Else
                mExtraFieldPos = SqlReader.GetInt32(25)
            End If
            ' A NULL here gives False, although InitMe and ClearMe default this flag to True.
            mDefaultDocument = Not SqlReader.IsDBNull(26) AndAlso SqlReader.GetBoolean(26)
            mAttachXML = IsNull(SqlReader(27), False)
            mSignature = IsNull(SqlReader(28), False)
            mRaster = IsNull(SqlReader(29), False)
            mRuleField1 = IsNull(SqlReader(30), String.Empty)
            mRuleField2 = IsNull(SqlReader(31), String.Empty)
            mRuleOperator = IsNull(SqlReader(32), RuleOperator.Equal)
            If SqlReader.IsDBNull(33) Then
                mPrintPlInfo = False
            Else
                mPrintPlInfo = SqlReader.GetBoolean(33)
            End If
            If SqlReader.IsDBNull(34) Then
                mSpecifyQuantities = SpecifyQuantitiesEnum.DoNotSpecify
            Else
                mSpecifyQuantities = SqlReader.GetInt32(34)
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
            ' These two columns are read with no NULL check, so the table must hold a value in
            ' both for every row.
            mHideCommentLines = SqlReader.GetBoolean(39)
            mStatusQR = SqlReader.GetBoolean(40)

            ' A parent passing False keeps the shared reader open so it can call fill again for
            ' the next row.
            If CloseReader Then SqlReader.Close()

            ' Linked objects that already exist are moved to the newly loaded IDs, so bound views
            ' of them follow the reload rather than showing the previous row.
            If mOrderTemplate IsNot Nothing Then mOrderTemplate.ID = mOrderTemplateID
            If mPrintDocument IsNot Nothing Then mPrintDocument.ID = mPrintDocumentID
            If mLabelLayout IsNot Nothing Then mLabelLayout.ID = mLabelLayoutID

            ' Marks the object as freshly loaded and unchanged, then revalidates and raises ID and
            ' property notifications. The empty property name is sent so that bindings can refresh
            ' every property at once.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.LoadedState)
            SetIsChanged(False)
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
    ''' Writes the fields only if the object is valid; otherwise it throws a WarningException
    ''' carrying the current validation text. A new object, with mID 0, is inserted and receives its
    ''' database ID. An existing one is updated by ID.
    ''' </summary>
    Protected Overrides Sub SaveMe()

        If IsValid Then
            Dim cm As SqlClient.SqlCommand

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            cm = SqlCon.CreateCommand
            cm.Parameters.AddWithValue("Name", mName)
            cm.Parameters.AddWithValue("PrintOrderInfo", mPrintOrderInfo)
            cm.Parameters.AddWithValue("PrintLineInfo", mPrintLineInfo)
            cm.Parameters.AddWithValue("PrintExtraProjectInfo", mPrintExtraProjectInfo)
            cm.Parameters.AddWithValue("PrintPrices", mPrintPrices)
            cm.Parameters.AddWithValue("LineSortField", mLineSortField)
            cm.Parameters.AddWithValue("LineFontSize", mLineFontSize)
            ' Both the lazily created object and the stored ID are passed to IsNullIDDB, since the
            ' linked object may never have been created for this instance.
            cm.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
            cm.Parameters.AddWithValue("Printer", mPrinter)
            cm.Parameters.AddWithValue("Copies", mCopies)
            cm.Parameters.AddWithValue("DocumentText", mDocumentText)
            cm.Parameters.AddWithValue("DocumentText2", mDocumentText2)
            cm.Parameters.AddWithValue("A5Size", mA5Size)
            cm.Parameters.AddWithValue("PrintDocumentID", IsNullIDDB(mPrintDocument, mPrintDocumentID))
            cm.Parameters.AddWithValue("HideAmount", mHideAmount)
            cm.Parameters.AddWithValue("DeliveryAsMainAddress", mDeliveryAsMainAddress)
            cm.Parameters.AddWithValue("ExtraField", mExtraField)
            cm.Parameters.AddWithValue("PricesWithVat", mPricesWithVat)
            cm.Parameters.AddWithValue("SendAsEmail", mSendAsEmail)
            cm.Parameters.AddWithValue("SendAsSMS", mSendAsSMS)
            cm.Parameters.AddWithValue("LabelLayoutId", IsNullIDDB(mLabelLayout, mLabelLayoutID))
            cm.Parameters.AddWithValue("LabelCount", mLabelCount)
            cm.Parameters.AddWithValue("RentContract", mRentContract)
            cm.Parameters.AddWithValue("SummarizeDiscounts", mSummarizeDiscounts)
            cm.Parameters.AddWithValue("ExtraFieldPos", mExtraFieldPos)
            cm.Parameters.AddWithValue("DefaultDocument", mDefaultDocument)
            cm.Parameters.AddWithValue("AttachXML", mAttachXML)
            cm.Parameters.AddWithValue("Signature", mSignature)
            cm.Parameters.AddWithValue("Raster", mRaster)
            cm.Parameters.AddWithValue("RuleField1", mRuleField1)
            cm.Parameters.AddWithValue("RuleField2", mRuleField2)
            cm.Parameters.AddWithValue("RuleOperator", mRuleOperator)
            cm.Parameters.AddWithValue("PrintPlInfo", mPrintPlInfo)
            cm.Parameters.AddWithValue("SpecifyQuantities", mSpecifyQuantities)
            cm.Parameters.AddWithValue("EstimateCurrency", mEstimateCurrency)
            cm.Parameters.AddWithValue("GroupField", mGroupField)
            cm.Parameters.AddWithValue("ShowStandardLocation", mShowStandardLocation)
            cm.Parameters.AddWithValue("PrintComponentLines", mPrintComponentLines)
            cm.Parameters.AddWithValue("HideCommentLines", mHideCommentLines)
            cm.Parameters.AddWithValue("StatusQR", mStatusQR)
            ' Both statements use the same parameters, so each @name in the INSERT and UPDATE text
            ' must match a parameter added above.
            If mID = 0 Then
                cm.CommandText = "Insert into OrderDocuments (Name,PrintOrderInfo,PrintLineInfo,PrintExtraProjectInfo,PrintPrices,LineSortField,LineFontSize,OrderTemplateID,Printer,Copies,DocumentText,DocumentText2,A5Size,PrintDocumentID, HideAmount, DeliveryAsMainAddress, ExtraField, PricesWithVat, SendAsEmail, SendAsSMS, LabelLayoutId, LabelCount, RentContract, SummarizeDiscounts, ExtraFieldPos, DefaultDocument, AttachXML, Signature, Raster, RuleField1, RuleField2, RuleOperator, PrintPlInfo, SpecifyQuantities, EstimateCurrency, GroupField, ShowStandardLocation, PrintComponentLines, HideCommentLines, StatusQR) output inserted.OrderDocumentID Values (@Name,@PrintOrderInfo,@PrintLineInfo,@PrintExtraProjectInfo,@PrintPrices,@LineSortField,@LineFontSize,@OrderTemplateID,@Printer,@Copies,@DocumentText,@DocumentText2,@A5Size,@PrintDocumentID,@HideAmount,@DeliveryAsMainAddress,@ExtraField, @PricesWithVat, @SendAsEmail, @SendAsSMS, @LabelLayoutId, @LabelCount, @RentContract, @SummarizeDiscounts, @ExtraFieldPos, @DefaultDocument, @AttachXML, @Signature, @Raster, @RuleField1, @RuleField2, @RuleOperator, @PrintPlInfo, @SpecifyQuantities, @EstimateCurrency, @GroupField, @ShowStandardLocation, @PrintComponentLines, @HideCommentLines, @StatusQR)"
                ' OUTPUT inserted.OrderDocumentID returns the new identity as the single scalar,
                ' which becomes mID. The ID notifications then tell listeners that the object now
                ' exists in the database.
                ChangeProperty(mID, Convert.ToInt32(cm.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The ID parameter is needed only by the UPDATE's where clause, so it is added
                ' only on this path.
                cm.Parameters.AddWithValue("OrderDocumentID", mID)
                cm.CommandText = "Update OrderDocuments set Name=@Name, PrintOrderInfo=@PrintOrderInfo, PrintLineInfo=@PrintLineInfo, PrintExtraProjectInfo=@PrintExtraProjectInfo, PrintPrices=@PrintPrices, LineSortField=@LineSortField, LineFontSize=@LineFontSize,OrderTemplateID=@OrderTemplateID,Printer=@Printer,Copies=@Copies,DocumentText=@DocumentText,DocumentText2=@DocumentText2,A5Size=@A5Size,PrintDocumentID=@PrintDocumentID,HideAmount=@HideAmount,DeliveryAsMainAddress=@DeliveryAsMainAddress,ExtraField=@ExtraField,PricesWithVat=@PricesWithVat,SendAsEmail=@SendAsEmail,SendAsSMS=@SendAsSMS, LabelLayoutId=@LabelLayoutId, LabelCount=@LabelCount, RentContract=@RentContract, SummarizeDiscounts=@SummarizeDiscounts, ExtraFieldPos=@ExtraFieldPos, DefaultDocument=@DefaultDocument, AttachXML=@AttachXML, Signature=@Signature, Raster=@Raster, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator, PrintPlInfo=@PrintPlInfo, SpecifyQuantities=@SpecifyQuantities, EstimateCurrency=@EstimateCurrency, GroupField=@GroupField, ShowStandardLocation=@ShowStandardLocation, PrintComponentLines=@PrintComponentLines, HideCommentLines=@HideCommentLines, StatusQR=@StatusQR where OrderDocumentID=@OrderDocumentID"
                cm.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Ordredokumentet er ikke gyldig" & vbCrLf & mError)
        End If

    End Sub

    ''' <summary>
    ''' Text of the current validation failure, empty when valid; it is shared by ValidateMe, SaveMe
    ''' and the IDataErrorInfo Error property.
    ''' </summary>
    Private mError As String

    ''' <summary>
    ''' Runs two checks and collects their messages in mError. The first requires a parent template
    ''' object or a non-zero template ID; the second requires a non-empty name. mName must not be
    ''' Nothing here, which InitMe, ClearMe and FetchMe ensure by using String.Empty. IsValid is set
    ''' from whether any message was collected.
    ''' </summary>
    Protected Sub ValidateMe()

        mError = String.Empty
        If mOrderTemplate Is Nothing AndAlso mOrderTemplateID = 0 Then mError = "Hører ikke til noen ordretype"
        ' Uses += so that when both checks fail, mError holds both messages one after the other.
        If mName.Length <= 0 Then mError += "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub

    ''' <summary>
    ''' Sets up a new, unsaved object: the ID column name, the non-empty defaults and an invalid
    ''' state with the blank-name message, so SaveMe refuses the object until Name is set. Fields
    ''' not listed keep their type defaults, which for example leaves PricesWithVat False.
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
    ''' Resets every setting to its default but leaves mID, mOrderTemplateID and mOrderTemplate as
    ''' they are, so a cleared document stays attached to its template. Existing linked objects are
    ''' cleared in place rather than dropped, so their event subscriptions stay attached.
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
        If Not mPrintDocument Is Nothing Then mPrintDocument.Clear()
        If Not mLabelLayout Is Nothing Then mLabelLayout.Clear()
        ' Revalidating after the reset brings back the blank-name error, because mName is now
        ' empty.
        ValidateMe()

    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Every column name returns an empty string, so binding frameworks show only the object-level
    ''' Error text and never mark a single field.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Picks a suffix by priority: e-mail first, then SMS, then a label layout with a positive ID,
    ''' and finally the printer value's display text. For example, a document named Faktura with
    ''' both SendAsEmail and SendAsSMS set shows as Faktura (E-post).
    ''' </summary>
    Public Overrides Function ToString() As String
        If mSendAsEmail Then
            Return mName & " (E-post)"
        ElseIf mSendAsSMS Then
            Return mName & " (SMS)"
        ElseIf ISNullID(mLabelLayout, mLabelLayoutID) > 0 Then
            Return mName & " (Etikett)"
        Else
            ' The TypeConverter for the printer value supplies its display text, so any converter
            ' attached to OrderDocumentPrinter decides the wording.
            Return mName & " (" & System.ComponentModel.TypeDescriptor.GetConverter(mPrinter).ConvertToString(mPrinter) & ")"
        End If
    End Function

#Region "Implements PELLANOR.IChild"
    ''' <summary>
    ''' Called by a parent reading a shared reader row by row. The filter text is built but not
    ''' used, because FetchMe ignores it when a reader is passed. Passing False keeps the reader
    ''' open between rows.
    ''' </summary>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "OrderTemplateID=" & Parent.ID, False)
    End Function
#End Region

    ''' <summary>
    ''' Raised by a linked print document or label layout when its ID changes. It flags this
    ''' document as changed and refreshes all bound properties, since the link ID to save has
    ''' changed.
    ''' </summary>
    Private Sub LinkedIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.ChangedState)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub


End Class
