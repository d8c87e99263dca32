' Holds one product record as it travels to and from the web service: prices and VAT, a discount
' window, stock and delivery values, physical size, group and category links, and dietary codes.
' Each member is a private field behind a public property with no logic, so XmlSerializer does all
' the work, mapping each property to a child element that carries the property's name. Most
' optional values come in pairs: a value property and a Boolean property with the same name plus
' Specified, marked XmlIgnore. The serializer writes the value only while its flag is True, and
' sets the flag itself when it reads that element. No setter touches any flag, so a caller sending
' a value must assign both halves of the pair.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' XmlType places the article type in the service's namespace, while the Unqualified form on
    ''' every member writes the child elements without a namespace. Element names must therefore
    ''' match the service schema exactly, and renaming a property renames its element, except for
    ''' the four arrays whose names are given explicitly. Serializable lets runtime serialization
    ''' copy every private field, including the presence flags, and DebuggerStepThrough makes the
    ''' debugger step over the trivial accessors.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9340.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class article
        
        ''' <summary>
        ''' Every backing field is read and written only through its own property, so values change
        ''' only through the setters or through XmlSerializer, which also works through the public
        ''' properties.
        ''' </summary>
        Private alternativePriceField As System.Nullable(Of Decimal)
        
        ''' <summary>
        ''' Presence flags start as False, so a newly built article sends none of the flagged
        ''' optional values until each flag is set to True.
        ''' </summary>
        Private alternativePriceFieldSpecified As Boolean
        
        Private alternativePrice2Field As System.Nullable(Of Decimal)
        
        Private alternativePrice2FieldSpecified As Boolean
        
        Private alternativeVatField As System.Nullable(Of Decimal)
        
        Private alternativeVatFieldSpecified As Boolean
        
        ''' <summary>
        ''' The array fields start as Nothing; a Nothing array produces no elements at all when the
        ''' record is written.
        ''' </summary>
        Private alternativesField() As alternative
        
        Private articleGroupField As articleGroup
        
        Private articleGroup2Field As articleGroup
        
        Private articleGroup3Field As articleGroup
        
        ''' <summary>
        ''' A plain Integer with no presence flag, so it is written on every serialization and goes
        ''' out as 0 when never assigned.
        ''' </summary>
        Private articleIdField As Integer
        
        Private articleNoField As String
        
        Private articleStatusField As Integer
        
        Private articleWebActionField As Integer
        
        ''' <summary>
        ''' Unlike most flags, this one guards a plain Integer rather than a Nullable, so the flag
        ''' is the only way to keep the value out of the XML.
        ''' </summary>
        Private articleWebActionFieldSpecified As Boolean
        
        Private autoOpenAlternativesField As Boolean
        
        Private autoOpenAlternativesFieldSpecified As Boolean
        
        ''' <summary>
        ''' A Nullable with no presence flag: its element is written every time, either with the
        ''' value or marked nil when it is Nothing.
        ''' </summary>
        Private confirmedDeliveryField As System.Nullable(Of Boolean)
        
        Private costPriceField As System.Nullable(Of Decimal)
        
        Private costPriceFieldSpecified As Boolean
        
        Private descriptionField As String
        
        Private discountField As System.Nullable(Of Decimal)
        
        Private discountFieldSpecified As Boolean
        
        Private discountFromField As System.Nullable(Of Long)
        
        Private discountFromFieldSpecified As Boolean
        
        Private discountToField As System.Nullable(Of Long)
        
        Private discountToFieldSpecified As Boolean
        
        ''' <summary>
        ''' Holds any number of EAN strings; each array entry becomes its own element when written.
        ''' </summary>
        Private eansField() As String
        
        Private expectedDeliveryAmountField As System.Nullable(Of Integer)
        
        Private expectedDeliveryAmountFieldSpecified As Boolean
        
        Private expectedDeliveryDateField As System.Nullable(Of Date)
        
        Private expectedDeliveryDateFieldSpecified As Boolean
        
        Private externalGroupIdField As System.Nullable(Of Integer)
        
        Private externalGroupIdFieldSpecified As Boolean
        
        Private externalGroupId2Field As System.Nullable(Of Integer)
        
        Private externalGroupId2FieldSpecified As Boolean
        
        Private externalLinkField As String
        
        Private heightField As System.Nullable(Of Decimal)
        
        Private heightFieldSpecified As Boolean
        
        Private hideWhenOutOfStockField As System.Nullable(Of Boolean)
        
        Private hideWhenOutOfStockFieldSpecified As Boolean
        
        Private info1Field As String
        
        Private info2Field As String
        
        Private info3Field As String
        
        Private lengthField As System.Nullable(Of Decimal)
        
        Private lengthFieldSpecified As Boolean
        
        Private manufacturerField As manufacturer
        
        Private manufacturerArticleNoField As String
        
        Private nameField As String
        
        Private noDiscountField As System.Nullable(Of Boolean)
        
        Private noDiscountFieldSpecified As Boolean
        
        Private nonStockItemField As System.Nullable(Of Boolean)
        
        Private nonStockItemFieldSpecified As Boolean
        
        Private nonStockItemDaysField As System.Nullable(Of Integer)
        
        Private nonStockItemDaysFieldSpecified As Boolean
        
        Private price1Field As System.Nullable(Of Decimal)
        
        Private price1FieldSpecified As Boolean
        
        Private price10Field As System.Nullable(Of Decimal)
        
        Private price10FieldSpecified As Boolean
        
        Private price2Field As System.Nullable(Of Decimal)
        
        Private price2FieldSpecified As Boolean
        
        Private price3Field As System.Nullable(Of Decimal)
        
        Private price3FieldSpecified As Boolean
        
        Private price4Field As System.Nullable(Of Decimal)
        
        Private price4FieldSpecified As Boolean
        
        Private price5Field As System.Nullable(Of Decimal)
        
        Private price5FieldSpecified As Boolean
        
        Private price6Field As System.Nullable(Of Decimal)
        
        Private price6FieldSpecified As Boolean
        
        Private price7Field As System.Nullable(Of Decimal)
        
        Private price7FieldSpecified As Boolean
        
        Private price8Field As System.Nullable(Of Decimal)
        
        Private price8FieldSpecified As Boolean
        
        Private price9Field As System.Nullable(Of Decimal)
        
        Private price9FieldSpecified As Boolean
        
        Private productLineField As productLine
        
        Private purchasePriceField As System.Nullable(Of Decimal)
        
        Private purchasePriceFieldSpecified As Boolean
        
        ''' <summary>
        ''' recommendedProduct, salesPrice, stockCcount, stockCount, storePrice, timestamp,
        ''' visibleOnWeb and webstockLimit are plain value types without flags, so each is sent on
        ''' every write and carries its type's default if never set.
        ''' </summary>
        Private recommendedProductField As Boolean
        
        Private salesPriceField As Decimal
        
        Private shippingTypeField As System.Nullable(Of Integer)
        
        Private shippingTypeFieldSpecified As Boolean
        
        Private sizeColorInUseField As Boolean
        
        Private sizeColorsField() As sizeColor
        
        ''' <summary>
        ''' stockCcount and stockCount are two separate fields that serialize to two separate
        ''' elements. Neither setter touches the other, so each must be filled on its own.
        ''' </summary>
        Private stockCcountField As Integer
        
        Private stockCountField As Integer
        
        Private stockDetailsField() As stockDetail
        
        Private storePriceField As Decimal
        
        Private subtitleField As String
        
        Private suggestedPriceField As System.Nullable(Of Decimal)
        
        Private suggestedPriceFieldSpecified As Boolean
        
        Private timestampField As Long
        
        Private unitCodeField As String
        
        Private unitPricingQuantityField As System.Nullable(Of Decimal)
        
        Private unitPricingQuantityFieldSpecified As Boolean
        
        Private unitPricingUnitCodeField As String
        
        ''' <summary>
        ''' vat has no presence flag, unlike alternativeVat, so its element is written every time
        ''' and marked nil when no rate is set.
        ''' </summary>
        Private vatField As System.Nullable(Of Decimal)
        
        Private visibleOnWebField As Boolean
        
        Private volumeField As System.Nullable(Of Decimal)
        
        Private volumeFieldSpecified As Boolean
        
        Private webshippingPriceField As System.Nullable(Of Decimal)
        
        Private webshippingPriceFieldSpecified As Boolean
        
        Private webstockLimitField As Integer
        
        Private weightField As System.Nullable(Of Decimal)
        
        Private weightFieldSpecified As Boolean
        
        Private widthField As System.Nullable(Of Decimal)
        
        Private widthFieldSpecified As Boolean
        
        ''' <summary>
        ''' The thirteen category slots are independent reference fields with no nullable setting,
        ''' so any slot left as Nothing is simply absent from the XML.
        ''' </summary>
        Private articleCategory1Field As articleCategory
        
        Private articleCategory2Field As articleCategory
        
        Private articleCategory3Field As articleCategory
        
        Private articleCategory4Field As articleCategory
        
        Private articleCategory5Field As articleCategory
        
        Private articleCategory6Field As articleCategory
        
        Private articleCategory7Field As articleCategory
        
        Private articleCategory8Field As articleCategory
        
        Private articleCategory9Field As articleCategory
        
        Private articleCategory10Field As articleCategory
        
        Private articleCategory11Field As articleCategory
        
        Private articleCategory12Field As articleCategory
        
        Private articleCategory13Field As articleCategory
        
        ''' <summary>
        ''' The three dietary values are Nullable Integers with their own flags; the numeric codes
        ''' are passed through unchanged and never interpreted here.
        ''' </summary>
        Private allergensField As System.Nullable(Of Integer)
        
        Private allergensFieldSpecified As Boolean
        
        Private dietField As System.Nullable(Of Integer)
        
        Private dietFieldSpecified As Boolean
        
        Private spicinessField As System.Nullable(Of Integer)
        
        Private spicinessFieldSpecified As Boolean
        
        ''' <summary>
        ''' With IsNullable and a Specified partner there are three outcomes. Flag False leaves the
        ''' element out. Flag True with 12.50 writes
        ''' &lt;alternativePrice&gt;12.50&lt;/alternativePrice&gt;, since Decimal keeps its scale.
        ''' Flag True with Nothing writes an empty element marked xsi:nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property alternativePrice() As System.Nullable(Of Decimal)
            Get
                Return Me.alternativePriceField
            End Get
            Set
                Me.alternativePriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. The serializer links it to
        ''' alternativePrice only through the name pattern, so if either name is changed alone, the
        ''' link is lost and the value is then written on every serialization.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property alternativePriceSpecified() As Boolean
            Get
                Return Me.alternativePriceFieldSpecified
            End Get
            Set
                Me.alternativePriceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Assigning a value here leaves alternativePrice2Specified unchanged. A caller that sets
        ''' 30 but forgets the flag sends no alternativePrice2 element at all.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property alternativePrice2() As System.Nullable(Of Decimal)
            Get
                Return Me.alternativePrice2Field
            End Get
            Set
                Me.alternativePrice2Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' When an incoming document contains an alternativePrice2 element, the serializer sets
        ''' this flag to True. A nil element and a missing element both leave the value Nothing, and
        ''' only this flag tells them apart.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property alternativePrice2Specified() As Boolean
            Get
                Return Me.alternativePrice2FieldSpecified
            End Get
            Set
                Me.alternativePrice2FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A VAT figure separate from vat, and unlike vat it is flagged, so it can be left out of
        ''' the XML entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property alternativeVat() As System.Nullable(Of Decimal)
            Get
                Return Me.alternativeVatField
            End Get
            Set
                Me.alternativeVatField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property alternativeVatSpecified() As Boolean
            Get
                Return Me.alternativeVatFieldSpecified
            End Get
            Set
                Me.alternativeVatFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element name is given explicitly and there is no XmlArray wrapper, so the array is
        ''' flattened. Three entries write three sibling alternatives elements in a row, a Nothing
        ''' entry is written as a nil element, and renaming the property leaves the XML name
        ''' unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("alternatives", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property alternatives() As alternative()
            Get
                Return Me.alternativesField
            End Get
            Set
                Me.alternativesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A reference member without IsNullable is left out of the XML when it is Nothing, and a
        ''' missing element on reading leaves it Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleGroup() As articleGroup
            Get
                Return Me.articleGroupField
            End Get
            Set
                Me.articleGroupField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The three group slots are independent of one another; articleGroup2 can be filled while
        ''' articleGroup is Nothing, and only the filled slots produce elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleGroup2() As articleGroup
            Get
                Return Me.articleGroup2Field
            End Get
            Set
                Me.articleGroup2Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same omission rule as the other group slots: Nothing here means no articleGroup3 element
        ''' is written.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleGroup3() As articleGroup
            Get
                Return Me.articleGroup3Field
            End Get
            Set
                Me.articleGroup3Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' On reading, a missing articleId element leaves this at 0, which cannot be told apart
        ''' from an explicit 0 in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleId() As Integer
            Get
                Return Me.articleIdField
            End Get
            Set
                Me.articleIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A string member without IsNullable: Nothing leaves the articleNo element out rather than
        ''' writing it as nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleNo() As String
            Get
                Return Me.articleNoField
            End Get
            Set
                Me.articleNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written on every serialization, with no flag. The integer status code is passed through
        ''' as it stands.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleStatus() As Integer
            Get
                Return Me.articleStatusField
            End Get
            Set
                Me.articleStatusField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Because the type is a plain Integer, a non-zero value stored here is still never sent
        ''' while articleWebActionSpecified is False.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleWebAction() As Integer
            Get
                Return Me.articleWebActionField
            End Get
            Set
                Me.articleWebActionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reading an articleWebAction element sets this to True. An absent element leaves it False
        ''' and the value at 0.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property articleWebActionSpecified() As Boolean
            Get
                Return Me.articleWebActionFieldSpecified
            End Get
            Set
                Me.articleWebActionFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Boolean with a flag, which gives the service three states. Flag False sends
        ''' nothing, flag True with False sends an explicit false, and flag True with True sends
        ''' true.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property autoOpenAlternatives() As Boolean
            Get
                Return Me.autoOpenAlternativesField
            End Get
            Set
                Me.autoOpenAlternativesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for any autoOpenAlternatives value, False included, to reach the service.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property autoOpenAlternativesSpecified() As Boolean
            Get
                Return Me.autoOpenAlternativesFieldSpecified
            End Get
            Set
                Me.autoOpenAlternativesFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' There is no Specified partner, so this element is always written: true or false as text,
        ''' or a nil element when Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property confirmedDelivery() As System.Nullable(Of Boolean)
            Get
                Return Me.confirmedDeliveryField
            End Get
            Set
                Me.confirmedDeliveryField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flagged like the other optional prices; the value is sent only when costPriceSpecified
        ''' is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property costPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.costPriceField
            End Get
            Set
                Me.costPriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' On reading, True means a costPrice element was present, whether it held a number or was
        ''' nil.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property costPriceSpecified() As Boolean
            Get
                Return Me.costPriceFieldSpecified
            End Get
            Set
                Me.costPriceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain string without IsNullable: Nothing omits the description element, and any other
        ''' text is written as the element's content, escaped by the XML writer.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' discount, discountFrom and discountTo each carry their own flag. Sending a full discount
        ''' window needs all three flags set, and setting one flag never sets the others.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property discount() As System.Nullable(Of Decimal)
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Guards only the discount amount; it has no effect on whether the From and To values are
        ''' written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discountSpecified() As Boolean
            Get
                Return Me.discountFieldSpecified
            End Get
            Set
                Me.discountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Long values are written as plain integer text, so 1500 becomes
        ''' &lt;discountFrom&gt;1500&lt;/discountFrom&gt;. No conversion or range check happens
        ''' here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property discountFrom() As System.Nullable(Of Long)
            Get
                Return Me.discountFromField
            End Get
            Set
                Me.discountFromField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for discountFrom to be written. With True and a Nothing value, a nil
        ''' discountFrom element goes out.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discountFromSpecified() As Boolean
            Get
                Return Me.discountFromFieldSpecified
            End Get
            Set
                Me.discountFromFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The class does not compare discountTo with discountFrom, so any pair of values is sent
        ''' just as assigned.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property discountTo() As System.Nullable(Of Long)
            Get
                Return Me.discountToField
            End Get
            Set
                Me.discountToField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set by the serializer when a discountTo element is read, and required by the caller
        ''' before one is written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discountToSpecified() As Boolean
            Get
                Return Me.discountToFieldSpecified
            End Get
            Set
                Me.discountToFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like alternatives, the EAN strings are flattened into repeated eans elements with no
        ''' wrapper. A Nothing string inside the array is written as a nil element, and an empty or
        ''' Nothing array writes none.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("eans", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property eans() As String()
            Get
                Return Me.eansField
            End Get
            Set
                Me.eansField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flagged Nullable Integer: the amount is written only while
        ''' expectedDeliveryAmountSpecified is True, and it is nil if Nothing at that point.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property expectedDeliveryAmount() As System.Nullable(Of Integer)
            Get
                Return Me.expectedDeliveryAmountField
            End Get
            Set
                Me.expectedDeliveryAmountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Independent of expectedDeliveryDateSpecified, so an amount can be sent without a date,
        ''' or a date without an amount.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property expectedDeliveryAmountSpecified() As Boolean
            Get
                Return Me.expectedDeliveryAmountFieldSpecified
            End Get
            Set
                Me.expectedDeliveryAmountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' No DataType is given, so the Date is written in the xs:dateTime form, with the time part
        ''' included, rather than as a bare date.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property expectedDeliveryDate() As System.Nullable(Of Date)
            Get
                Return Me.expectedDeliveryDateField
            End Get
            Set
                Me.expectedDeliveryDateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for the date to be written; reading a date element sets it to True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property expectedDeliveryDateSpecified() As Boolean
            Get
                Return Me.expectedDeliveryDateFieldSpecified
            End Get
            Set
                Me.expectedDeliveryDateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The two external group ids are independent flagged Nullable Integers, and each needs its
        ''' own flag.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property externalGroupId() As System.Nullable(Of Integer)
            Get
                Return Me.externalGroupIdField
            End Get
            Set
                Me.externalGroupIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Left False, it keeps externalGroupId out of the XML even when a value is stored.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalGroupIdSpecified() As Boolean
            Get
                Return Me.externalGroupIdFieldSpecified
            End Get
            Set
                Me.externalGroupIdFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Holds a second, separate external group id; setting it does not require externalGroupId.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property externalGroupId2() As System.Nullable(Of Integer)
            Get
                Return Me.externalGroupId2Field
            End Get
            Set
                Me.externalGroupId2Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set by the serializer when an externalGroupId2 element is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalGroupId2Specified() As Boolean
            Get
                Return Me.externalGroupId2FieldSpecified
            End Get
            Set
                Me.externalGroupId2FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain string member: Nothing omits the element, and the text is sent as it stands with
        ''' no format check.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property externalLink() As String
            Get
                Return Me.externalLinkField
            End Get
            Set
                Me.externalLinkField = value
            End Set
        End Property
        
        ''' <summary>
        ''' height, length, width, weight and volume are each a flagged Nullable Decimal. The class
        ''' keeps no relation between them and does no unit conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property height() As System.Nullable(Of Decimal)
            Get
                Return Me.heightField
            End Get
            Set
                Me.heightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for height to be written, and is set by the serializer when height is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property heightSpecified() As Boolean
            Get
                Return Me.heightFieldSpecified
            End Get
            Set
                Me.heightFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Boolean, so it can be absent, nil, true or false in the XML,
        ''' depending on the flag and the value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property hideWhenOutOfStock() As System.Nullable(Of Boolean)
            Get
                Return Me.hideWhenOutOfStockField
            End Get
            Set
                Me.hideWhenOutOfStockField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Reading hideWhenOutOfStock sets this True even when the element is nil.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property hideWhenOutOfStockSpecified() As Boolean
            Get
                Return Me.hideWhenOutOfStockFieldSpecified
            End Get
            Set
                Me.hideWhenOutOfStockFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The three info strings are independent free-text members; Nothing omits the matching
        ''' element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property info1() As String
            Get
                Return Me.info1Field
            End Get
            Set
                Me.info1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property info2() As String
            Get
                Return Me.info2Field
            End Get
            Set
                Me.info2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property info3() As String
            Get
                Return Me.info3Field
            End Get
            Set
                Me.info3Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' length has its own flag, separate from height and width, so the dimensions can be sent
        ''' one at a time.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property length() As System.Nullable(Of Decimal)
            Get
                Return Me.lengthField
            End Get
            Set
                Me.lengthField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for length to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lengthSpecified() As Boolean
            Get
                Return Me.lengthFieldSpecified
            End Get
            Set
                Me.lengthFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A reference member without IsNullable, so a Nothing manufacturer is simply absent from
        ''' the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property manufacturer() As manufacturer
            Get
                Return Me.manufacturerField
            End Get
            Set
                Me.manufacturerField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing omits this element. Its value is independent of articleNo.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property manufacturerArticleNo() As String
            Get
                Return Me.manufacturerArticleNoField
            End Get
            Set
                Me.manufacturerArticleNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain string: Nothing omits the name element on writing, and a missing element leaves
        ''' it Nothing on reading.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Boolean. Nothing in this class links it to the discount members, so
        ''' both can be sent together.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property noDiscount() As System.Nullable(Of Boolean)
            Get
                Return Me.noDiscountField
            End Get
            Set
                Me.noDiscountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for noDiscount to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property noDiscountSpecified() As Boolean
            Get
                Return Me.noDiscountFieldSpecified
            End Get
            Set
                Me.noDiscountFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' nonStockItem and nonStockItemDays have separate flags, so the day count can be sent with
        ''' or without the Boolean.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property nonStockItem() As System.Nullable(Of Boolean)
            Get
                Return Me.nonStockItemField
            End Get
            Set
                Me.nonStockItemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set by the serializer whenever a nonStockItem element is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property nonStockItemSpecified() As Boolean
            Get
                Return Me.nonStockItemFieldSpecified
            End Get
            Set
                Me.nonStockItemFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Integer; the number of days is sent as plain integer text with no
        ''' range check.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property nonStockItemDays() As System.Nullable(Of Integer)
            Get
                Return Me.nonStockItemDaysField
            End Get
            Set
                Me.nonStockItemDaysField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for nonStockItemDays to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property nonStockItemDaysSpecified() As Boolean
            Get
                Return Me.nonStockItemDaysFieldSpecified
            End Get
            Set
                Me.nonStockItemDaysFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The ten numbered prices are independent flagged Nullable Decimals. Setting price1 to
        ''' 49.90 with price1Specified True writes &lt;price1&gt;49.90&lt;/price1&gt;, and no other
        ''' price is affected.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price1() As System.Nullable(Of Decimal)
            Get
                Return Me.price1Field
            End Get
            Set
                Me.price1Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Left False, this keeps price1 out of the XML even when a value is stored.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price1Specified() As Boolean
            Get
                Return Me.price1FieldSpecified
            End Get
            Set
                Me.price1FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' price10 is declared between price1 and price2, and XmlSerializer normally writes
        ''' elements in the order members are declared, so moving this property can change the
        ''' element order sent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price10() As System.Nullable(Of Decimal)
            Get
                Return Me.price10Field
            End Get
            Set
                Me.price10Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price10 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price10Specified() As Boolean
            Get
                Return Me.price10FieldSpecified
            End Get
            Set
                Me.price10FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same pattern as price1: the value is written only while price2Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price2() As System.Nullable(Of Decimal)
            Get
                Return Me.price2Field
            End Get
            Set
                Me.price2Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set by the serializer when a price2 element is read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price2Specified() As Boolean
            Get
                Return Me.price2FieldSpecified
            End Get
            Set
                Me.price2FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price3Specified is True, and is nil if it is Nothing at
        ''' that point.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price3() As System.Nullable(Of Decimal)
            Get
                Return Me.price3Field
            End Get
            Set
                Me.price3Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price3 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price3Specified() As Boolean
            Get
                Return Me.price3FieldSpecified
            End Get
            Set
                Me.price3FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price4Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price4() As System.Nullable(Of Decimal)
            Get
                Return Me.price4Field
            End Get
            Set
                Me.price4Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price4 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price4Specified() As Boolean
            Get
                Return Me.price4FieldSpecified
            End Get
            Set
                Me.price4FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price5Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price5() As System.Nullable(Of Decimal)
            Get
                Return Me.price5Field
            End Get
            Set
                Me.price5Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price5 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price5Specified() As Boolean
            Get
                Return Me.price5FieldSpecified
            End Get
            Set
                Me.price5FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price6Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price6() As System.Nullable(Of Decimal)
            Get
                Return Me.price6Field
            End Get
            Set
                Me.price6Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price6 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price6Specified() As Boolean
            Get
                Return Me.price6FieldSpecified
            End Get
            Set
                Me.price6FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price7Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price7() As System.Nullable(Of Decimal)
            Get
                Return Me.price7Field
            End Get
            Set
                Me.price7Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price7 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price7Specified() As Boolean
            Get
                Return Me.price7FieldSpecified
            End Get
            Set
                Me.price7FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price8Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price8() As System.Nullable(Of Decimal)
            Get
                Return Me.price8Field
            End Get
            Set
                Me.price8Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price8 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price8Specified() As Boolean
            Get
                Return Me.price8FieldSpecified
            End Get
            Set
                Me.price8FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is written only while price9Specified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property price9() As System.Nullable(Of Decimal)
            Get
                Return Me.price9Field
            End Get
            Set
                Me.price9Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for price9 to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price9Specified() As Boolean
            Get
                Return Me.price9FieldSpecified
            End Get
            Set
                Me.price9FieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike the group and manufacturer members, this reference member has IsNullable set and
        ''' no flag. A Nothing productLine is therefore written as a nil element instead of being
        ''' left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property productLine() As productLine
            Get
                Return Me.productLineField
            End Get
            Set
                Me.productLineField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flagged Nullable Decimal, held apart from costPrice; neither value is derived from the
        ''' other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property purchasePrice() As System.Nullable(Of Decimal)
            Get
                Return Me.purchasePriceField
            End Get
            Set
                Me.purchasePriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for purchasePrice to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property purchasePriceSpecified() As Boolean
            Get
                Return Me.purchasePriceFieldSpecified
            End Get
            Set
                Me.purchasePriceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Boolean with no flag, so an explicit true or false is written every time, false
        ''' when never set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property recommendedProduct() As Boolean
            Get
                Return Me.recommendedProductField
            End Get
            Set
                Me.recommendedProductField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Decimal with no flag, so it goes out on every write, as 0 when never set. Any
        ''' record built only to change other values still carries a salesPrice element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property salesPrice() As Decimal
            Get
                Return Me.salesPriceField
            End Get
            Set
                Me.salesPriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flagged Nullable Integer. The shipping type code is passed through as it stands.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property shippingType() As System.Nullable(Of Integer)
            Get
                Return Me.shippingTypeField
            End Get
            Set
                Me.shippingTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for shippingType to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property shippingTypeSpecified() As Boolean
            Get
                Return Me.shippingTypeFieldSpecified
            End Get
            Set
                Me.shippingTypeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written every time. Its setter does not look at sizeColors, so the Boolean and the array
        ''' can disagree unless the caller keeps them in step.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property sizeColorInUse() As Boolean
            Get
                Return Me.sizeColorInUseField
            End Get
            Set
                Me.sizeColorInUseField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flattened like the other arrays: each entry is a sibling sizeColors element, Nothing
        ''' entries are written as nil, and a Nothing array writes none.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("sizeColors", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property sizeColors() As sizeColor()
            Get
                Return Me.sizeColorsField
            End Get
            Set
                Me.sizeColorsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written on every serialization, 0 when never set, and separate from stockCount.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property stockCcount() As Integer
            Get
                Return Me.stockCcountField
            End Get
            Set
                Me.stockCcountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written on every serialization; a missing element on reading leaves it at 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property stockCount() As Integer
            Get
                Return Me.stockCountField
            End Get
            Set
                Me.stockCountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flattened into repeated stockDetails elements. The class never checks this array against
        ''' stockCount or stockCcount.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("stockDetails", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property stockDetails() As stockDetail()
            Get
                Return Me.stockDetailsField
            End Get
            Set
                Me.stockDetailsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Decimal with no flag, written on every serialization, 0 when never set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property storePrice() As Decimal
            Get
                Return Me.storePriceField
            End Get
            Set
                Me.storePriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing omits the subtitle element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property subtitle() As String
            Get
                Return Me.subtitleField
            End Get
            Set
                Me.subtitleField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Decimal, independent of salesPrice and the numbered prices.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property suggestedPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.suggestedPriceField
            End Get
            Set
                Me.suggestedPriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for suggestedPrice to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property suggestedPriceSpecified() As Boolean
            Get
                Return Me.suggestedPriceFieldSpecified
            End Get
            Set
                Me.suggestedPriceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Long with no flag, written as integer text every time, 0 when never set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property timestamp() As Long
            Get
                Return Me.timestampField
            End Get
            Set
                Me.timestampField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A string with IsNullable set, so Nothing is written as a nil unitCode element instead of
        ''' being left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property unitCode() As String
            Get
                Return Me.unitCodeField
            End Get
            Set
                Me.unitCodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' unitPricingQuantity is flagged, while unitPricingUnitCode below is not, so the code can
        ''' be sent without the quantity.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property unitPricingQuantity() As System.Nullable(Of Decimal)
            Get
                Return Me.unitPricingQuantityField
            End Get
            Set
                Me.unitPricingQuantityField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for unitPricingQuantity to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property unitPricingQuantitySpecified() As Boolean
            Get
                Return Me.unitPricingQuantityFieldSpecified
            End Get
            Set
                Me.unitPricingQuantityFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like unitCode, a Nothing value here is written as a nil element on every serialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property unitPricingUnitCode() As String
            Get
                Return Me.unitPricingUnitCodeField
            End Get
            Set
                Me.unitPricingUnitCodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Specified partner, every written record carries a vat element. It holds the rate
        ''' when set, or nil when the value is Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property vat() As System.Nullable(Of Decimal)
            Get
                Return Me.vatField
            End Get
            Set
                Me.vatField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Boolean written every time, so a record that never sets it explicitly sends
        ''' false.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property visibleOnWeb() As Boolean
            Get
                Return Me.visibleOnWebField
            End Get
            Set
                Me.visibleOnWebField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Decimal. The class does not derive it from length, width and height.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property volume() As System.Nullable(Of Decimal)
            Get
                Return Me.volumeField
            End Get
            Set
                Me.volumeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for volume to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property volumeSpecified() As Boolean
            Get
                Return Me.volumeFieldSpecified
            End Get
            Set
                Me.volumeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Decimal, unrelated in this class to shippingType.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property webshippingPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.webshippingPriceField
            End Get
            Set
                Me.webshippingPriceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for webshippingPrice to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webshippingPriceSpecified() As Boolean
            Get
                Return Me.webshippingPriceFieldSpecified
            End Get
            Set
                Me.webshippingPriceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A plain Integer with no flag, sent every time, 0 when never set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webstockLimit() As Integer
            Get
                Return Me.webstockLimitField
            End Get
            Set
                Me.webstockLimitField = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Decimal, passed through as it stands with no unit conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property weight() As System.Nullable(Of Decimal)
            Get
                Return Me.weightField
            End Get
            Set
                Me.weightField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for weight to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property weightSpecified() As Boolean
            Get
                Return Me.weightFieldSpecified
            End Get
            Set
                Me.weightFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Decimal, independent of the other dimensions.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property width() As System.Nullable(Of Decimal)
            Get
                Return Me.widthField
            End Get
            Set
                Me.widthField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for width to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property widthSpecified() As Boolean
            Get
                Return Me.widthFieldSpecified
            End Get
            Set
                Me.widthFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The category slots are independent and need not be filled in order. A Nothing slot
        ''' writes no element, so sending only articleCategory5 is valid for this class.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory1() As articleCategory
            Get
                Return Me.articleCategory1Field
            End Get
            Set
                Me.articleCategory1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory2() As articleCategory
            Get
                Return Me.articleCategory2Field
            End Get
            Set
                Me.articleCategory2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory3() As articleCategory
            Get
                Return Me.articleCategory3Field
            End Get
            Set
                Me.articleCategory3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory4() As articleCategory
            Get
                Return Me.articleCategory4Field
            End Get
            Set
                Me.articleCategory4Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory5() As articleCategory
            Get
                Return Me.articleCategory5Field
            End Get
            Set
                Me.articleCategory5Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory6() As articleCategory
            Get
                Return Me.articleCategory6Field
            End Get
            Set
                Me.articleCategory6Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory7() As articleCategory
            Get
                Return Me.articleCategory7Field
            End Get
            Set
                Me.articleCategory7Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory8() As articleCategory
            Get
                Return Me.articleCategory8Field
            End Get
            Set
                Me.articleCategory8Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory9() As articleCategory
            Get
                Return Me.articleCategory9Field
            End Get
            Set
                Me.articleCategory9Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory10() As articleCategory
            Get
                Return Me.articleCategory10Field
            End Get
            Set
                Me.articleCategory10Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory11() As articleCategory
            Get
                Return Me.articleCategory11Field
            End Get
            Set
                Me.articleCategory11Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory12() As articleCategory
            Get
                Return Me.articleCategory12Field
            End Get
            Set
                Me.articleCategory12Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' The last of the thirteen slots. Each slot is its own element, so there is no array to
        ''' grow, and every slot is a separate property.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleCategory13() As articleCategory
            Get
                Return Me.articleCategory13Field
            End Get
            Set
                Me.articleCategory13Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Integer; the allergen code is passed through as it stands.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property allergens() As System.Nullable(Of Integer)
            Get
                Return Me.allergensField
            End Get
            Set
                Me.allergensField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for allergens to be written; it is set True when an allergens element is
        ''' read.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property allergensSpecified() As Boolean
            Get
                Return Me.allergensFieldSpecified
            End Get
            Set
                Me.allergensFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Integer, independent of allergens and spiciness.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property diet() As System.Nullable(Of Integer)
            Get
                Return Me.dietField
            End Get
            Set
                Me.dietField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for diet to be written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property dietSpecified() As Boolean
            Get
                Return Me.dietFieldSpecified
            End Get
            Set
                Me.dietFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A flagged Nullable Integer; the number is sent as it stands.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property spiciness() As System.Nullable(Of Integer)
            Get
                Return Me.spicinessField
            End Get
            Set
                Me.spicinessField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Must be True for spiciness to be written. Like every flag here, it is set by the
        ''' serializer on reading and never by the value setter.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property spicinessSpecified() As Boolean
            Get
                Return Me.spicinessFieldSpecified
            End Get
            Set
                Me.spicinessFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
