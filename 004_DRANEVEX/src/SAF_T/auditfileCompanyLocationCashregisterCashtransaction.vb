' Describes one cash-register transaction and its lines as plain classes that XmlSerializer writes
' into the urn:StandardAuditFile-Taxation-CashRegister:NO namespace. The transaction class fixes
' the element sequence with explicit Order values and holds arrays of line, VAT, savings,
' discount, raise and payment objects. It writes transTime through a string property, so the time
' text is formatted here rather than by the serializer. Optional values depend on companion
' Boolean ...Specified fields, which the caller must set True before those values appear in the
' output.
Imports System.Xml.Serialization

Namespace SAF_T
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO"), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    Public Class auditfileCompanyLocationCashregisterCashtransaction

        ''' <summary>
        ''' Once any member carries Order, XmlSerializer requires an Order on every serialized
        ''' element member. Values run from 0 to 30 and set the output sequence, so a new element
        ''' needs its own slot in the schema sequence.
        ''' </summary>
        <XmlElement(Order:=0)>
        Public nr As String

        <XmlElement(Order:=1)>
        Public transID As String

        <XmlElement(Order:=2)>
        Public transType As String

        <XmlElement(Order:=3)>
        Public transAmntIn As Decimal

        <XmlElement(Order:=4)>
        Public transAmntEx As Decimal

        <XmlElement(Order:=5)>
        Public amntTp As Debitcredittype

        <XmlElement(Order:=6)>
        Public empID As String

        <XmlElement(Order:=7)>
        Public custSupID As String

        ''' <summary>
        ''' XmlSerializer maps xs:nonNegativeInteger to String, so the caller supplies digit text
        ''' such as "42". Nothing in this class checks it.
        ''' </summary>
        <XmlElement(DataType:="nonNegativeInteger", Order:=8)>
        Public periodNumber As String

        ''' <summary>
        ''' DataType date writes only the yyyy-MM-dd part and drops the time of day.
        ''' </summary>
        <XmlElement(DataType:="date", Order:=9)>
        Public transDate As Date

        ''' <summary>
        ''' XmlIgnore excludes this field even though it has a time DataType. Its value reaches the
        ''' XML only through ConvertedTransTime at Order 10, which is why no field uses slot 10.
        ''' </summary>
        <XmlElement(DataType:="time")>
        <XmlIgnore()>
        Public transTime As Date

        <XmlElement(DataType:="date", Order:=11)>
        Public bookDate As Date

        ''' <summary>
        ''' XmlSerializer writes bookDate only when this flag is True. Left False, the element is
        ''' omitted even if bookDate holds a value. The same pairing applies to bookTime,
        ''' voidTransaction and trainingID.
        ''' </summary>
        <XmlIgnore()>
        Public bookDateSpecified As Boolean

        <XmlElement(DataType:="time", Order:=12)>
        Public bookTime As Date

        <XmlIgnore()>
        Public bookTimeSpecified As Boolean

        <XmlElement(Order:=13)>
        Public invoiceID As String

        <XmlElement(Order:=14)>
        Public refID As String

        <XmlElement(Order:=15)>
        Public desc As String

        ''' <summary>
        ''' Each array entry becomes a sibling ctLine element with no wrapper element around them. A
        ''' Nothing array writes no element at all.
        ''' </summary>
        <XmlElement("ctLine", Order:=16)>
        Public ctLine() As auditfileCompanyLocationCashregisterCashtransactionCtLine

        <XmlElement("vat", Order:=17)>
        Public vat() As auditfileCompanyLocationCashregisterCashtransactionVat

        <XmlElement("savings", Order:=18)>
        Public savings() As auditfileCompanyLocationCashregisterCashtransactionSavings

        <XmlElement("discount", Order:=19)>
        Public discount() As auditfileCompanyLocationCashregisterCashtransactionDiscount

        <XmlElement("raise", Order:=20)>
        Public raise() As auditfileCompanyLocationCashregisterCashtransactionRaise

        ''' <summary>
        ''' This is a single optional element; Nothing leaves it out.
        ''' </summary>
        <XmlElement(Order:=21)>
        Public rounding As auditfileCompanyLocationCashregisterCashtransactionRounding

        <XmlElement("payment", Order:=22)>
        Public payment() As auditfileCompanyLocationCashregisterCashtransactionPayment

        <XmlElement(Order:=23)>
        Public signature As String

        <XmlElement(Order:=24)>
        Public keyVersion As String

        <XmlElement(DataType:="nonNegativeInteger", Order:=25)>
        Public receiptNum As String

        <XmlElement(DataType:="nonNegativeInteger", Order:=26)>
        Public receiptCopyNum As String

        <XmlElement(DataType:="nonNegativeInteger", Order:=27)>
        Public receiptProformaNum As String

        <XmlElement(DataType:="nonNegativeInteger", Order:=28)>
        Public receiptDeliveryNum As String

        <XmlElement(Order:=29)>
        Public voidTransaction As Boolean

        <XmlIgnore()>
        Public voidTransactionSpecified As Boolean

        <XmlElement(Order:=30)>
        Public trainingID As Boolean

        <XmlIgnore()>
        Public trainingIDSpecified As Boolean

        ''' <summary>
        ''' XmlSerializer reads this property to produce the transTime element at Order 10. The
        ''' backslash-escaped colons keep literal ':' separators whatever the culture's time
        ''' separator is, and HH gives 24-hour hours, so 2:05:09 PM is written as 14:05:09.
        ''' </summary>
        <XmlElement(ElementName:="transTime", Order:=10)>
        Public Property ConvertedTransTime As String
            Get
                Return transTime.ToString("HH\:mm\:ss")
            End Get
            Set(ByVal Value As String)
                ' A setter has to exist because XmlSerializer only handles public read/write
                ' properties. As a result, deserializing a document that contains transTime ends
                ' in this exception.
                Throw New NotSupportedException("Setting the String property is not supported")
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Represents a single cash-transaction line. It sets no Order values, so its elements follow
    ''' the field declaration order, and reordering the fields changes the output sequence.
    ''' </summary>
    <System.SerializableAttribute(), _
    System.Diagnostics.DebuggerStepThroughAttribute(), _
    System.ComponentModel.DesignerCategoryAttribute("code"), _
    System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="urn:StandardAuditFile-Taxation-CashRegister:NO"), _
    System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")> _
    Public Class auditfileCompanyLocationCashregisterCashtransactionCtLine

        Public nr As String

        Public lineID As String

        Public lineType As String

        Public artGroupID As String

        Public artID As String

        Public qnt As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public qntSpecified As Boolean

        ''' <summary>
        ''' lineAmntIn and lineAmntEx have no Specified companion, so they are always written, as 0
        ''' when unset. qnt, ppu and costPrice appear only when their flags are True.
        ''' </summary>
        Public lineAmntIn As Decimal

        Public lineAmntEx As Decimal

        Public amntTp As Debitcredittype

        Public ppu As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public ppuSpecified As Boolean

        Public costPrice As Decimal

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public costPriceSpecified As Boolean

        Public costID As String

        Public costObjID As String

        Public projID As String

        Public empID As String

        Public lineAmntInAccID As String

        Public cashTransLineDescr As String

        <System.Xml.Serialization.XmlElementAttribute(DataType:="date")> _
        Public lineDate As Date

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public lineDateSpecified As Boolean

        <System.Xml.Serialization.XmlElementAttribute(DataType:="time")> _
        Public lineTime As Date

        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public lineTimeSpecified As Boolean

        ''' <summary>
        ''' This is one nested vat element per line, omitted when Nothing. The transaction level
        ''' instead holds an array of vat elements.
        ''' </summary>
        Public vat As auditfileCompanyLocationCashregisterCashtransactionCtLineVat

        <System.Xml.Serialization.XmlElementAttribute("savings")> _
        Public savings() As auditfileCompanyLocationCashregisterCashtransactionCtLineSavings

        <System.Xml.Serialization.XmlElementAttribute("discount")> _
        Public discount() As auditfileCompanyLocationCashregisterCashtransactionCtLineDiscount

        <System.Xml.Serialization.XmlElementAttribute("raise")> _
        Public raise() As auditfileCompanyLocationCashregisterCashtransactionCtLineRaise

    End Class
End Namespace
