' Defines XML-serializable data classes that carry scheduling and booking records to and from a
' SOAP web service. They cover employee availability with nested absences, resources with their
' type, availability type, employee contact and attached document, and booking lines that
' reference a service and its time slices. Each class is a set of private fields exposed through
' pass-through properties, and no member computes, checks or converts anything, so every value
' leaves exactly as the caller set it. Many optional dates, decimals and ids pair with a Boolean
' XxxSpecified property that the XmlSerializer reads to decide whether the element is written at
' all, so callers must set a value and its flag together. Objects nest by reference (availability
' holds absences, resource holds document and its documentType, bookingLine holds a service), and
' each nested object is serialized as a child element.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.hiptime
    
    ''' <summary>
    ''' Holds one resource's availability window for a day plus the absences inside it. The XmlType
    ''' namespace places this type in the service's schema namespace, while the Unqualified form
    ''' writes child elements with no namespace; both must match the service's schema or its reader
    ''' will not bind the elements. Serializable also lets the fields, Specified flags included,
    ''' pass through binary serialization, and DebuggerStepThrough makes the debugger step over
    ''' these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class availability
        
        ''' <summary>
        ''' Backing array for the absences property. Nothing means no absences elements are written,
        ''' and the getter hands out this same array, so changing its items changes this object.
        ''' </summary>
        Private absencesField() As absence
        
        ''' <summary>
        ''' Until assigned, this holds Date's default, the minimum DateTime. That value is sent only
        ''' if the matching Specified flag is set.
        ''' </summary>
        Private availableFromField As Date
        
        ''' <summary>
        ''' Serializer flag for availableFrom. False, the default, drops the element from the XML,
        ''' and on reading the serializer sets it True only when the element was present.
        ''' </summary>
        Private availableFromFieldSpecified As Boolean
        
        Private availableToField As Date
        
        Private availableToFieldSpecified As Boolean
        
        ''' <summary>
        ''' forDate and lastUpdate follow the same value-plus-flag pairing as availableFrom and
        ''' availableTo, so all four dates in this class are optional on the wire.
        ''' </summary>
        Private forDateField As Date
        
        Private forDateFieldSpecified As Boolean
        
        Private lastUpdateField As Date
        
        Private lastUpdateFieldSpecified As Boolean
        
        ''' <summary>
        ''' Partner-side identifier kept as free text. Nothing omits the element, because the
        ''' attribute does not allow nil for it.
        ''' </summary>
        Private partneridField As String
        
        ''' <summary>
        ''' Unlike the dates, the two integer ids here have no Specified flag, so they are written
        ''' on every serialization. An unset id goes out as 0 rather than being left out.
        ''' </summary>
        Private webserviceResourceidField As Integer
        
        Private webserviceidField As Integer
        
        ''' <summary>
        ''' The array is flattened: each item becomes its own sibling absences element with no
        ''' wrapper, and IsNullable lets a Nothing item be sent as an element marked xsi:nil.
        ''' Example: an array of three with the middle entry Nothing yields three absences elements,
        ''' the second one nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("absences", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property absences() As absence()
            Get
                Return Me.absencesField
            End Get
            Set
                Me.absencesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property availableFrom() As Date
            Get
                Return Me.availableFromField
            End Get
            Set
                Me.availableFromField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML. The serializer links it to availableFrom
        ''' through the name pattern PropertyNameSpecified, so renaming either side breaks the link
        ''' and the date would then be written every time.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property availableFromSpecified() As Boolean
            Get
                Return Me.availableFromFieldSpecified
            End Get
            Set
                Me.availableFromFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' availableTo is stored apart from availableFrom with no check between them. A To earlier
        ''' than From is accepted and sent as is.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property availableTo() As Date
            Get
                Return Me.availableToField
            End Get
            Set
                Me.availableToField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property availableToSpecified() As Boolean
            Get
                Return Me.availableToFieldSpecified
            End Get
            Set
                Me.availableToFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property forDate() As Date
            Get
                Return Me.forDateField
            End Get
            Set
                Me.forDateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Example: setting forDate but leaving this flag False sends the availability with no
        ''' forDate element at all, so the receiver gets no day for the window.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property forDateSpecified() As Boolean
            Get
                Return Me.forDateFieldSpecified
            End Get
            Set
                Me.forDateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Dates are written in xs:dateTime form, and the serializer appends an offset, a trailing
        ''' Z or nothing depending on the value's DateTimeKind. Local, Utc and Unspecified values
        ''' with the same clock time therefore produce different text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set
                Me.lastUpdateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set
                Me.lastUpdateFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        ''' <summary>
        ''' webserviceResourceid links this availability to a resource by the service's integer id.
        ''' Because it has no Specified flag, forgetting to set it still sends 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceResourceid() As Integer
            Get
                Return Me.webserviceResourceidField
            End Get
            Set
                Me.webserviceResourceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes one absence of an employee between a start and an end time, tied to an absence
    ''' code and a pay type. The times, lastUpdate, webserviceTurnusdefid and webserviceid are
    ''' optional through Specified flags. enabled, paytypeid, webserviceAbsenceCodeid and
    ''' webserviceEmployeeid have no flag and are written on every serialization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class absence
        
        Private absenceNameField As String
        
        Private absenceTextField As String
        
        ''' <summary>
        ''' With no Specified flag, an absence built without setting enabled is sent as enabled
        ''' False.
        ''' </summary>
        Private enabledField As Boolean
        
        Private endTimeField As Date
        
        Private endTimeFieldSpecified As Boolean
        
        ''' <summary>
        ''' hubPartnerid is a second free-text partner reference beside partnerid. The class stores
        ''' both without relating them.
        ''' </summary>
        Private hubPartneridField As String
        
        Private lastUpdateField As Date
        
        Private lastUpdateFieldSpecified As Boolean
        
        Private partneridField As String
        
        ''' <summary>
        ''' paytypeid defaults to 0 and is sent even when never assigned.
        ''' </summary>
        Private paytypeidField As Integer
        
        Private startTimeField As Date
        
        Private startTimeFieldSpecified As Boolean
        
        Private webserviceAbsenceCodeidField As Integer
        
        Private webserviceEmployeeidField As Integer
        
        ''' <summary>
        ''' The turnus definition id is optional here, unlike webserviceEmployeeid. An absence can
        ''' therefore go out with no turnus element while its employee id is still written.
        ''' </summary>
        Private webserviceTurnusdefidField As Integer
        
        Private webserviceTurnusdefidFieldSpecified As Boolean
        
        ''' <summary>
        ''' In this class the service-side id is optional: leaving webserviceidSpecified False sends
        ''' no id. availability and idPair, by contrast, write their webserviceid on every call.
        ''' </summary>
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property absenceName() As String
            Get
                Return Me.absenceNameField
            End Get
            Set
                Me.absenceNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property absenceText() As String
            Get
                Return Me.absenceTextField
            End Get
            Set
                Me.absenceTextField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property enabled() As Boolean
            Get
                Return Me.enabledField
            End Get
            Set
                Me.enabledField = value
            End Set
        End Property
        
        ''' <summary>
        ''' endTime and startTime have no ordering check. Both elements are written only when both
        ''' of their Specified flags are True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property endTime() As Date
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property endTimeSpecified() As Boolean
            Get
                Return Me.endTimeFieldSpecified
            End Get
            Set
                Me.endTimeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' A Nothing hubPartnerid drops its element without affecting partnerid, so either
        ''' reference can be sent alone.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property hubPartnerid() As String
            Get
                Return Me.hubPartneridField
            End Get
            Set
                Me.hubPartneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set
                Me.lastUpdateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set
                Me.lastUpdateFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property paytypeid() As Integer
            Get
                Return Me.paytypeidField
            End Get
            Set
                Me.paytypeidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property startTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property startTimeSpecified() As Boolean
            Get
                Return Me.startTimeFieldSpecified
            End Get
            Set
                Me.startTimeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The absence code id has no Specified flag, so an absence with no code assigned is sent
        ''' with code 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceAbsenceCodeid() As Integer
            Get
                Return Me.webserviceAbsenceCodeidField
            End Get
            Set
                Me.webserviceAbsenceCodeidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Links the absence to an employee by the service's integer id. Because it has no
        ''' Specified flag, an unset employee id is written as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceEmployeeid() As Integer
            Get
                Return Me.webserviceEmployeeidField
            End Get
            Set
                Me.webserviceEmployeeidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceTurnusdefid() As Integer
            Get
                Return Me.webserviceTurnusdefidField
            End Get
            Set
                Me.webserviceTurnusdefidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Example: reading an absence whose XML has no webserviceTurnusdefid element leaves this
        ''' flag False and the id at 0. Test the flag before relying on the id.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceTurnusdefidSpecified() As Boolean
            Get
                Return Me.webserviceTurnusdefidFieldSpecified
            End Get
            Set
                Me.webserviceTurnusdefidFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a partner-side text id with the service's integer id. The integer has no Specified
    ''' flag, so it is written whenever the object is serialized, as 0 if never set, while a Nothing
    ''' partnerid omits only that element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class idPair
        
        Private partneridField As String
        
        Private webserviceidField As Integer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Named category for a resource, with an optional service id. With webserviceidSpecified False
    ''' only the name is written, and if the name is also Nothing the resourceType element goes out
    ''' empty.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class resourceType
        
        Private nameField As String
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set this True together with webserviceid when referring to an existing type by id.
        ''' Otherwise only the name reaches the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Ties a resource to an employee number and a contact record. Both are references, so either
    ''' one being Nothing drops its element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class resourceEmployee
        
        Private contactField As contact
        
        Private employeeNoField As String
        
        ''' <summary>
        ''' The contact object is held by reference, so one instance assigned to two resources is
        ''' shared in memory and serialized into both.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property contact() As contact
            Get
                Return Me.contactField
            End Get
            Set
                Me.contactField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property employeeNo() As String
            Get
                Return Me.employeeNoField
            End Get
            Set
                Me.employeeNoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as resourceType (a name plus an optional id) but a distinct type, so values of
    ''' the two cannot be assigned to each other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class resourceAvailabilityType
        
        Private nameField As String
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes the kind of a document by its MIME type text and an optional service id. The MIME
    ''' text is stored without any format check.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class documentType
        
        Private mimeTypeField As String
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property mimeType() As String
            Get
                Return Me.mimeTypeField
            End Get
            Set
                Me.mimeTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries one file attached to a resource: its raw bytes, its documentType and an optional
    ''' service id.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class document
        
        ''' <summary>
        ''' Raw content of the document. The property returns this same array, so changing its bytes
        ''' after assignment changes what will be sent.
        ''' </summary>
        Private dataField() As Byte
        
        Private documentTypeField As documentType
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        ''' <summary>
        ''' DataType base64Binary makes the serializer write the bytes as Base64 text in one element
        ''' and decode them on reading. Example: a 3-byte array becomes 4 Base64 characters, so the
        ''' XML is about a third larger than the file. A Nothing array omits the element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property data() As Byte()
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The nested documentType is serialized as a child element. Nothing leaves it out, so a
        ''' document can be sent without its MIME type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property documentType() As documentType
            Get
                Return Me.documentTypeField
            End Get
            Set
                Me.documentTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes a bookable resource: booking limits, enabled state, an optional attached document,
    ''' its type, its availability type, a linked employee and a caller-supplied unique identifier.
    ''' The two booking limits and enabled have no Specified flags and are written every time, while
    ''' lastUpdated and webserviceid are optional.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class resource
        
        ''' <summary>
        ''' allowDoubleBookings and allowedConcurrentBookings are stored independently, and nothing
        ''' checks that they agree. For example, a count of 3 with double bookings False is sent
        ''' exactly as given.
        ''' </summary>
        Private allowDoubleBookingsField As Boolean
        
        ''' <summary>
        ''' An unset allowedConcurrentBookings is written as 0. No range check stops negative values
        ''' either.
        ''' </summary>
        Private allowedConcurrentBookingsField As Integer
        
        ''' <summary>
        ''' The document is a full object with its byte data, so serializing a resource also
        ''' Base64-encodes the whole attached file inside the resource element.
        ''' </summary>
        Private documentField As document
        
        Private enabledField As Boolean
        
        Private lastUpdatedField As Date
        
        Private lastUpdatedFieldSpecified As Boolean
        
        Private partneridField As String
        
        Private resourceAvailabilityTypeField As resourceAvailabilityType
        
        Private resourceEmployeeField As resourceEmployee
        
        Private resourceTypeField As resourceType
        
        Private uniqueIdentifierField As String
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property allowDoubleBookings() As Boolean
            Get
                Return Me.allowDoubleBookingsField
            End Get
            Set
                Me.allowDoubleBookingsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property allowedConcurrentBookings() As Integer
            Get
                Return Me.allowedConcurrentBookingsField
            End Get
            Set
                Me.allowedConcurrentBookingsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property document() As document
            Get
                Return Me.documentField
            End Get
            Set
                Me.documentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property enabled() As Boolean
            Get
                Return Me.enabledField
            End Get
            Set
                Me.enabledField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This property is spelled lastUpdated, while availability, absence and service use
        ''' lastUpdate. The element name follows the property, so the XML element names differ too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastUpdated() As Date
            Get
                Return Me.lastUpdatedField
            End Get
            Set
                Me.lastUpdatedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lastUpdatedSpecified() As Boolean
            Get
                Return Me.lastUpdatedFieldSpecified
            End Get
            Set
                Me.lastUpdatedFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The three nested descriptors (availability type, employee and type) are held by
        ''' reference and each becomes a child element. Any left as Nothing is omitted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property resourceAvailabilityType() As resourceAvailabilityType
            Get
                Return Me.resourceAvailabilityTypeField
            End Get
            Set
                Me.resourceAvailabilityTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property resourceEmployee() As resourceEmployee
            Get
                Return Me.resourceEmployeeField
            End Get
            Set
                Me.resourceEmployeeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property resourceType() As resourceType
            Get
                Return Me.resourceTypeField
            End Get
            Set
                Me.resourceTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' uniqueIdentifier is free text stored as given. This class enforces no uniqueness.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property uniqueIdentifier() As String
            Get
                Return Me.uniqueIdentifierField
            End Get
            Set
                Me.uniqueIdentifierField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Example: a new resource with this flag False is sent with no webserviceid element.
        ''' Reading one back sets the flag True when the id element is present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One line of a booking: a service reference and name, a count, prices, a discount, gross and
    ''' net amounts, a VAT percent, a start time and time slices. All money values are plain Decimal
    ''' fields copied in and out; nothing here multiplies, sums or rounds them. Any relationship
    ''' between price, count, discount, amounts and VAT must be kept by the code that fills the
    ''' line.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class bookingLine
        
        ''' <summary>
        ''' count has no Specified flag, so an unset count is written as 0. No check rejects zero or
        ''' negative counts.
        ''' </summary>
        Private countField As Integer
        
        ''' <summary>
        ''' The class does not fix whether discount is an amount or a percent. The value is stored
        ''' and sent as given.
        ''' </summary>
        Private discountField As Decimal
        
        Private discountFieldSpecified As Boolean
        
        Private grossAmountField As Decimal
        
        Private grossAmountFieldSpecified As Boolean
        
        Private grossPriceField As Decimal
        
        Private grossPriceFieldSpecified As Boolean
        
        Private netAmountField As Decimal
        
        Private netAmountFieldSpecified As Boolean
        
        Private partneridField As String
        
        Private priceField As Decimal
        
        Private priceFieldSpecified As Boolean
        
        Private serviceField As service
        
        Private serviceNameField As String
        
        Private startTimeField As Date
        
        Private startTimeFieldSpecified As Boolean
        
        Private timeslicesField() As timeslice
        
        Private vatPercentField As Decimal
        
        Private vatPercentFieldSpecified As Boolean
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property count() As Integer
            Get
                Return Me.countField
            End Get
            Set
                Me.countField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Decimals are written in invariant form with a dot separator whatever the machine's
        ''' culture, and the value's scale is kept. For example, 12.50 appears as 12.50 in the XML,
        ''' trailing zero included.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property discount() As Decimal
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Example: setting discount to 10 but leaving this flag False sends the line with no
        ''' discount element, so the receiver sees no discount at all.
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
        ''' grossAmount, grossPrice, netAmount, price and vatPercent each have their own Specified
        ''' flag. Any subset can be sent, and a flag left False omits its value even when the
        ''' Decimal is nonzero.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property grossAmount() As Decimal
            Get
                Return Me.grossAmountField
            End Get
            Set
                Me.grossAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property grossAmountSpecified() As Boolean
            Get
                Return Me.grossAmountFieldSpecified
            End Get
            Set
                Me.grossAmountFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property grossPrice() As Decimal
            Get
                Return Me.grossPriceField
            End Get
            Set
                Me.grossPriceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property grossPriceSpecified() As Boolean
            Get
                Return Me.grossPriceFieldSpecified
            End Get
            Set
                Me.grossPriceFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property netAmount() As Decimal
            Get
                Return Me.netAmountField
            End Get
            Set
                Me.netAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property netAmountSpecified() As Boolean
            Get
                Return Me.netAmountFieldSpecified
            End Get
            Set
                Me.netAmountFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        ''' <summary>
        ''' To send a price of zero, set priceSpecified True. Otherwise the zero is dropped rather
        ''' than written as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property price() As Decimal
            Get
                Return Me.priceField
            End Get
            Set
                Me.priceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property priceSpecified() As Boolean
            Get
                Return Me.priceFieldSpecified
            End Get
            Set
                Me.priceFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The full service object is embedded, with its own time slices, unit price and VAT,
        ''' beside this line's separate fields for those figures. The two sets are not kept in step.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property service() As service
            Get
                Return Me.serviceField
            End Get
            Set
                Me.serviceField = value
            End Set
        End Property
        
        ''' <summary>
        ''' serviceName is a separate field and is not derived from service.name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property serviceName() As String
            Get
                Return Me.serviceNameField
            End Get
            Set
                Me.serviceNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The booking line's start time is sent only with startTimeSpecified True. It follows the
        ''' same DateTimeKind formatting as the other dates.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property startTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property startTimeSpecified() As Boolean
            Get
                Return Me.startTimeFieldSpecified
            End Get
            Set
                Me.startTimeFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flattened, nillable array handled as in availability: each item becomes a sibling
        ''' timeslices element, and a Nothing array sends none.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("timeslices", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property timeslices() As timeslice()
            Get
                Return Me.timeslicesField
            End Get
            Set
                Me.timeslicesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' vatPercent on the line is independent of service.vatPercent, so a line can carry a
        ''' different rate from its service.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property vatPercent() As Decimal
            Get
                Return Me.vatPercentField
            End Get
            Set
                Me.vatPercentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property vatPercentSpecified() As Boolean
            Get
                Return Me.vatPercentFieldSpecified
            End Get
            Set
                Me.vatPercentFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes a bookable service with category, description, name, unit price, VAT percent and
    ''' time slices. enabled has no Specified flag and is written every time, while lastUpdate,
    ''' unitPrice, vatPercent and webserviceid are optional.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class service
        
        ''' <summary>
        ''' category is a nested object written as a child element. Nothing omits it.
        ''' </summary>
        Private categoryField As category
        
        Private descriptionField As String
        
        Private enabledField As Boolean
        
        Private lastUpdateField As Date
        
        Private lastUpdateFieldSpecified As Boolean
        
        Private nameField As String
        
        Private partneridField As String
        
        ''' <summary>
        ''' The getter and setter pass the array reference straight through. Assigning the same
        ''' array to a service and to a booking line makes both share it.
        ''' </summary>
        Private timeslicesField() As timeslice
        
        Private unitPriceField As Decimal
        
        Private unitPriceFieldSpecified As Boolean
        
        Private vatPercentField As Decimal
        
        Private vatPercentFieldSpecified As Boolean
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property category() As category
            Get
                Return Me.categoryField
            End Get
            Set
                Me.categoryField = value
            End Set
        End Property
        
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
        ''' An unset enabled is sent as False, so a service built without setting it goes out
        ''' disabled.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property enabled() As Boolean
            Get
                Return Me.enabledField
            End Get
            Set
                Me.enabledField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set
                Me.lastUpdateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set
                Me.lastUpdateFieldSpecified = value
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set
                Me.partneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute("timeslices", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property timeslices() As timeslice()
            Get
                Return Me.timeslicesField
            End Get
            Set
                Me.timeslicesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With unitPriceSpecified False no price element is sent. A zero price needs the flag True
        ''' to be written as 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property unitPrice() As Decimal
            Get
                Return Me.unitPriceField
            End Get
            Set
                Me.unitPriceField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property unitPriceSpecified() As Boolean
            Get
                Return Me.unitPriceFieldSpecified
            End Get
            Set
                Me.unitPriceFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property vatPercent() As Decimal
            Get
                Return Me.vatPercentField
            End Get
            Set
                Me.vatPercentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property vatPercentSpecified() As Boolean
            Get
                Return Me.vatPercentFieldSpecified
            End Get
            Set
                Me.vatPercentFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same rule as the other ids: the id is written only when this flag is True, and reading
        ''' sets the flag True when the id element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
