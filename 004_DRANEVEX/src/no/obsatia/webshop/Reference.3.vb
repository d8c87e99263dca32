' Holds one article record that is exchanged with the webshop web service as XML, with
' XmlSerializer mapping each public property to a child element of the article element. Most
' optional values come with a hidden Boolean flag named after the property plus Specified. The
' serializer writes such a value only when its flag is True, and it sets the flag itself when it
' reads the element, so a caller building a request must set both. Nullable values marked
' IsNullable can also go out as an explicit nil, which gives three states: absent, nil, or a
' value. Value-typed properties with no flag are always written and default to zero or False, and
' every accessor only stores or returns its backing field, with no checks or side effects.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.obsatia.webshop

    ''' <summary>
    ''' Serializable lets runtime formatters copy the private fields directly, while XmlSerializer
    ''' works only through the public properties below. The XmlType namespace applies to the article
    ''' type itself; because every property uses Unqualified form, the child elements carry no
    ''' namespace. DebuggerStepThrough makes the debugger step over the trivial accessor bodies, and
    ''' the designer category keeps the class opening as code.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class article

        ''' <summary>
        ''' Nullable backing store that is Nothing until a value is assigned or read from XML.
        ''' Nothing alone does not keep the element out of a message; the Specified flag beside it
        ''' decides that.
        ''' </summary>
        Private alternativePriceField As System.Nullable(Of Decimal)

        ''' <summary>
        ''' Each Boolean field ending in FieldSpecified pairs with the field just above it and
        ''' starts False. An article built in code therefore sends none of its flagged optional
        ''' elements until the caller sets each flag.
        ''' </summary>
        Private alternativePriceFieldSpecified As Boolean

        Private alternativePrice2Field As System.Nullable(Of Decimal)

        Private alternativePrice2FieldSpecified As Boolean

        Private alternativeVatField As System.Nullable(Of Decimal)

        Private alternativeVatFieldSpecified As Boolean

        ''' <summary>
        ''' Array stores such as this one are handed out and replaced by reference through their
        ''' properties, so changing an item of a returned array also changes this article's data.
        ''' </summary>
        Private alternativesField() As alternative

        ''' <summary>
        ''' Three separate group references that are serialized independently of each other; any of
        ''' them may be Nothing.
        ''' </summary>
        Private articleGroupField As articleGroup

        Private articleGroup2Field As articleGroup

        Private articleGroup3Field As articleGroup

        ''' <summary>
        ''' Neither nullable nor flagged, so this Integer is always written. A new article sends 0
        ''' unless it is assigned, and a reply that lacks the element also leaves 0.
        ''' </summary>
        Private articleIdField As Integer

        Private articleNoField As String

        Private articleStatusField As Integer

        ''' <summary>
        ''' A plain Integer paired with a flag, so only articleWebActionFieldSpecified can tell an
        ''' absent value apart from a real 0.
        ''' </summary>
        Private articleWebActionField As Integer

        Private articleWebActionFieldSpecified As Boolean

        Private autoOpenAlternativesField As Boolean

        Private autoOpenAlternativesFieldSpecified As Boolean

        ''' <summary>
        ''' Nullable but with no flag, so the element is always written and Nothing goes out as an
        ''' explicit nil element rather than being left out.
        ''' </summary>
        Private confirmedDeliveryField As System.Nullable(Of Boolean)

        Private costPriceField As System.Nullable(Of Decimal)

        Private costPriceFieldSpecified As Boolean

        Private descriptionField As String

        Private discountField As System.Nullable(Of Decimal)

        Private discountFieldSpecified As Boolean

        ''' <summary>
        ''' The two Long discount bounds each have their own flag and are sent or skipped
        ''' independently of each other and of discountField.
        ''' </summary>
        Private discountFromField As System.Nullable(Of Long)

        Private discountFromFieldSpecified As Boolean

        Private discountToField As System.Nullable(Of Long)

        Private discountToFieldSpecified As Boolean

        ''' <summary>
        ''' Backs the repeated eans elements; with no flag, whether any are written depends only on
        ''' the array itself.
        ''' </summary>
        Private eansField() As String

        Private expectedDeliveryAmountField As System.Nullable(Of Integer)

        Private expectedDeliveryAmountFieldSpecified As Boolean

        ''' <summary>
        ''' Holds a Date, which the serializer writes in xs:dateTime form when its flag is set.
        ''' </summary>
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

        ''' <summary>
        ''' Plain String fields like this one have no flag; when Nothing, the element is simply left
        ''' out.
        ''' </summary>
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

        ''' <summary>
        ''' Reference field whose property is marked IsNullable, so a Nothing value here is sent as
        ''' nil rather than omitted.
        ''' </summary>
        Private productLineField As productLine

        Private purchasePriceField As System.Nullable(Of Decimal)

        Private purchasePriceFieldSpecified As Boolean

        ''' <summary>
        ''' Here and in the other plain value fields below, such as salesPriceField and
        ''' timestampField, nothing marks a value as unset, so default values of False or 0 are sent
        ''' as real values.
        ''' </summary>
        Private recommendedProductField As Boolean

        Private salesPriceField As Decimal

        Private shippingTypeField As System.Nullable(Of Integer)

        Private shippingTypeFieldSpecified As Boolean

        Private sizeColorInUseField As Boolean

        Private sizeColorsField() As sizeColor

        ''' <summary>
        ''' stockCcountField and stockCountField are separate fields that back separate elements
        ''' named after their properties; a value set on one never shows up in the other.
        ''' </summary>
        Private stockCcountField As Integer

        Private stockCountField As Integer

        Private stockDetailsField() As stockDetail

        Private storePriceField As Decimal

        Private subtitleField As String

        Private suggestedPriceField As System.Nullable(Of Decimal)

        Private suggestedPriceFieldSpecified As Boolean

        ''' <summary>
        ''' A Long with no flag, so it is always sent and is 0 when never assigned.
        ''' </summary>
        Private timestampField As Long

        Private unitCodeField As String

        Private unitPricingQuantityField As System.Nullable(Of Decimal)

        Private unitPricingQuantityFieldSpecified As Boolean

        Private unitPricingUnitCodeField As String

        ''' <summary>
        ''' Like confirmedDeliveryField, a nullable value with no flag, so vat is always sent and
        ''' Nothing becomes a nil element.
        ''' </summary>
        Private vatField As System.Nullable(Of Decimal)

        Private visibleOnWebField As Boolean

        Private volumeField As System.Nullable(Of Decimal)

        Private volumeFieldSpecified As Boolean

        Private webshippingPriceField As System.Nullable(Of Decimal)

        Private webshippingPriceFieldSpecified As Boolean

        ''' <summary>
        ''' A plain Integer that is always sent; unlike most numbers in this class, it cannot be
        ''' Nothing.
        ''' </summary>
        Private webstockLimitField As Integer

        Private weightField As System.Nullable(Of Decimal)

        Private weightFieldSpecified As Boolean

        Private widthField As System.Nullable(Of Decimal)

        Private widthFieldSpecified As Boolean

        ''' <summary>
        ''' The three states, traced: with alternativePriceSpecified False nothing is written,
        ''' whatever the value. With the flag True and the value 149.50 the element holds 149.50.
        ''' With the flag True and the value Nothing, IsNullable makes the serializer write the
        ''' element with xsi:nil set to true.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property alternativePrice() As System.Nullable(Of Decimal)
            Get
                Return Me.alternativePriceField
            End Get
            Set
                ' Storing a value does not touch alternativePriceSpecified, so a caller that
                ' assigns only this property still sends no element.
                Me.alternativePriceField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML, and the serializer still finds it by its
        ''' name, the property name plus Specified. On writing it decides whether alternativePrice
        ''' appears at all. On reading it is set True when the element is present, even as nil, and
        ''' stays False when the element is absent.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property alternativePriceSpecified() As Boolean
            Get
                ' After a read, Nothing in alternativePrice together with True here means the
                ' element arrived as nil, while Nothing with False means it was missing.
                Return Me.alternativePriceFieldSpecified
            End Get
            Set
                Me.alternativePriceFieldSpecified = value
            End Set
        End Property

        ''' <summary>
        ''' Same optional pattern as alternativePrice, but with its own flag; setting one flag
        ''' leaves the other price unsent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property alternativePrice2() As System.Nullable(Of Decimal)
            Get
                Return Me.alternativePrice2Field
            End Get
            Set
                Me.alternativePrice2Field = value
            End Set
        End Property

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
        ''' Optional decimal with the same three states; for example, the flag True and the value 25
        ''' give an element containing 25.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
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
        ''' Naming the element here without XmlArray makes the serializer flatten the array. Three
        ''' items become three sibling alternatives elements directly inside article, with no
        ''' wrapping element, and reading gathers such siblings back into one array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("alternatives", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property alternatives() As alternative()
            Get
                Return Me.alternativesField
            End Get
            Set
                Me.alternativesField = value
            End Set
        End Property

        ''' <summary>
        ''' A reference with no IsNullable: when it is Nothing, the articleGroup element is left out
        ''' instead of written as nil, so no Specified flag is needed.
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

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property articleGroup2() As articleGroup
            Get
                Return Me.articleGroup2Field
            End Get
            Set
                Me.articleGroup2Field = value
            End Set
        End Property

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
        ''' Always written, because Integer has no unset state; an article that was never given an
        ''' id sends 0.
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
        ''' Always written; the status number passes through unchecked in both directions.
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
        ''' Sent only when articleWebActionSpecified is True. For example, the value 2 with the flag
        ''' False sends nothing, and a received article without the element reads back 0 with the
        ''' flag False.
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
        ''' Boolean with a flag: False with the flag True is written as false, while False with the
        ''' flag False writes nothing, so the flag is the only way to send an explicit false.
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
        ''' Always emitted: True or False is written as such and Nothing as a nil element. On
        ''' reading, a nil element and a missing one both leave Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property confirmedDelivery() As System.Nullable(Of Boolean)
            Get
                Return Me.confirmedDeliveryField
            End Get
            Set
                Me.confirmedDeliveryField = value
            End Set
        End Property

        ''' <summary>
        ''' Optional decimal; both costPrice and costPriceSpecified must be set for it to be sent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property costPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.costPriceField
            End Get
            Set
                Me.costPriceField = value
            End Set
        End Property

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
        ''' Plain String without IsNullable: Nothing leaves the element out rather than writing nil.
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
        ''' discount, discountFrom and discountTo each carry their own flag. A caller sending a
        ''' discount of 10 with both bounds must therefore set three values and three flags; leaving
        ''' discountToSpecified False sends the discount and its start but no end.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property discount() As System.Nullable(Of Decimal)
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property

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
        ''' A Long rather than a decimal, written only when discountFromSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property discountFrom() As System.Nullable(Of Long)
            Get
                Return Me.discountFromField
            End Get
            Set
                Me.discountFromField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property discountFromSpecified() As Boolean
            Get
                Return Me.discountFromFieldSpecified
            End Get
            Set
                Me.discountFromFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property discountTo() As System.Nullable(Of Long)
            Get
                Return Me.discountToField
            End Get
            Set
                Me.discountToField = value
            End Set
        End Property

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
        ''' Flattened like alternatives: each string becomes its own eans element under article, in
        ''' array order, and no flag is involved.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("eans", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property eans() As String()
            Get
                Return Me.eansField
            End Get
            Set
                Me.eansField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property expectedDeliveryAmount() As System.Nullable(Of Integer)
            Get
                Return Me.expectedDeliveryAmountField
            End Get
            Set
                Me.expectedDeliveryAmountField = value
            End Set
        End Property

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
        ''' Written in xs:dateTime form when expectedDeliveryDateSpecified is True; reading the
        ''' element fills both this value and the flag.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property expectedDeliveryDate() As System.Nullable(Of Date)
            Get
                Return Me.expectedDeliveryDateField
            End Get
            Set
                Me.expectedDeliveryDateField = value
            End Set
        End Property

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
        ''' externalGroupId and externalGroupId2 are independent optional ids, each with its own
        ''' flag; setting the first implies nothing about the second.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property externalGroupId() As System.Nullable(Of Integer)
            Get
                Return Me.externalGroupIdField
            End Get
            Set
                Me.externalGroupIdField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalGroupIdSpecified() As Boolean
            Get
                Return Me.externalGroupIdFieldSpecified
            End Get
            Set
                Me.externalGroupIdFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property externalGroupId2() As System.Nullable(Of Integer)
            Get
                Return Me.externalGroupId2Field
            End Get
            Set
                Me.externalGroupId2Field = value
            End Set
        End Property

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
        ''' String without IsNullable, so Nothing omits the externalLink element rather than writing
        ''' nil.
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
        ''' height, length, volume, weight and width follow one pattern: a nullable decimal marked
        ''' IsNullable, plus a flag that decides whether the element is written at all.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property height() As System.Nullable(Of Decimal)
            Get
                Return Me.heightField
            End Get
            Set
                Me.heightField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property heightSpecified() As Boolean
            Get
                Return Me.heightFieldSpecified
            End Get
            Set
                Me.heightFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property hideWhenOutOfStock() As System.Nullable(Of Boolean)
            Get
                Return Me.hideWhenOutOfStockField
            End Get
            Set
                Me.hideWhenOutOfStockField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property hideWhenOutOfStockSpecified() As Boolean
            Get
                Return Me.hideWhenOutOfStockFieldSpecified
            End Get
            Set
                Me.hideWhenOutOfStockFieldSpecified = value
            End Set
        End Property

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

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property length() As System.Nullable(Of Decimal)
            Get
                Return Me.lengthField
            End Get
            Set
                Me.lengthField = value
            End Set
        End Property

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
        ''' A reference without IsNullable, so Nothing omits the manufacturer element.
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

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property manufacturerArticleNo() As String
            Get
                Return Me.manufacturerArticleNoField
            End Get
            Set
                Me.manufacturerArticleNoField = value
            End Set
        End Property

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
        ''' Nullable Boolean with a flag: sending an explicit false needs noDiscount set to False
        ''' and noDiscountSpecified set to True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property noDiscount() As System.Nullable(Of Boolean)
            Get
                Return Me.noDiscountField
            End Get
            Set
                Me.noDiscountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property noDiscountSpecified() As Boolean
            Get
                Return Me.noDiscountFieldSpecified
            End Get
            Set
                Me.noDiscountFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property nonStockItem() As System.Nullable(Of Boolean)
            Get
                Return Me.nonStockItemField
            End Get
            Set
                Me.nonStockItemField = value
            End Set
        End Property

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
        ''' Optional Integer that is independent of nonStockItem; either can be sent without the
        ''' other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property nonStockItemDays() As System.Nullable(Of Integer)
            Get
                Return Me.nonStockItemDaysField
            End Get
            Set
                Me.nonStockItemDaysField = value
            End Set
        End Property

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
        ''' price1 through price10 are ten independent optional decimals, each sent only when its
        ''' own flag is set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price1() As System.Nullable(Of Decimal)
            Get
                Return Me.price1Field
            End Get
            Set
                Me.price1Field = value
            End Set
        End Property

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
        ''' price10 sits between price1 and price2 because the properties are in alphabetical order.
        ''' The serializer writes elements in declared order, so moving this property changes where
        ''' its element appears in the message.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price10() As System.Nullable(Of Decimal)
            Get
                Return Me.price10Field
            End Get
            Set
                Me.price10Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price10Specified() As Boolean
            Get
                Return Me.price10FieldSpecified
            End Get
            Set
                Me.price10FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price2() As System.Nullable(Of Decimal)
            Get
                Return Me.price2Field
            End Get
            Set
                Me.price2Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price2Specified() As Boolean
            Get
                Return Me.price2FieldSpecified
            End Get
            Set
                Me.price2FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price3() As System.Nullable(Of Decimal)
            Get
                Return Me.price3Field
            End Get
            Set
                Me.price3Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price3Specified() As Boolean
            Get
                Return Me.price3FieldSpecified
            End Get
            Set
                Me.price3FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price4() As System.Nullable(Of Decimal)
            Get
                Return Me.price4Field
            End Get
            Set
                Me.price4Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price4Specified() As Boolean
            Get
                Return Me.price4FieldSpecified
            End Get
            Set
                Me.price4FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price5() As System.Nullable(Of Decimal)
            Get
                Return Me.price5Field
            End Get
            Set
                Me.price5Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price5Specified() As Boolean
            Get
                Return Me.price5FieldSpecified
            End Get
            Set
                Me.price5FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price6() As System.Nullable(Of Decimal)
            Get
                Return Me.price6Field
            End Get
            Set
                Me.price6Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price6Specified() As Boolean
            Get
                Return Me.price6FieldSpecified
            End Get
            Set
                Me.price6FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price7() As System.Nullable(Of Decimal)
            Get
                Return Me.price7Field
            End Get
            Set
                Me.price7Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price7Specified() As Boolean
            Get
                Return Me.price7FieldSpecified
            End Get
            Set
                Me.price7FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price8() As System.Nullable(Of Decimal)
            Get
                Return Me.price8Field
            End Get
            Set
                Me.price8Field = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property price8Specified() As Boolean
            Get
                Return Me.price8FieldSpecified
            End Get
            Set
                Me.price8FieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property price9() As System.Nullable(Of Decimal)
            Get
                Return Me.price9Field
            End Get
            Set
                Me.price9Field = value
            End Set
        End Property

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
        ''' A reference marked IsNullable, unlike articleGroup and manufacturer: Nothing is written
        ''' as a nil productLine element rather than left out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property productLine() As productLine
            Get
                Return Me.productLineField
            End Get
            Set
                Me.productLineField = value
            End Set
        End Property

        ''' <summary>
        ''' Optional decimal; assigning purchasePrice alone does not send it without
        ''' purchasePriceSpecified.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property purchasePrice() As System.Nullable(Of Decimal)
            Get
                Return Me.purchasePriceField
            End Get
            Set
                Me.purchasePriceField = value
            End Set
        End Property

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
        ''' Always written, so a new article sends false.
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
        ''' salesPrice and storePrice are plain decimals with no flag and no Nothing state, so both
        ''' are always sent, as 0 when never assigned.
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
        ''' Optional Integer, sent only when shippingTypeSpecified is True; the number passes
        ''' through unchecked.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property shippingType() As System.Nullable(Of Integer)
            Get
                Return Me.shippingTypeField
            End Get
            Set
                Me.shippingTypeField = value
            End Set
        End Property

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
        ''' An always-written Boolean kept apart from the sizeColors array; neither property sets or
        ''' checks the other.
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
        ''' Flattened into repeated sizeColors elements, one for each array item, just like
        ''' alternatives.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("sizeColors", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property sizeColors() As sizeColor()
            Get
                Return Me.sizeColorsField
            End Get
            Set
                Me.sizeColorsField = value
            End Set
        End Property

        ''' <summary>
        ''' stockCcount and stockCount are distinct, always-written Integers. A reply carries each
        ''' in its own element, and filling one leaves the other at 0.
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
        ''' Flattened into repeated stockDetails elements, one for each array item, with no wrapping
        ''' element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("stockDetails", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property stockDetails() As stockDetail()
            Get
                Return Me.stockDetailsField
            End Get
            Set
                Me.stockDetailsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property storePrice() As Decimal
            Get
                Return Me.storePriceField
            End Get
            Set
                Me.storePriceField = value
            End Set
        End Property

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
        ''' Optional decimal, sent only when suggestedPriceSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property suggestedPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.suggestedPriceField
            End Get
            Set
                Me.suggestedPriceField = value
            End Set
        End Property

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
        ''' A Long with no flag that is always written; the value passes through without
        ''' interpretation.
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
        ''' String marked IsNullable, so Nothing is written as a nil unitCode element, whereas
        ''' strings such as name or subtitle are simply left out when Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property unitCode() As String
            Get
                Return Me.unitCodeField
            End Get
            Set
                Me.unitCodeField = value
            End Set
        End Property

        ''' <summary>
        ''' Optional decimal with its own flag; it is related by name to unitPricingUnitCode, but
        ''' the two are stored and sent independently.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property unitPricingQuantity() As System.Nullable(Of Decimal)
            Get
                Return Me.unitPricingQuantityField
            End Get
            Set
                Me.unitPricingQuantityField = value
            End Set
        End Property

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
        ''' Like unitCode, Nothing here is written as a nil element rather than omitted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property unitPricingUnitCode() As String
            Get
                Return Me.unitPricingUnitCodeField
            End Get
            Set
                Me.unitPricingUnitCodeField = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable with no flag, like confirmedDelivery, so it is always emitted and becomes a nil
        ''' element when Nothing. alternativeVat differs in that its flag can leave it out entirely.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property vat() As System.Nullable(Of Decimal)
            Get
                Return Me.vatField
            End Get
            Set
                Me.vatField = value
            End Set
        End Property

        ''' <summary>
        ''' Always written, so a new article sends false.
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

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property volume() As System.Nullable(Of Decimal)
            Get
                Return Me.volumeField
            End Get
            Set
                Me.volumeField = value
            End Set
        End Property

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
        ''' Optional decimal, sent only when webshippingPriceSpecified is True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property webshippingPrice() As System.Nullable(Of Decimal)
            Get
                Return Me.webshippingPriceField
            End Get
            Set
                Me.webshippingPriceField = value
            End Set
        End Property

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
        ''' An Integer without a flag: always written, and 0 by default.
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

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property weight() As System.Nullable(Of Decimal)
            Get
                Return Me.weightField
            End Get
            Set
                Me.weightField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property weightSpecified() As Boolean
            Get
                Return Me.weightFieldSpecified
            End Get
            Set
                Me.weightFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>  _
        Public Property width() As System.Nullable(Of Decimal)
            Get
                Return Me.widthField
            End Get
            Set
                Me.widthField = value
            End Set
        End Property

        ''' <summary>
        ''' The last flag of the class; like every Specified property here, it never appears in the
        ''' XML and only decides whether width is written.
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
    End Class


End Namespace
