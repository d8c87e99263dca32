' XML data type for one addition line on an article, serialized with XmlSerializer for a web shop
' service. Each value-type field is paired with a Boolean flag exposed as a Specified property
' marked XmlIgnore. The serializer writes an element only when its flag is True and sets the flag
' when it reads the element, so a zero or False value can be told apart from one that was never
' sent. Callers must set both a value and its flag, or the value is left out of the message
' without any error.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' Each property's element is written without a namespace prefix because of the Unqualified
    ''' form, while the type itself belongs to the service's namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34230"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.webshop.obsatia.no/")>  _
    Public Class articleAdditionLine
        
        ''' <summary>
        ''' Value for applyFactor; False is sent only when applyFactorSpecified is also True.
        ''' </summary>
        Private applyFactorField As Boolean
        
        ''' <summary>
        ''' Presence flag for applyFactor; it starts False, so the element is omitted until a caller
        ''' sets it.
        ''' </summary>
        Private applyFactorFieldSpecified As Boolean
        
        ''' <summary>
        ''' Example: with count = 3 and countSpecified left False, no count element is sent; after
        ''' countSpecified = True, an element holding 3 is written.
        ''' </summary>
        Private countField As Integer
        
        ''' <summary>
        ''' When reading a reply, the serializer sets this True only if a count element was present.
        ''' </summary>
        Private countFieldSpecified As Boolean
        
        ''' <summary>
        ''' Article identifier, paired with its own presence flag below.
        ''' </summary>
        Private externalArticleIdField As Integer
        
        ''' <summary>
        ''' Must be True for externalArticleId to be sent, even when the id is nonzero.
        ''' </summary>
        Private externalArticleIdFieldSpecified As Boolean
        
        Private externalCategoryIdField As Integer
        
        ''' <summary>
        ''' Presence flag for externalCategoryId; left False, the category element is skipped.
        ''' </summary>
        Private externalCategoryIdFieldSpecified As Boolean
        
        Private externalPricetypeIdField As Integer
        
        ''' <summary>
        ''' Presence flag for externalPricetypeId, following the same pairing rule.
        ''' </summary>
        Private externalPricetypeIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Decimal price, written in the XML decimal format only when priceSpecified is True.
        ''' </summary>
        Private priceField As Decimal
        
        Private priceFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property applyFactor() As Boolean
            Get
                Return Me.applyFactorField
            End Get
            Set
                Me.applyFactorField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property applyFactorSpecified() As Boolean
            Get
                Return Me.applyFactorFieldSpecified
            End Get
            Set
                ' The setter stores the flag without checking it against the value, so the flag
                ' and applyFactor must be kept in step by the caller.
                Me.applyFactorFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property count() As Integer
            Get
                Return Me.countField
            End Get
            Set
                Me.countField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property countSpecified() As Boolean
            Get
                Return Me.countFieldSpecified
            End Get
            Set
                ' Setting this True with count still at 0 sends an explicit zero, not an absent
                ' element.
                Me.countFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property externalArticleId() As Integer
            Get
                Return Me.externalArticleIdField
            End Get
            Set
                Me.externalArticleIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalArticleIdSpecified() As Boolean
            Get
                Return Me.externalArticleIdFieldSpecified
            End Get
            Set
                ' Marked XmlIgnore, so the flag never appears as an element itself and only
                ' controls whether externalArticleId is written.
                Me.externalArticleIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property externalCategoryId() As Integer
            Get
                Return Me.externalCategoryIdField
            End Get
            Set
                Me.externalCategoryIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalCategoryIdSpecified() As Boolean
            Get
                Return Me.externalCategoryIdFieldSpecified
            End Get
            Set
                ' On deserialization this turns True whenever the category element is present,
                ' including when it holds 0.
                Me.externalCategoryIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property externalPricetypeId() As Integer
            Get
                Return Me.externalPricetypeIdField
            End Get
            Set
                Me.externalPricetypeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property externalPricetypeIdSpecified() As Boolean
            Get
                Return Me.externalPricetypeIdFieldSpecified
            End Get
            Set
                ' Same pairing rule: the price type id is written only while this is True.
                Me.externalPricetypeIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property price() As Decimal
            Get
                Return Me.priceField
            End Get
            Set
                ' Assigning price does not set priceSpecified; both must be set for the price to
                ' be sent.
                Me.priceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property priceSpecified() As Boolean
            Get
                Return Me.priceFieldSpecified
            End Get
            Set
                ' Leaving this False drops the price element from the request whatever price
                ' holds.
                Me.priceFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
