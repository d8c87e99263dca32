' Declares plain data classes that XmlSerializer maps to and from an order-response XML document.
' Every class is tagged with the same XML namespace, so all their elements are read and written in
' it. The classes hold no logic: each property only reads or writes a private backing field, and
' the serializer drives everything through those accessors. A line-item class gathers product ids,
' quantities, VAT, tax, discount and charge records; a summary class wraps the totals; an envelope
' class carries interchange header data. Optional value-type members are paired with an
' XmlIgnore'd ...Specified flag that decides whether the serializer writes the element, so callers
' must set both.
#Region "imports"

Imports System.ComponentModel
Imports System.Xml.Serialization

#End Region

Namespace EfoNelfo
''' <summary>
''' Interchange header: sender and receiver ids, a timestamp, a message count and a test flag. All
''' six members are strings or a Date, so nothing here is computed; callers fill each value before
''' serializing. Serializable also allows formatter-based serialization of the private fields, and
''' DebuggerStepThrough makes the debugger step over these accessors.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class EnvelopeType

    ''' <summary>
    ''' Backing field for InterchangeId; like every field in this file, it is touched only through
    ''' its property, and the serializer never reads it directly.
    ''' </summary>
    Private interchangeIdField As String

    Private fromField As String

    Private toField As String

    Private envelopeTimeStampField As Date

    ''' <summary>
    ''' Held as text because XmlSerializer only maps the xs:integer data type onto String. Nothing
    ''' in this class sets it from a real message count, so the caller must keep it in step with the
    ''' messages actually sent.
    ''' </summary>
    Private numberOfMessagesField As String

    ''' <summary>
    ''' Starts at "1", so a freshly created envelope serializes TestIndicator as 1 unless a caller
    ''' assigns another value. Assigning Nothing makes the serializer leave the element out, because
    ''' a null string produces no element.
    ''' </summary>
    Private testIndicatorField As String = "1"

    ''' <summary>
    ''' normalizedString is the XSD string type that excludes carriage returns, line feeds and tabs,
    ''' so multi-line text supplied here falls outside the declared schema type.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property InterchangeId() As String
        Get
            Return Me.interchangeIdField
        End Get
        Set(ByVal value As String)
            Me.interchangeIdField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property From() As String
        Get
            Return Me.fromField
        End Get
        Set(ByVal value As String)
            Me.fromField = value
        End Set
    End Property

    ''' <summary>
    ''' Bracketed because To is a Visual Basic keyword; the brackets do not reach the XML, where the
    ''' element is still named To.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property [To]() As String
        Get
            Return Me.toField
        End Get
        Set(ByVal value As String)
            Me.toField = value
        End Set
    End Property

    ''' <summary>
    ''' No DataType is given, so the Date is written as a full xs:dateTime with both date and time.
    ''' This differs from QuantityDateTypeQuantityDate, which splits date and time into separate
    ''' elements.
    ''' </summary>
    Public Property EnvelopeTimeStamp() As Date
        Get
            Return Me.envelopeTimeStampField
        End Get
        Set(ByVal value As Date)
            Me.envelopeTimeStampField = value
        End Set
    End Property

    ''' <summary>
    ''' The integer DataType forces a String property; the text should contain only an optional sign
    ''' and digits to be read back as xs:integer.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property NumberOfMessages() As String
        Get
            Return Me.numberOfMessagesField
        End Get
        Set(ByVal value As String)
            Me.numberOfMessagesField = value
        End Set
    End Property

    ''' <summary>
    ''' Same integer-as-text mapping as NumberOfMessages. The value starts from the "1" default
    ''' above rather than from Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property TestIndicator() As String
        Get
            Return Me.testIndicatorField
        End Get
        Set(ByVal value As String)
            Me.testIndicatorField = value
        End Set
    End Property
End Class

''' <summary>
''' Monetary totals for the whole response. Five amounts have no Specified flag and are always
''' written, even as 0 when never assigned. PrePaidAmount and RoundingAmount are optional and appear
''' only when their flags are True.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class OrderTotalsType

    ''' <summary>
    ''' None of these totals is derived from the line items in this file; whoever builds the
    ''' response must sum the lines and assign the results.
    ''' </summary>
    Private lineItemsTotalsAmountField As Decimal

    Private prePaidAmountField As Decimal

    ''' <summary>
    ''' Companion flag for prePaidAmountField. A Decimal cannot be Nothing, so this Boolean is the
    ''' only way to say the element is absent.
    ''' </summary>
    Private prePaidAmountFieldSpecified As Boolean

    Private grossAmountField As Decimal

    Private vatTotalsAmountField As Decimal

    Private netAmountField As Decimal

    Private roundingAmountField As Decimal

    Private roundingAmountFieldSpecified As Boolean

    ''' <summary>
    ''' Always serialized. An unset value goes out as 0 rather than being omitted.
    ''' </summary>
    Public Property LineItemsTotalsAmount() As Decimal
        Get
            Return Me.lineItemsTotalsAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.lineItemsTotalsAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this alone writes nothing: with PrePaidAmount = 150 and PrePaidAmountSpecified still
    ''' False, the serializer skips the element. When reading, the serializer sets the flag True
    ''' whenever the element is present.
    ''' </summary>
    Public Property PrePaidAmount() As Decimal
        Get
            Return Me.prePaidAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.prePaidAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML. The serializer pairs it with PrePaidAmount
    ''' purely by the name pattern PropertyName + "Specified", so renaming either side breaks that
    ''' pairing and the element is then always written.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PrePaidAmountSpecified() As Boolean
        Get
            Return Me.prePaidAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.prePaidAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Required amount with no Specified flag, so it is emitted on every serialization.
    ''' </summary>
    Public Property GrossAmount() As Decimal
        Get
            Return Me.grossAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.grossAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Also required. Nothing here checks it against VatInfo amounts on the lines.
    ''' </summary>
    Public Property VatTotalsAmount() As Decimal
        Get
            Return Me.vatTotalsAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.vatTotalsAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Required amount, emitted as 0 when unset; no relation to GrossAmount or VatTotalsAmount is
    ''' enforced here.
    ''' </summary>
    Public Property NetAmount() As Decimal
        Get
            Return Me.netAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.netAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional rounding amount. It reaches the XML only when RoundingAmountSpecified is True.
    ''' </summary>
    Public Property RoundingAmount() As Decimal
        Get
            Return Me.roundingAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.roundingAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Flag for RoundingAmount. For example, RoundingAmount = 0.40 with this flag False yields no
    ''' element, and the reader then sees the Decimal default of 0.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property RoundingAmountSpecified() As Boolean
        Get
            Return Me.roundingAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.roundingAmountFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Summary block of the response: a totals object plus the count of line items.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class OrderResponseSummaryType

    ''' <summary>
    ''' Reference-typed child. When it is left Nothing, the serializer writes no OrderTotals element
    ''' at all, so there is no flag for it.
    ''' </summary>
    Private orderTotalsField As OrderTotalsType

    Private numberOfLineItemsField As String

    Public Property OrderTotals() As OrderTotalsType
        Get
            Return Me.orderTotalsField
        End Get
        Set(ByVal value As OrderTotalsType)
            Me.orderTotalsField = value
        End Set
    End Property

    ''' <summary>
    ''' Count kept as xs:integer text. It is not computed from any collection in this file, so the
    ''' caller must set it to match the number of lines sent.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property NumberOfLineItems() As String
        Get
            Return Me.numberOfLineItemsField
        End Get
        Set(ByVal value As String)
            Me.numberOfLineItemsField = value
        End Set
    End Property
End Class

''' <summary>
''' A charge applied to a line. It shares its member layout with DiscountType and TaxInfoType; only
''' the type of Code differs. Amount and Code are always written, while Percent, BaseAmount,
''' Quantity, UnitOfMeasure and RatePerUnit are each optional through a Specified flag.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class ChargesType

    Private codeField As ChargesCodeType

    Private descriptionField As String

    ''' <summary>
    ''' Percent, BaseAmount, Quantity, UnitOfMeasure and RatePerUnit each have a Boolean companion.
    ''' The value is written only when that companion is True, whatever the value holds.
    ''' </summary>
    Private percentField As Decimal

    Private percentFieldSpecified As Boolean

    Private baseAmountField As Decimal

    Private baseAmountFieldSpecified As Boolean

    Private amountField As Decimal

    Private quantityField As Decimal

    Private quantityFieldSpecified As Boolean

    ''' <summary>
    ''' Enum-typed unit of measure. It is a value type like the Decimals, so it also needs its own
    ''' Specified flag to be optional.
    ''' </summary>
    Private unitOfMeasureField As CommonCodeType

    Private unitOfMeasureFieldSpecified As Boolean

    Private ratePerUnitField As Decimal

    Private ratePerUnitFieldSpecified As Boolean

    ''' <summary>
    ''' No Specified flag, so the code is always written, using whatever value the field holds when
    ''' the caller never assigns one.
    ''' </summary>
    Public Property Code() As ChargesCodeType
        Get
            Return Me.codeField
        End Get
        Set(ByVal value As ChargesCodeType)
            Me.codeField = value
        End Set
    End Property

    ''' <summary>
    ''' Free description restricted to the normalizedString type, so it should not contain line
    ''' breaks or tabs.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional. It goes into the XML only if PercentSpecified is True; this class does not relate
    ''' it to BaseAmount or Amount.
    ''' </summary>
    Public Property Percent() As Decimal
        Get
            Return Me.percentField
        End Get
        Set(ByVal value As Decimal)
            Me.percentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PercentSpecified() As Boolean
        Get
            Return Me.percentFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.percentFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional base the charge is calculated on. Nothing in this class uses it to compute Amount.
    ''' </summary>
    Public Property BaseAmount() As Decimal
        Get
            Return Me.baseAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.baseAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property BaseAmountSpecified() As Boolean
        Get
            Return Me.baseAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.baseAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' The only amount in the class without a Specified flag, so every serialized charge carries an
    ''' Amount, written as 0 if it was never assigned.
    ''' </summary>
    Public Property Amount() As Decimal
        Get
            Return Me.amountField
        End Get
        Set(ByVal value As Decimal)
            Me.amountField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional quantity, paired with QuantitySpecified; with the flag False, even a non-zero
    ''' quantity is dropped from the output.
    ''' </summary>
    Public Property Quantity() As Decimal
        Get
            Return Me.quantityField
        End Get
        Set(ByVal value As Decimal)
            Me.quantityField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property QuantitySpecified() As Boolean
        Get
            Return Me.quantityFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantityFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when UnitOfMeasureSpecified is True. Setting the enum without the flag loses
    ''' the unit on serialization.
    ''' </summary>
    Public Property UnitOfMeasure() As CommonCodeType
        Get
            Return Me.unitOfMeasureField
        End Get
        Set(ByVal value As CommonCodeType)
            Me.unitOfMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property UnitOfMeasureSpecified() As Boolean
        Get
            Return Me.unitOfMeasureFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.unitOfMeasureFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional per-unit rate. As with the other optional Decimals, reading XML that lacks the
    ''' element leaves it 0 with RatePerUnitSpecified False.
    ''' </summary>
    Public Property RatePerUnit() As Decimal
        Get
            Return Me.ratePerUnitField
        End Get
        Set(ByVal value As Decimal)
            Me.ratePerUnitField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property RatePerUnitSpecified() As Boolean
        Get
            Return Me.ratePerUnitFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.ratePerUnitFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' A discount on a line, with the same shape and the same optional-member rules as ChargesType.
''' Only Code takes a different enum type.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class DiscountType

    ''' <summary>
    ''' Always-written discount code, since no Specified companion exists for it.
    ''' </summary>
    Private codeField As DiscountCodeType

    Private descriptionField As String

    ''' <summary>
    ''' Optional percentage. It is not applied to BaseAmount here; Amount must be supplied
    ''' separately.
    ''' </summary>
    Private percentField As Decimal

    Private percentFieldSpecified As Boolean

    Private baseAmountField As Decimal

    Private baseAmountFieldSpecified As Boolean

    ''' <summary>
    ''' Required discount amount, emitted on every serialization, as 0 if unset.
    ''' </summary>
    Private amountField As Decimal

    Private quantityField As Decimal

    Private quantityFieldSpecified As Boolean

    Private unitOfMeasureField As CommonCodeType

    Private unitOfMeasureFieldSpecified As Boolean

    ''' <summary>
    ''' Optional rate whose companion flag is declared directly below; the serializer pairs them by
    ''' name, not by position.
    ''' </summary>
    Private ratePerUnitField As Decimal
    Private ratePerUnitFieldSpecified As Boolean

    ''' <summary>
    ''' Serialized on every write, because Code has no companion Specified property.
    ''' </summary>
    Public Property Code() As DiscountCodeType
        Get
            Return Me.codeField
        End Get
        Set(ByVal value As DiscountCodeType)
            Me.codeField = value
        End Set
    End Property

    ''' <summary>
    ''' Restricted to normalizedString, so the description should be single-line text.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    Public Property Percent() As Decimal
        Get
            Return Me.percentField
        End Get
        Set(ByVal value As Decimal)
            Me.percentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PercentSpecified() As Boolean
        Get
            Return Me.percentFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.percentFieldSpecified = value
        End Set
    End Property

    Public Property BaseAmount() As Decimal
        Get
            Return Me.baseAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.baseAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property BaseAmountSpecified() As Boolean
        Get
            Return Me.baseAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.baseAmountFieldSpecified = value
        End Set
    End Property

    Public Property Amount() As Decimal
        Get
            Return Me.amountField
        End Get
        Set(ByVal value As Decimal)
            Me.amountField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional quantity, emitted only with QuantitySpecified set to True.
    ''' </summary>
    Public Property Quantity() As Decimal
        Get
            Return Me.quantityField
        End Get
        Set(ByVal value As Decimal)
            Me.quantityField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property QuantitySpecified() As Boolean
        Get
            Return Me.quantityFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantityFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' The unit enum is written only when UnitOfMeasureSpecified is True.
    ''' </summary>
    Public Property UnitOfMeasure() As CommonCodeType
        Get
            Return Me.unitOfMeasureField
        End Get
        Set(ByVal value As CommonCodeType)
            Me.unitOfMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property UnitOfMeasureSpecified() As Boolean
        Get
            Return Me.unitOfMeasureFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.unitOfMeasureFieldSpecified = value
        End Set
    End Property

    Public Property RatePerUnit() As Decimal
        Get
            Return Me.ratePerUnitField
        End Get
        Set(ByVal value As Decimal)
            Me.ratePerUnitField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property RatePerUnitSpecified() As Boolean
        Get
            Return Me.ratePerUnitFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.ratePerUnitFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' A tax entry on a line, structurally identical to ChargesType and DiscountType except for the
''' Code enum. Lines can carry several of these, alongside the single VatInfo.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class TaxInfoType

    ''' <summary>
    ''' Tax code with no Specified flag, so it always appears in the XML.
    ''' </summary>
    Private codeField As TaxCodeType

    Private descriptionField As String

    Private percentField As Decimal

    Private percentFieldSpecified As Boolean

    Private baseAmountField As Decimal

    Private baseAmountFieldSpecified As Boolean

    ''' <summary>
    ''' Required tax amount. The class does not derive it from Percent and BaseAmount.
    ''' </summary>
    Private amountField As Decimal

    Private quantityField As Decimal

    Private quantityFieldSpecified As Boolean

    Private unitOfMeasureField As CommonCodeType

    Private unitOfMeasureFieldSpecified As Boolean

    Private ratePerUnitField As Decimal

    Private ratePerUnitFieldSpecified As Boolean

    Public Property Code() As TaxCodeType
        Get
            Return Me.codeField
        End Get
        Set(ByVal value As TaxCodeType)
            Me.codeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional. A caller that sets Percent = 25 must also set PercentSpecified = True for it to be
    ''' serialized.
    ''' </summary>
    Public Property Percent() As Decimal
        Get
            Return Me.percentField
        End Get
        Set(ByVal value As Decimal)
            Me.percentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PercentSpecified() As Boolean
        Get
            Return Me.percentFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.percentFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional base amount, written only when BaseAmountSpecified is True.
    ''' </summary>
    Public Property BaseAmount() As Decimal
        Get
            Return Me.baseAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.baseAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property BaseAmountSpecified() As Boolean
        Get
            Return Me.baseAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.baseAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Always written; an unassigned value goes out as 0.
    ''' </summary>
    Public Property Amount() As Decimal
        Get
            Return Me.amountField
        End Get
        Set(ByVal value As Decimal)
            Me.amountField = value
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return Me.quantityField
        End Get
        Set(ByVal value As Decimal)
            Me.quantityField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property QuantitySpecified() As Boolean
        Get
            Return Me.quantityFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.quantityFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional unit; it needs UnitOfMeasureSpecified to reach the XML.
    ''' </summary>
    Public Property UnitOfMeasure() As CommonCodeType
        Get
            Return Me.unitOfMeasureField
        End Get
        Set(ByVal value As CommonCodeType)
            Me.unitOfMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property UnitOfMeasureSpecified() As Boolean
        Get
            Return Me.unitOfMeasureFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.unitOfMeasureFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional rate paired with RatePerUnitSpecified.
    ''' </summary>
    Public Property RatePerUnit() As Decimal
        Get
            Return Me.ratePerUnitField
        End Get
        Set(ByVal value As Decimal)
            Me.ratePerUnitField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property RatePerUnitSpecified() As Boolean
        Get
            Return Me.ratePerUnitFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.ratePerUnitFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' VAT figures for one line. All three Decimals are required and always written, and nothing here
''' computes one from the others. For example, VatPercent = 25 with VatBaseAmount = 100 is not
''' turned into VatAmount = 25; the caller must assign all three.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class VatInfoType

    ''' <summary>
    ''' Percentage as a plain Decimal, so 25 percent is held as 25.
    ''' </summary>
    Private vatPercentField As Decimal

    Private vatBaseAmountField As Decimal

    Private vatAmountField As Decimal

    Public Property VatPercent() As Decimal
        Get
            Return Me.vatPercentField
        End Get
        Set(ByVal value As Decimal)
            Me.vatPercentField = value
        End Set
    End Property

    Public Property VatBaseAmount() As Decimal
        Get
            Return Me.vatBaseAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.vatBaseAmountField = value
        End Set
    End Property

    Public Property VatAmount() As Decimal
        Get
            Return Me.vatAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.vatAmountField = value
        End Set
    End Property
End Class

''' <summary>
''' Code and explanatory text for why a line differs from what was ordered. The code is always
''' written; the text is omitted when it is Nothing.
''' </summary>
<Serializable(), _
   System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
   System.Diagnostics.DebuggerStepThroughAttribute(), _
   System.ComponentModel.DesignerCategoryAttribute("code"), _
   System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class DiscrepancyReasonType

    ''' <summary>
    ''' Enum field without a Specified flag, so it is emitted whenever a DiscrepancyReasonType
    ''' instance is serialized.
    ''' </summary>
    Private codeField As DiscrepancyCodeType

    Private textField As String

    Public Property Code() As DiscrepancyCodeType
        Get
            Return Me.codeField
        End Get
        Set(ByVal value As DiscrepancyCodeType)
            Me.codeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property Text() As String
        Get
            Return Me.textField
        End Get
        Set(ByVal value As String)
            Me.textField = value
        End Set
    End Property
End Class

''' <summary>
''' Base quantity: an amount plus a unit. The XmlInclude attributes register the two derived classes
''' so the serializer recognises them. If a derived instance sits in a property typed QuantityType,
''' it is written with an xsi:type marker and read back as the derived class.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo"), _
    System.Xml.Serialization.XmlIncludeAttribute(GetType(QuantityPriceType)), _
    System.Xml.Serialization.XmlIncludeAttribute(GetType(QuantityDateType))> _
Public Class QuantityType

    ''' <summary>
    ''' Required quantity, always written, as 0 when unset.
    ''' </summary>
    Private quantityField As Decimal

    ''' <summary>
    ''' Unit enum without a Specified flag, so it is always written.
    ''' </summary>
    Private unitOfMeasureField As CommonCodeType

    Public Property Quantity() As Decimal
        Get
            Return Me.quantityField
        End Get
        Set(ByVal value As Decimal)
            Me.quantityField = value
        End Set
    End Property

    ''' <summary>
    ''' Required unit. Unlike the unit on charges and discounts, it cannot be left out of the XML.
    ''' </summary>
    Public Property UnitOfMeasure() As CommonCodeType
        Get
            Return Me.unitOfMeasureField
        End Get
        Set(ByVal value As CommonCodeType)
            Me.unitOfMeasureField = value
        End Set
    End Property
End Class

''' <summary>
''' Quantity that also carries a unit price. No property in this file is typed as it, so it reaches
''' XML only where QuantityType-typed members elsewhere hold it.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class QuantityPriceType
    Inherits QuantityType

    ''' <summary>
    ''' Required price, written as 0 when unset.
    ''' </summary>
    Private unitPriceField As Decimal

    Public Property UnitPrice() As Decimal
        Get
            Return Me.unitPriceField
        End Get
        Set(ByVal value As Decimal)
            Me.unitPriceField = value
        End Set
    End Property
End Class

''' <summary>
''' Quantity with an attached date block. The line item uses it for the ordered, confirmed and
''' remaining quantities. Base members come first in the element order, followed by QuantityDate.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class QuantityDateType
    Inherits QuantityType

    ''' <summary>
    ''' Nested date block. When Nothing, no QuantityDate element is written.
    ''' </summary>
    Private quantityDateField As QuantityDateTypeQuantityDate

    Public Property QuantityDate() As QuantityDateTypeQuantityDate
        Get
            Return Me.quantityDateField
        End Get
        Set(ByVal value As QuantityDateTypeQuantityDate)
            Me.quantityDateField = value
        End Set
    End Property
End Class

''' <summary>
''' Date and optional time for a quantity. AnonymousType marks it as an unnamed complex type nested
''' inside QuantityDateType, so it has no type name of its own in the XML.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, Namespace:="http://www.efo.no/efonelfo")> _
Public Class QuantityDateTypeQuantityDate

    ''' <summary>
    ''' Required date, held in a Date but written without its time of day.
    ''' </summary>
    Private dateField As Date

    Private timeField As Date

    Private timeFieldSpecified As Boolean

    Private dateTypeField As DateTypeKodeType

    Private dateTypeFieldSpecified As Boolean

    ''' <summary>
    ''' The date DataType writes only the calendar date. Any time component in the value is dropped
    ''' on output, so the time must go in Time instead.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
    Public Property [Date]() As Date
        Get
            Return Me.dateField
        End Get
        Set(ByVal value As Date)
            Me.dateField = value
        End Set
    End Property

    ''' <summary>
    ''' The time DataType writes only the time of day. The date part of this Date value is not
    ''' written.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="time")> _
    Public Property Time() As Date
        Get
            Return Me.timeField
        End Get
        Set(ByVal value As Date)
            Me.timeField = value
        End Set
    End Property

    ''' <summary>
    ''' Time is optional: with this flag False, the Time element is omitted even when timeField
    ''' holds a value.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property TimeSpecified() As Boolean
        Get
            Return Me.timeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.timeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an XML attribute on the QuantityDate element, not as a child element. It appears
    ''' only when DateTypeSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property DateType() As DateTypeKodeType
        Get
            Return Me.dateTypeField
        End Get
        Set(ByVal value As DateTypeKodeType)
            Me.dateTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' Companion flag for the DateType attribute. The serializer sets it True when the attribute is
    ''' present on read.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DateTypeSpecified() As Boolean
        Get
            Return Me.dateTypeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.dateTypeFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Links a response line back to a line of the buyer's order: a line number as xs:integer text plus
''' the order number.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class BuyersOrderInfoType

        Private lineNumberField As String

        Private buyersOrderNumberField As String

        ''' <summary>
        ''' Integer carried as text, like the other xs:integer members.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
        Public Property LineNumber() As String
            Get
                Return Me.lineNumberField
            End Get
            Set(ByVal value As String)
                Me.lineNumberField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
        Public Property BuyersOrderNumber() As String
            Get
                Return Me.buyersOrderNumberField
            End Get
            Set(ByVal value As String)
                Me.buyersOrderNumberField = value
            End Set
        End Property
End Class

''' <summary>
''' A product identifier: the identifier text is the element content, and an optional code attribute
''' says which numbering scheme it belongs to.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class ProductIdType

    Private productIdCodeField As ProductIdCodeType

    Private productIdCodeFieldSpecified As Boolean

    Private valueField As String

    ''' <summary>
    ''' Serialized as an attribute of the ProductIdentification element. It is omitted unless
    ''' ProductIdCodeSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property ProductIdCode() As ProductIdCodeType
        Get
            Return Me.productIdCodeField
        End Get
        Set(ByVal value As ProductIdCodeType)
            Me.productIdCodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property ProductIdCodeSpecified() As Boolean
        Get
            Return Me.productIdCodeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.productIdCodeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' XmlText makes this the element's text content rather than a child element, so the XML looks
    ''' like an element holding the id directly, with the code as an attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute(DataType:="normalizedString")> _
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' One line of the order response. It ties together product ids, pricing,
''' ordered/confirmed/remaining quantities, a discrepancy reason, VAT and repeating tax, discount
''' and charge entries. Value-type members without flags, such as UnitPrice and LineItemAmount, are
''' always written, and reference-typed members left Nothing are omitted. XmlSerializer writes
''' elements in the order it finds these properties, which follows their declaration here, so moving
''' members changes the element order.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class BaseItemDetailsOrderResponseType

    ''' <summary>
    ''' xs:integer text holding the line number. It is not checked against
    ''' BuyersOrderInfo.LineNumber.
    ''' </summary>
    Private lineItemNumberField As String

    Private lineItemStatusField As LineItemStatusType

    ''' <summary>
    ''' Array backing a repeated element; see the ProductIdentification property for how it maps.
    ''' </summary>
    Private productIdentificationField() As ProductIdType

    Private descriptionField As String

    Private unitPriceField As Decimal

    Private priceQuantityUnitField As CommonCodeType

    Private priceQuantityUnitFieldSpecified As Boolean

    Private priceTypeField As PriceTypeType

    Private perQuantityField As Decimal

    Private perQuantityFieldSpecified As Boolean

    Private lineItemPreDiscountAmountField As Decimal

    Private lineItemPreDiscountAmountFieldSpecified As Boolean

    ''' <summary>
    ''' Required line amount. There is no Specified flag for it.
    ''' </summary>
    Private lineItemAmountField As Decimal

    Private packageUnitTypeField As PackageUnitCodeType

    Private packageUnitTypeFieldSpecified As Boolean

    Private buyersOrderInfoField As BuyersOrderInfoType

    ''' <summary>
    ''' The three quantity blocks are independent objects. Nothing here enforces, say, confirmed
    ''' plus remaining equalling ordered.
    ''' </summary>
    Private orderedQuantityField As QuantityDateType

    Private confirmedQuantityField As QuantityDateType

    Private remainingQuantityField As QuantityDateType

    Private discrepancyReasonField As DiscrepancyReasonType

    Private vatInfoField As VatInfoType

    Private taxInfoField() As TaxInfoType

    Private discountField() As DiscountType

    Private chargesField() As ChargesType

    Private freeTextField As String

    ''' <summary>
    ''' Integer carried as text; the digits are emitted exactly as stored.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")> _
    Public Property LineItemNumber() As String
        Get
            Return Me.lineItemNumberField
        End Get
        Set(ByVal value As String)
            Me.lineItemNumberField = value
        End Set
    End Property

    ''' <summary>
    ''' Status enum with no Specified flag, so every serialized line carries a status.
    ''' </summary>
    Public Property LineItemStatus() As LineItemStatusType
        Get
            Return Me.lineItemStatusField
        End Get
        Set(ByVal value As LineItemStatusType)
            Me.lineItemStatusField = value
        End Set
    End Property

    ''' <summary>
    ''' Naming the element on an array property makes the serializer write one ProductIdentification
    ''' element per array item, with no wrapper element. A Nothing or empty array produces no
    ''' elements.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("ProductIdentification")> _
    Public Property ProductIdentification() As ProductIdType()
        Get
            Return Me.productIdentificationField
        End Get
        Set(ByVal value As ProductIdType())
            Me.productIdentificationField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property Description() As String
        Get
            Return Me.descriptionField
        End Get
        Set(ByVal value As String)
            Me.descriptionField = value
        End Set
    End Property

    ''' <summary>
    ''' Required price, written as 0 when unset. Its unit is described by PriceQuantityUnit and
    ''' PerQuantity, which are both optional.
    ''' </summary>
    Public Property UnitPrice() As Decimal
        Get
            Return Me.unitPriceField
        End Get
        Set(ByVal value As Decimal)
            Me.unitPriceField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional unit for the price, written only when PriceQuantityUnitSpecified is True.
    ''' </summary>
    Public Property PriceQuantityUnit() As CommonCodeType
        Get
            Return Me.priceQuantityUnitField
        End Get
        Set(ByVal value As CommonCodeType)
            Me.priceQuantityUnitField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PriceQuantityUnitSpecified() As Boolean
        Get
            Return Me.priceQuantityUnitFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.priceQuantityUnitFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Price type enum without a Specified flag, so it is always written.
    ''' </summary>
    Public Property PriceType() As PriceTypeType
        Get
            Return Me.priceTypeField
        End Get
        Set(ByVal value As PriceTypeType)
            Me.priceTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional divisor-style quantity for the price. It is written only when PerQuantitySpecified
    ''' is True.
    ''' </summary>
    Public Property PerQuantity() As Decimal
        Get
            Return Me.perQuantityField
        End Get
        Set(ByVal value As Decimal)
            Me.perQuantityField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PerQuantitySpecified() As Boolean
        Get
            Return Me.perQuantityFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.perQuantityFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Optional amount before discounts. It is not derived from LineItemAmount and the Discount
    ''' entries; for example, 1000 before discount with a 100 discount needs 1000 set here, 900 set
    ''' on LineItemAmount, and PreDiscount's flag set to True.
    ''' </summary>
    Public Property LineItemPreDiscountAmount() As Decimal
        Get
            Return Me.lineItemPreDiscountAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.lineItemPreDiscountAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property LineItemPreDiscountAmountSpecified() As Boolean
        Get
            Return Me.lineItemPreDiscountAmountFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.lineItemPreDiscountAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Always serialized, unlike the pre-discount amount above, which is optional.
    ''' </summary>
    Public Property LineItemAmount() As Decimal
        Get
            Return Me.lineItemAmountField
        End Get
        Set(ByVal value As Decimal)
            Me.lineItemAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional package unit, written only with PackageUnitTypeSpecified set to True.
    ''' </summary>
    Public Property PackageUnitType() As PackageUnitCodeType
        Get
            Return Me.packageUnitTypeField
        End Get
        Set(ByVal value As PackageUnitCodeType)
            Me.packageUnitTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property PackageUnitTypeSpecified() As Boolean
        Get
            Return Me.packageUnitTypeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.packageUnitTypeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Reference to the buyer's order line. It is omitted when Nothing.
    ''' </summary>
    Public Property BuyersOrderInfo() As BuyersOrderInfoType
        Get
            Return Me.buyersOrderInfoField
        End Get
        Set(ByVal value As BuyersOrderInfoType)
            Me.buyersOrderInfoField = value
        End Set
    End Property

    ''' <summary>
    ''' Reference-typed, so leaving it Nothing omits the whole OrderedQuantity element without
    ''' needing a flag.
    ''' </summary>
    Public Property OrderedQuantity() As QuantityDateType
        Get
            Return Me.orderedQuantityField
        End Get
        Set(ByVal value As QuantityDateType)
            Me.orderedQuantityField = value
        End Set
    End Property

    ''' <summary>
    ''' Confirmed quantity block, same type and omission rule as OrderedQuantity.
    ''' </summary>
    Public Property ConfirmedQuantity() As QuantityDateType
        Get
            Return Me.confirmedQuantityField
        End Get
        Set(ByVal value As QuantityDateType)
            Me.confirmedQuantityField = value
        End Set
    End Property

    ''' <summary>
    ''' Remaining quantity block. It is omitted when Nothing.
    ''' </summary>
    Public Property RemainingQuantity() As QuantityDateType
        Get
            Return Me.remainingQuantityField
        End Get
        Set(ByVal value As QuantityDateType)
            Me.remainingQuantityField = value
        End Set
    End Property

    ''' <summary>
    ''' Optional reason object. It is written only when assigned.
    ''' </summary>
    Public Property DiscrepancyReason() As DiscrepancyReasonType
        Get
            Return Me.discrepancyReasonField
        End Get
        Set(ByVal value As DiscrepancyReasonType)
            Me.discrepancyReasonField = value
        End Set
    End Property

    ''' <summary>
    ''' Single VAT block for the line. It is omitted when Nothing, but once present all three of its
    ''' amounts are written.
    ''' </summary>
    Public Property VatInfo() As VatInfoType
        Get
            Return Me.vatInfoField
        End Get
        Set(ByVal value As VatInfoType)
            Me.vatInfoField = value
        End Set
    End Property

    ''' <summary>
    ''' Repeated TaxInfo elements with no wrapper, one per array item. The array has a fixed length,
    ''' so adding an entry means assigning a new, larger array.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TaxInfo")> _
    Public Property TaxInfo() As TaxInfoType()
        Get
            Return Me.taxInfoField
        End Get
        Set(ByVal value As TaxInfoType())
            Me.taxInfoField = value
        End Set
    End Property

    ''' <summary>
    ''' Repeated Discount elements written directly under the line, one per array item.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Discount")> _
    Public Property Discount() As DiscountType()
        Get
            Return Me.discountField
        End Get
        Set(ByVal value As DiscountType())
            Me.discountField = value
        End Set
    End Property

    ''' <summary>
    ''' Repeated Charges elements, unwrapped like TaxInfo and Discount. A Nothing array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Charges")> _
    Public Property Charges() As ChargesType()
        Get
            Return Me.chargesField
        End Get
        Set(ByVal value As ChargesType())
            Me.chargesField = value
        End Set
    End Property

    ''' <summary>
    ''' No DataType is given, so this maps to plain xs:string and may hold line breaks, unlike the
    ''' normalizedString members.
    ''' </summary>
    Public Property FreeText() As String
        Get
            Return Me.freeTextField
        End Get
        Set(ByVal value As String)
            Me.freeTextField = value
        End Set
    End Property
End Class

''' <summary>
''' A code-and-text reference pair. The code is a normalizedString; the text is plain xs:string.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class ReferenceGenericType

    ''' <summary>
    ''' Both fields are strings, so either one is omitted from the XML when left Nothing.
    ''' </summary>
    Private referenceCodeField As String

    Private referenceTextField As String

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property ReferenceCode() As String
        Get
            Return Me.referenceCodeField
        End Get
        Set(ByVal value As String)
            Me.referenceCodeField = value
        End Set
    End Property

    ''' <summary>
    ''' Plain xs:string with no DataType, so multi-line text is allowed here.
    ''' </summary>
    Public Property ReferenceText() As String
        Get
            Return Me.referenceTextField
        End Get
        Set(ByVal value As String)
            Me.referenceTextField = value
        End Set
    End Property
End Class

''' <summary>
''' Delivery terms: free text, an optional enum code and a place.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class DeliveryTermsType

    Private deliveryTermsTextField As String

    ''' <summary>
    ''' Enum code paired with the Specified flag below, because an enum cannot be Nothing.
    ''' </summary>
    Private deliveryTermsCodeField As IncoTermsType

    Private deliveryTermsCodeFieldSpecified As Boolean

    Private deliveryTermsPlaceField As String

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property DeliveryTermsText() As String
        Get
            Return Me.deliveryTermsTextField
        End Get
        Set(ByVal value As String)
            Me.deliveryTermsTextField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when DeliveryTermsCodeSpecified is True; otherwise only the text and place, if
    ''' set, appear.
    ''' </summary>
    Public Property DeliveryTermsCode() As IncoTermsType
        Get
            Return Me.deliveryTermsCodeField
        End Get
        Set(ByVal value As IncoTermsType)
            Me.deliveryTermsCodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property DeliveryTermsCodeSpecified() As Boolean
        Get
            Return Me.deliveryTermsCodeFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.deliveryTermsCodeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' normalizedString place name. It is omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property DeliveryTermsPlace() As String
        Get
            Return Me.deliveryTermsPlaceField
        End Get
        Set(ByVal value As String)
            Me.deliveryTermsPlaceField = value
        End Set
    End Property
End Class

''' <summary>
''' Header references for the order: buyer references, transport details, order origin and the
''' supplier's offer number. All members except OrderOrigin are strings and are dropped from the XML
''' when Nothing.
''' </summary>
<Serializable(), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1"), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.efo.no/efonelfo")> _
Public Class BuildingHeaderInformationType

    Private buyersSalesOrderReferenceField As String

    Private buyersWarehouseField As String

    Private buyersDepartmentField As String

    Private externalReferenceField As String

    Private goodsLabelField As String

    Private meansOfTransportField As String

    Private transportInstructionField As String

    ''' <summary>
    ''' The only value-type member here, so it is the only one that needs a Specified companion.
    ''' </summary>
    Private orderOriginField As OrderOriginType

    Private orderOriginFieldSpecified As Boolean

    Private suppliersOfferNumberField As String

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property BuyersSalesOrderReference() As String
        Get
            Return Me.buyersSalesOrderReferenceField
        End Get
        Set(ByVal value As String)
            Me.buyersSalesOrderReferenceField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property BuyersWarehouse() As String
        Get
            Return Me.buyersWarehouseField
        End Get
        Set(ByVal value As String)
            Me.buyersWarehouseField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property BuyersDepartment() As String
        Get
            Return Me.buyersDepartmentField
        End Get
        Set(ByVal value As String)
            Me.buyersDepartmentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property ExternalReference() As String
        Get
            Return Me.externalReferenceField
        End Get
        Set(ByVal value As String)
            Me.externalReferenceField = value
        End Set
    End Property

    ''' <summary>
    ''' GoodsLabel, MeansOfTransport and TransportInstruction carry no DataType, so they map to
    ''' plain xs:string rather than normalizedString.
    ''' </summary>
    Public Property GoodsLabel() As String
        Get
            Return Me.goodsLabelField
        End Get
        Set(ByVal value As String)
            Me.goodsLabelField = value
        End Set
    End Property

    Public Property MeansOfTransport() As String
        Get
            Return Me.meansOfTransportField
        End Get
        Set(ByVal value As String)
            Me.meansOfTransportField = value
        End Set
    End Property

    Public Property TransportInstruction() As String
        Get
            Return Me.transportInstructionField
        End Get
        Set(ByVal value As String)
            Me.transportInstructionField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when OrderOriginSpecified is True; setting the enum alone leaves it out of the
    ''' XML.
    ''' </summary>
    Public Property OrderOrigin() As OrderOriginType
        Get
            Return Me.orderOriginField
        End Get
        Set(ByVal value As OrderOriginType)
            Me.orderOriginField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property OrderOriginSpecified() As Boolean
        Get
            Return Me.orderOriginFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.orderOriginFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' normalizedString offer number, emitted only when it is not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="normalizedString")> _
    Public Property SuppliersOfferNumber() As String
        Get
            Return Me.suppliersOfferNumberField
        End Get
        Set(ByVal value As String)
            Me.suppliersOfferNumberField = value
        End Set
    End Property
End Class
End Namespace
