' Serializable data classes for an XML-DSig digital signature, plus one enum in a separate ETSI
' namespace and the enums that name choice elements. SignatureType is the root. Its SignedInfo
' holds the canonicalization method, the signature method and the ReferenceType digests,
' SignatureValue holds the signature bytes, KeyInfo the key material and Object any extra payload.
' AlgorithmIdentifierType supplies an Algorithm attribute and open child content to the
' canonicalization, signature and digest method types, and TransformType extends the
' canonicalization type with XPath. Where several elements share one .NET type, an Items array is
' paired with an ItemsElementName array that names each entry's element.
Option Strict Off

Namespace EHF

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignatureType

        ''' <summary>
        ''' The part the signature value is computed over: it names how it is canonicalized and
        ''' signed and lists the digested references. Changing any of it after signing leaves the
        ''' stored signature value no longer matching.
        ''' </summary>
        Private signedInfoField As SignedInfoType

        ''' <summary>
        ''' Holds the signature bytes, which SignatureValueType writes and reads as base64.
        ''' </summary>
        Private signatureValueField As SignatureValueType

        ''' <summary>
        ''' Optional key material. When Nothing, no KeyInfo element is written and a verifier has to
        ''' obtain the key some other way.
        ''' </summary>
        Private keyInfoField As KeyInfoType

        ''' <summary>
        ''' Each entry becomes one Object element directly under Signature, after KeyInfo, in array
        ''' order. Object is bracketed in the property name because it is a Visual Basic keyword.
        ''' </summary>
        Private objectField() As ObjectType

        ''' <summary>
        ''' Written as an Id attribute on the Signature element and left out when Nothing. The ID
        ''' data type makes it a value that a same-document reference can point at.
        ''' </summary>
        Private idField As String


        '''<remarks/>
        Public Property SignedInfo() As SignedInfoType
            Get
                Return Me.signedInfoField
            End Get
            Set
                Me.signedInfoField = value
            End Set
        End Property

        '''<remarks/>
        Public Property SignatureValue() As SignatureValueType
            Get
                Return Me.signatureValueField
            End Get
            Set
                Me.signatureValueField = value
            End Set
        End Property

        '''<remarks/>
        Public Property KeyInfo() As KeyInfoType
            Get
                Return Me.keyInfoField
            End Get
            Set
                Me.keyInfoField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Object")> _
        Public Property [Object]() As ObjectType()
            Get
                Return Me.objectField
            End Get
            Set
                Me.objectField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                ' Returns Nothing when the signature carried no Id attribute.
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignedInfoType

        ''' <summary>
        ''' Names the canonicalization algorithm applied to SignedInfo before it is signed, as the
        ''' Algorithm URI inherited from AlgorithmIdentifierType.
        ''' </summary>
        Private canonicalizationMethodField As CanonicalizationMethodType

        ''' <summary>
        ''' Names the signature algorithm. Its type adds HMACOutputLength to the inherited Algorithm
        ''' attribute and open content.
        ''' </summary>
        Private signatureMethodField As SignatureMethodType

        ''' <summary>
        ''' Inside DRANEVEX.EHF the name ReferenceType means the class below, not the enum of the
        ''' same name in DRANEVEX. The standard requires at least one Reference.
        ''' </summary>
        Private referenceField() As ReferenceType

        ''' <summary>
        ''' Id attribute on SignedInfo, left out when Nothing.
        ''' </summary>
        Private idField As String


        '''<remarks/>
        Public Property CanonicalizationMethod() As CanonicalizationMethodType
            Get
                Return Me.canonicalizationMethodField
            End Get
            Set
                Me.canonicalizationMethodField = value
            End Set
        End Property

        '''<remarks/>
        Public Property SignatureMethod() As SignatureMethodType
            Get
                Return Me.signatureMethodField
            End Get
            Set
                Me.signatureMethodField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Reference")> _
        Public Property Reference() As ReferenceType()
            Get
                ' Entries come out as consecutive Reference elements after SignatureMethod. An
                ' empty or Nothing array writes none.
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class CanonicalizationMethodType
        Inherits AlgorithmIdentifierType

    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignatureMethodType
        Inherits AlgorithmIdentifierType

        ''' <summary>
        ''' Kept as a string, so the serializer writes and reads the element text without checking
        ''' that it is a number. A value such as 160 round-trips as the text 160. With no XmlElement
        ''' attribute the property still serializes, as an element named after it.
        ''' </summary>
        Private hMACOutputLengthField As String

        Public Property HMACOutputLength() As String
            Get
                ' Returns the length text as read. Callers parse it themselves, and non-numeric
                ' text comes back unchanged instead of raising an error.
                Return Me.hMACOutputLengthField
            End Get
            Set
                Me.hMACOutputLengthField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignatureValueType

        ''' <summary>
        ''' Raw signature bytes. The serializer base64-encodes them on write and decodes them on
        ''' read, so callers work with bytes and never with base64 text.
        ''' </summary>
        Private valueField As Byte()

        Private idField As String


        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="base64Binary")> _
        Public Property Value() As Byte()
            Get
                Return Me.valueField
            End Get
            Set
                ' Stores the caller's array itself, so a later change to its bytes alters what is
                ' serialized.
                Me.valueField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class KeyInfoType

        ''' <summary>
        ''' Key items in document order. Entry i is serialized under the element named by
        ''' ItemsElementName entry i: names {KeyValue, X509Data} make entry 0 a KeyValue element and
        ''' entry 1 an X509Data element. KeyName and MgmtData are both mapped to String, so only the
        ''' name array separates them.
        ''' </summary>
        Private itemsField() As KeyInfoTypeItem

        ''' <summary>
        ''' Must have exactly as many entries as Items. If the two arrays differ in length or a name
        ''' does not fit its item's type, serialization fails with an InvalidOperationException.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType2

        Private idField As String


        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("KeyName", GetType(String)), _
         System.Xml.Serialization.XmlElementAttribute("KeyValue", GetType(KeyValueType)), _
         System.Xml.Serialization.XmlElementAttribute("MgmtData", GetType(String)), _
         System.Xml.Serialization.XmlElementAttribute("PGPData", GetType(PGPDataType)), _
         System.Xml.Serialization.XmlElementAttribute("RetrievalMethod", GetType(RetrievalMethodType)), _
         System.Xml.Serialization.XmlElementAttribute("SPKIData", GetType(SPKIDataType)), _
         System.Xml.Serialization.XmlElementAttribute("X509Data", GetType(X509DataType)), _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As KeyInfoTypeItem()
            Get
                ' Returns the stored array. Reading Items without ItemsElementName loses which of
                ' the String-typed elements an entry came from.
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
         System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType2()
            Get
                ' Marked XmlIgnore, so this array never appears in the XML itself. On read, the
                ' serializer fills it alongside Items from the element names it meets.
                Return Me.itemsElementNameField
            End Get
            Set
                Me.itemsElementNameField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class KeyValueType

        ''' <summary>
        ''' Holds a DSAKeyValueType or an RSAKeyValueType. Because these are two distinct types, the
        ''' serializer picks the element name from the runtime type and needs no choice identifier.
        ''' An object of any other type makes serialization fail.
        ''' </summary>
        Private itemField As Object

        ''' <summary>
        ''' Catches child elements other than DSAKeyValue and RSAKeyValue, so key formats with no
        ''' typed member are kept on read and written back out.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("DSAKeyValue", GetType(DSAKeyValueType)), _
         System.Xml.Serialization.XmlElementAttribute("RSAKeyValue", GetType(RSAKeyValueType))> _
        Public Property Item() As Object
            Get
                ' Returns Nothing when neither key element was present. Callers test the runtime
                ' type, for example TypeOf Item Is RSAKeyValueType, to tell the two apart.
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class DSAKeyValueType

        ''' <summary>
        ''' The DSA parameters P, Q, G, Y, J, Seed and PgenCounter each map to an element of the
        ''' same name holding base64 text. Each one that is Nothing is left out, and the class does
        ''' not check that they form a valid key.
        ''' </summary>
        Private pField As Byte()

        Private qField As Byte()

        Private gField As Byte()

        Private yField As Byte()

        Private jField As Byte()

        ''' <summary>
        ''' Seed and PgenCounter are separate fields. The class keeps no rule tying them together,
        ''' so either may be set alone.
        ''' </summary>
        Private seedField As Byte()

        Private pgenCounterField As Byte()


        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property P() As Byte()
            Get
                ' Returns Nothing when no P element was present.
                Return Me.pField
            End Get
            Set
                Me.pField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property Q() As Byte()
            Get
                Return Me.qField
            End Get
            Set
                Me.qField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property G() As Byte()
            Get
                Return Me.gField
            End Get
            Set
                Me.gField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property Y() As Byte()
            Get
                Return Me.yField
            End Get
            Set
                Me.yField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property J() As Byte()
            Get
                Return Me.jField
            End Get
            Set
                Me.jField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property Seed() As Byte()
            Get
                Return Me.seedField
            End Get
            Set
                Me.seedField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property PgenCounter() As Byte()
            Get
                Return Me.pgenCounterField
            End Get
            Set
                Me.pgenCounterField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class RSAKeyValueType

        ''' <summary>
        ''' RSA modulus as raw bytes, written as a base64 Modulus element before Exponent. The bytes
        ''' are kept exactly as assigned; no code here strips or adds sign or leading-zero bytes.
        ''' </summary>
        Private modulusField As Byte()

        ''' <summary>
        ''' Public exponent bytes, base64 in the XML like the modulus.
        ''' </summary>
        Private exponentField As Byte()


        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property Modulus() As Byte()
            Get
                Return Me.modulusField
            End Get
            Set
                Me.modulusField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property Exponent() As Byte()
            Get
                Return Me.exponentField
            End Get
            Set
                Me.exponentField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class PGPDataType

        ''' <summary>
        ''' A jagged array: each entry is one byte array. PGPKeyID and PGPKeyPacket both hold
        ''' Byte(), so the serializer takes each entry's element name from ItemsElementName at the
        ''' same index. Items {id, packet} with names {PGPKeyID, PGPKeyPacket} writes a PGPKeyID
        ''' element, then a PGPKeyPacket element, each as base64.
        ''' </summary>
        Private itemsField As Byte()()

        ''' <summary>
        ''' Parallel to Items, entry for entry. Like the other name arrays here it is XmlIgnore, so
        ''' it shapes the element names without being written itself.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType1


        <System.Xml.Serialization.XmlElementAttribute("PGPKeyID", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlElementAttribute("PGPKeyPacket", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Byte()()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
         System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType1()
            Get
                Return Me.itemsElementNameField
            End Get
            Set
                Me.itemsElementNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class RetrievalMethodType

        ''' <summary>
        ''' Written as one Transforms wrapper element containing a Transform element per entry,
        ''' because the property uses XmlArrayItem instead of XmlElement. Nothing writes no wrapper.
        ''' </summary>
        Private transformsField() As TransformType

        ''' <summary>
        ''' URI and Type are attributes of RetrievalMethod holding URI text. Nothing here checks or
        ''' resolves them.
        ''' </summary>
        Private uRIField As String

        Private typeField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Transform", IsNullable:=False)> _
        Public Property Transforms() As TransformType()
            Get
                Return Me.transformsField
            End Get
            Set
                Me.transformsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property URI() As String
            Get
                Return Me.uRIField
            End Get
            Set
                Me.uRIField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SPKIDataType

        ''' <summary>
        ''' SPKISexp entries are Byte() and are base64-encoded. An entry that is an XmlElement is
        ''' written as that element itself, whatever its namespace.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Read back alongside Items. After deserialization, entry i records which element produced
        ''' Items entry i.
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SPKISexp", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlElementAttribute("##other", GetType(System.Xml.XmlElement)), _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
         System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType()
            Get
                Return Me.itemsElementNameField
            End Get
            Set
                Me.itemsElementNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class X509DataType

        ''' <summary>
        ''' X509CRL, X509Certificate and X509SKI all hold Byte(), so each entry's element name comes
        ''' from ItemsElementName at the same index. An entry named X509Certificate has its bytes
        ''' written as base64 certificate data. X509SubjectName entries are strings,
        ''' X509IssuerSerial entries are X509IssuerSerialType, and foreign elements are XmlElement.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' After a read, this is the only way to tell a certificate entry from a CRL or SKI entry,
        ''' since all three come back as Byte().
        ''' </summary>
        Private itemsElementNameField() As ItemsChoiceType


        <System.Xml.Serialization.XmlElementAttribute("X509CRL", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlElementAttribute("X509Certificate", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlElementAttribute("X509IssuerSerial", GetType(X509IssuerSerialType)), _
         System.Xml.Serialization.XmlElementAttribute("X509SKI", GetType(Byte()), DataType:="base64Binary"), _
         System.Xml.Serialization.XmlElementAttribute("X509SubjectName", GetType(String)), _
         System.Xml.Serialization.XmlElementAttribute("##other", GetType(System.Xml.XmlElement)), _
         System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set
                ' Replacing Items without also replacing ItemsElementName with an array of the
                ' same length leaves the pair out of step for the next serialization.
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ItemsElementName"), _
         System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property ItemsElementName() As ItemsChoiceType()
            Get
                Return Me.itemsElementNameField
            End Get
            Set
                Me.itemsElementNameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class X509IssuerSerialType

        ''' <summary>
        ''' Issuer distinguished name as plain text, written exactly as assigned.
        ''' </summary>
        Private x509IssuerNameField As String

        ''' <summary>
        ''' A Long holds serial numbers from -9223372036854775808 to 9223372036854775807. Serial
        ''' text outside that range, or not a whole number, makes deserialization fail.
        ''' </summary>
        Private x509SerialNumberField As Long


        Public Property X509IssuerName() As String
            Get
                Return Me.x509IssuerNameField
            End Get
            Set
                Me.x509IssuerNameField = value
            End Set
        End Property

        '''<remarks/>
        Public Property X509SerialNumber() As Long
            Get
                Return Me.x509SerialNumberField
            End Get
            Set
                Me.x509SerialNumberField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class ReferenceType

        ''' <summary>
        ''' Transforms applied to the referenced data before digesting, written inside a Transforms
        ''' wrapper. Nothing writes no wrapper.
        ''' </summary>
        Private transformsField() As TransformType

        ''' <summary>
        ''' The digest algorithm, whose type adds nothing to AlgorithmIdentifierType.
        ''' </summary>
        Private digestMethodField As DigestMethodType

        ''' <summary>
        ''' Digest bytes of the referenced data after its transforms, written as base64 in
        ''' DigestValue. They have to be in place before SignedInfo is signed, because the signature
        ''' covers them.
        ''' </summary>
        Private digestValueField As Byte()

        Private idField As String

        ''' <summary>
        ''' URI attribute naming the data this reference covers, left out when Nothing.
        ''' </summary>
        Private uRIField As String

        ''' <summary>
        ''' Type attribute, a URI naming the kind of referenced object, left out when Nothing.
        ''' </summary>
        Private typeField As String


        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Transform", IsNullable:=False)> _
        Public Property Transforms() As TransformType()
            Get
                Return Me.transformsField
            End Get
            Set
                Me.transformsField = value
            End Set
        End Property

        '''<remarks/>
        Public Property DigestMethod() As DigestMethodType
            Get
                Return Me.digestMethodField
            End Get
            Set
                Me.digestMethodField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> _
        Public Property DigestValue() As Byte()
            Get
                Return Me.digestValueField
            End Get
            Set
                Me.digestValueField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property URI() As String
            Get
                Return Me.uRIField
            End Get
            Set
                Me.uRIField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property Type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class TransformType
        Inherits CanonicalizationMethodType

        ''' <summary>
        ''' XPath expressions of this transform, one XPath element per entry. Base members are
        ''' written first, so a Transform carries its Algorithm attribute and any open elements,
        ''' then these.
        ''' </summary>
        Private xPathField() As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("XPath")> _
        Public Property XPath() As String()
            Get
                Return Me.xPathField
            End Get
            Set
                Me.xPathField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class DigestMethodType
        Inherits AlgorithmIdentifierType

    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class AlgorithmIdentifierType

        ''' <summary>
        ''' Algorithm URI, written as an attribute. Neither the URI nor its fit to the element it
        ''' sits on is checked.
        ''' </summary>
        Private algorithmField As String

        ''' <summary>
        ''' Open content under the method element. Child elements with no typed member are kept here
        ''' on read and written back in array order.
        ''' </summary>
        Private anyField() As System.Xml.XmlElement

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property Algorithm() As String
            Get
                Return Me.algorithmField
            End Get
            Set
                Me.algorithmField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Any() As System.Xml.XmlElement()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class ObjectType

        ''' <summary>
        ''' Manifest, SignatureProperties or any other element, chosen per entry by runtime type,
        ''' since each maps to a distinct type. Entries of any other type make serialization fail.
        ''' </summary>
        Private itemsField() As Object

        Private idField As String

        ''' <summary>
        ''' A plain attribute with no data type, so any MIME text passes.
        ''' </summary>
        Private mimeTypeField As String

        ''' <summary>
        ''' Encoding URI attribute, left out when Nothing.
        ''' </summary>
        Private encodingField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Manifest", GetType(ManifestType)), _
         System.Xml.Serialization.XmlElementAttribute("SignatureProperties", GetType(SignaturePropertiesType)), _
         System.Xml.Serialization.XmlElementAttribute("##other", GetType(System.Xml.XmlElement))> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property MimeType() As String
            Get
                Return Me.mimeTypeField
            End Get
            Set
                Me.mimeTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property Encoding() As String
            Get
                Return Me.encodingField
            End Get
            Set
                Me.encodingField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class ManifestType

        ''' <summary>
        ''' References listed by the manifest. Here ReferenceType is the EHF class, so each entry
        ''' carries its own transforms, digest method and digest value.
        ''' </summary>
        Private referenceField() As ReferenceType

        Private idField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Reference")> _
        Public Property Reference() As ReferenceType()
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignaturePropertiesType

        ''' <summary>
        ''' One SignatureProperty element per entry, in array order.
        ''' </summary>
        Private signaturePropertyField() As SignaturePropertyType

        Private idField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("SignatureProperty")> _
        Public Property SignatureProperty() As SignaturePropertyType()
            Get
                Return Me.signaturePropertyField
            End Get
            Set
                Me.signaturePropertyField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#")> _
    Partial Public Class SignaturePropertyType

        ''' <summary>
        ''' Child elements of the property. Because of XmlAnyElement they are read as XmlElement
        ''' objects and written back as they stand.
        ''' </summary>
        Private itemsField() As Object

        ''' <summary>
        ''' Target attribute: a URI pointing at the signature this property belongs to.
        ''' </summary>
        Private targetField As String

        Private idField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()> _
        Public Property Items() As Object()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property Target() As String
            Get
                Return Me.targetField
            End Get
            Set
                Me.targetField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")> _
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://uri.etsi.org/01903/v1.3.2#")> _
    Public Enum QualifierType

        '''<remarks/>
        OIDAsURI

        '''<remarks/>
        OIDAsURN
    End Enum

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType1

        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("##any:")> _
        Item

        '''<remarks/>
        PGPKeyID

        '''<remarks/>
        PGPKeyPacket
    End Enum

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType2

        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("##any:")> _
        Item

        '''<remarks/>
        KeyName

        '''<remarks/>
        KeyValue

        '''<remarks/>
        MgmtData

        '''<remarks/>
        PGPData

        '''<remarks/>
        RetrievalMethod

        '''<remarks/>
        SPKIData

        '''<remarks/>
        X509Data
    End Enum

    ''' <summary>
    ''' '''<remarks/>
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.w3.org/2000/09/xmldsig#", IncludeInSchema:=False)> _
    Public Enum ItemsChoiceType

        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("##any:")> _
        Item

        '''<remarks/>
        X509CRL

        '''<remarks/>
        X509Certificate

        '''<remarks/>
        X509IssuerSerial

        '''<remarks/>
        X509SKI

        '''<remarks/>
        X509SubjectName
    End Enum

End Namespace
