' Holds the data exchanged with the booking web service as plain classes, each field read and
' written only through a matching property, so that XmlSerializer can map every property to an
' unqualified child element in the service's XML namespace. Value-type members that the schema may
' leave out have a companion ...Specified Boolean. XmlIgnore keeps that flag out of the XML; the
' serializer checks it before writing the member and sets it when it reads the element. Every
' response class shown derives from defaultResponse, which carries ok, dontRetry, one errorMessage
' and arrays of infoMessage and warningMessage, while the three message kinds share
' abstractMessage's text. XmlInclude lists on both base classes let the serializer write and read
' the derived types through xsi:type, and entity objects such as booking, customer and resource
' nest inside the responses and inside each other.
Namespace no.hiptime

    ''' <summary>
    ''' Holds one category's enabled flag, name, group level, parent link and identifiers.
    ''' Serializable also allows runtime serialization, XmlType places the type in the service
    ''' namespace, and DebuggerStepThrough makes the debugger step over these trivial accessors.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class category

        ''' <summary>
        ''' Has no Specified companion, so the element is always written, and a category whose flag
        ''' was never set sends False.
        ''' </summary>
        Private enabledField As Boolean
        Private groupLevelField As Integer
        ''' <summary>
        ''' Date.MinValue until set; it is only sent when lastUpdateFieldSpecified is True, and
        ''' after reading it stays at Date.MinValue if the element was absent.
        ''' </summary>
        Private lastUpdateField As Date
        Private lastUpdateFieldSpecified As Boolean
        Private nameField As String
        ''' <summary>
        ''' Points to another category by its webserviceid, not by object reference, so nothing here
        ''' checks that the referenced category exists.
        ''' </summary>
        Private parentCategoryWebserviceidField As Integer
        ''' <summary>
        ''' Lets an absent parent be told apart from a parent id of 0: with the flag False no
        ''' parentCategoryWebserviceid element is written at all.
        ''' </summary>
        Private parentCategoryWebserviceidFieldSpecified As Boolean
        ''' <summary>
        ''' Nothing omits the element on write; a missing element on read leaves Nothing.
        ''' </summary>
        Private partneridField As String
        Private webserviceidField As Integer
        ''' <summary>
        ''' Example: setting webserviceid = 42 but leaving this flag False still sends no
        ''' webserviceid element, so set both together; a freshly built category sends neither.
        ''' </summary>
        Private webserviceidFieldSpecified As Boolean

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor to create instances while
        ''' reading; it leaves every field at its default of 0, False, Date.MinValue or Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Form Unqualified writes the child element without the namespace even though the type
        ''' itself is in the service namespace; every element property in these classes uses the
        ''' same form.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property enabled() As Boolean
            Get
                Return Me.enabledField
            End Get
            Set(ByVal value As Boolean)
                Me.enabledField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property groupLevel() As Integer
            Get
                Return Me.groupLevelField
            End Get
            Set(ByVal value As Integer)
                Me.groupLevelField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set(ByVal value As Date)
                Me.lastUpdateField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML; XmlSerializer finds it by the name
        ''' pattern &lt;member&gt;Specified and uses it to decide whether lastUpdate is written.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lastUpdateFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property parentCategoryWebserviceid() As Integer
            Get
                Return Me.parentCategoryWebserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.parentCategoryWebserviceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property parentCategoryWebserviceidSpecified() As Boolean
            Get
                Return Me.parentCategoryWebserviceidFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.parentCategoryWebserviceidFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set(ByVal value As String)
                Me.partneridField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Combines an integer duration and order with a nested timesliceType object and an optional
    ''' webserviceid.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class timeslice

        ''' <summary>
        ''' Has no Specified flag, so it is always written and an unset slice sends 0; the same
        ''' holds for order.
        ''' </summary>
        Private durationField As Integer
        Private orderField As Integer
        ''' <summary>
        ''' Holds a whole timesliceType object, not an id, so the serialized slice nests that
        ''' object's id and name inside its own element; Nothing omits the element.
        ''' </summary>
        Private timesliceTypeField As timesliceType
        Private webserviceidField As Integer
        Private webserviceidFieldSpecified As Boolean

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property duration() As Integer
            Get
                Return Me.durationField
            End Get
            Set(ByVal value As Integer)
                Me.durationField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property order() As Integer
            Get
                Return Me.orderField
            End Get
            Set(ByVal value As Integer)
                Me.orderField = value
            End Set
        End Property

        ''' <summary>
        ''' The property shares its name with its type; VB accepts this, and the As clause still
        ''' resolves to the class.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property timesliceType() As timesliceType
            Get
                Return Me.timesliceTypeField
            End Get
            Set(ByVal value As timesliceType)
                Me.timesliceTypeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Combines an optional numeric id with a name and is nested inside timeslice.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class timesliceType

        Private idField As Integer
        ''' <summary>
        ''' With this False no id element is sent, so an id of 0 is only written when this is set to
        ''' True.
        ''' </summary>
        Private idFieldSpecified As Boolean
        Private nameField As String

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property id() As Integer
            Get
                Return Me.idField
            End Get
            Set(ByVal value As Integer)
                Me.idField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property idSpecified() As Boolean
            Get
                Return Me.idFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.idFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds one booking: its start and end, status id, nested customer and resource, lines, note
    ''' and bookkeeping dates. customerName is a separate string next to the nested customer, and
    ''' nothing in this class keeps the two in step.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class booking

        ''' <summary>
        ''' The array order is the order of the repeated bookingLines elements in the XML, on both
        ''' write and read.
        ''' </summary>
        Private bookingLinesField() As bookingLine
        ''' <summary>
        ''' Only an integer id, not a bookingStatus object; it has no Specified flag, so an unset
        ''' booking sends 0.
        ''' </summary>
        Private bookingStatusidField As Integer
        Private createdField As Date
        ''' <summary>
        ''' Reading leaves created at Date.MinValue with this flag False when the element is absent,
        ''' so test the flag before using the date.
        ''' </summary>
        Private createdFieldSpecified As Boolean
        ''' <summary>
        ''' Nested customer object; Nothing omits the element, otherwise the full customer,
        ''' including its contact and any parent chain, is written inside the booking.
        ''' </summary>
        Private customerField As customer
        Private customerNameField As String
        Private endField As Date
        Private endFieldSpecified As Boolean
        Private lastUpdateField As Date
        Private lastUpdateFieldSpecified As Boolean
        Private noteField As String
        Private partneridField As String
        ''' <summary>
        ''' Always written with no Specified flag, so an unset booking sends False.
        ''' </summary>
        Private rebookingField As Boolean
        ''' <summary>
        ''' Nested resource object; Nothing omits the element.
        ''' </summary>
        Private resourceField As resource
        Private startField As Date
        ''' <summary>
        ''' start and end each have their own flag, so a booking can send start without end.
        ''' Example: start = 10:00 with startSpecified True and end = 11:00 with endSpecified False
        ''' sends only start.
        ''' </summary>
        Private startFieldSpecified As Boolean
        Private webserviceidField As Integer
        Private webserviceidFieldSpecified As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' XmlElement, not XmlArray, writes each line as a sibling bookingLines element directly
        ''' inside booking with no wrapper element; IsNullable True writes a Nothing entry as an
        ''' element marked xsi:nil, so array positions survive.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("bookingLines", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>
        Public Property bookingLines() As bookingLine()
            Get
                Return Me.bookingLinesField
            End Get
            Set(ByVal value As bookingLine())
                ' Stores the caller's array reference itself, so later changes to that array show
                ' up in this booking.
                Me.bookingLinesField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property bookingStatusid() As Integer
            Get
                Return Me.bookingStatusidField
            End Get
            Set(ByVal value As Integer)
                Me.bookingStatusidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property created() As Date
            Get
                Return Me.createdField
            End Get
            Set(ByVal value As Date)
                Me.createdField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property createdSpecified() As Boolean
            Get
                Return Me.createdFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.createdFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property customer() As customer
            Get
                Return Me.customerField
            End Get
            Set(ByVal value As customer)
                Me.customerField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property customerName() As String
            Get
                Return Me.customerNameField
            End Get
            Set(ByVal value As String)
                Me.customerNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Brackets escape the VB keyword End; the XML element name stays end.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property [end]() As Date
            Get
                Return Me.endField
            End Get
            Set(ByVal value As Date)
                Me.endField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property endSpecified() As Boolean
            Get
                Return Me.endFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.endFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set(ByVal value As Date)
                Me.lastUpdateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lastUpdateFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property note() As String
            Get
                Return Me.noteField
            End Get
            Set(ByVal value As String)
                Me.noteField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set(ByVal value As String)
                Me.partneridField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property rebooking() As Boolean
            Get
                Return Me.rebookingField
            End Get
            Set(ByVal value As Boolean)
                Me.rebookingField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property resource() As resource
            Get
                Return Me.resourceField
            End Get
            Set(ByVal value As resource)
                Me.resourceField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property start() As Date
            Get
                Return Me.startField
            End Get
            Set(ByVal value As Date)
                Me.startField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property startSpecified() As Boolean
            Get
                Return Me.startFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.startFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds one customer with a nested contact, an enabled flag, consent and reminder flags, an
    ''' optional parent customer and identifiers.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class customer

        ''' <summary>
        ''' Nested contact object; Nothing omits the element.
        ''' </summary>
        Private contactField As contact
        Private enabledField As Boolean
        ''' <summary>
        ''' Neither consent flag has a Specified companion, so both are always sent, and an unset
        ''' customer sends False for each, which the XML cannot distinguish from an explicit False.
        ''' </summary>
        Private gdprMailAcceptField As Boolean
        Private gdprSmsAcceptField As Boolean
        Private lastUpdateField As Date
        Private lastUpdateFieldSpecified As Boolean
        ''' <summary>
        ''' Always written, like noSMSReminder, because neither reminder flag has a Specified
        ''' companion.
        ''' </summary>
        Private noMailReminderField As Boolean
        Private noSMSReminderField As Boolean
        ''' <summary>
        ''' A customer can nest another customer, which can nest another; the chain must end in
        ''' Nothing, because a chain that loops back makes XmlSerializer throw a circular-reference
        ''' error.
        ''' </summary>
        Private parentField As customer
        Private partneridField As String
        ''' <summary>
        ''' Unlike category, timeslice, booking and serviceResource, customer's webserviceid has no
        ''' Specified flag, so it is always written, as 0 when never set.
        ''' </summary>
        Private webserviceidField As Integer

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property contact() As contact
            Get
                Return Me.contactField
            End Get
            Set(ByVal value As contact)
                Me.contactField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property enabled() As Boolean
            Get
                Return Me.enabledField
            End Get
            Set(ByVal value As Boolean)
                Me.enabledField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property gdprMailAccept() As Boolean
            Get
                Return Me.gdprMailAcceptField
            End Get
            Set(ByVal value As Boolean)
                Me.gdprMailAcceptField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property gdprSmsAccept() As Boolean
            Get
                Return Me.gdprSmsAcceptField
            End Get
            Set(ByVal value As Boolean)
                Me.gdprSmsAcceptField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property lastUpdate() As Date
            Get
                Return Me.lastUpdateField
            End Get
            Set(ByVal value As Date)
                Me.lastUpdateField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property lastUpdateSpecified() As Boolean
            Get
                Return Me.lastUpdateFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.lastUpdateFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property noMailReminder() As Boolean
            Get
                Return Me.noMailReminderField
            End Get
            Set(ByVal value As Boolean)
                Me.noMailReminderField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property noSMSReminder() As Boolean
            Get
                Return Me.noSMSReminderField
            End Get
            Set(ByVal value As Boolean)
                Me.noSMSReminderField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property parent() As customer
            Get
                Return Me.parentField
            End Get
            Set(ByVal value As customer)
                Me.parentField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set(ByVal value As String)
                Me.partneridField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs a booking's webserviceid with a status id. Both are plain integers without Specified
    ''' flags, so both are always written; for example, bookingWebserviceid = 7 with the status left
    ''' unset sends 7 and 0.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class bookingStatus

        Private bookingStatusidField As Integer
        Private bookingWebserviceidField As Integer

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property bookingStatusid() As Integer
            Get
                Return Me.bookingStatusidField
            End Get
            Set(ByVal value As Integer)
                Me.bookingStatusidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property bookingWebserviceid() As Integer
            Get
                Return Me.bookingWebserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.bookingWebserviceidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Base of the three message kinds. It can also be instantiated directly, and its XmlInclude
    ''' list lets the serializer accept warningMessage, infoMessage or errorMessage wherever
    ''' abstractMessage is declared, marking the element with xsi:type.
    ''' </summary>
    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(warningMessage)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(infoMessage)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(errorMessage)),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class abstractMessage

        ''' <summary>
        ''' The only data any message carries. The subclasses add no fields, so the kind of message
        ''' is carried solely by its runtime type and by which response member holds it.
        ''' </summary>
        Private messageField As String

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set(ByVal value As String)
                Me.messageField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds no members; its type alone marks the text as a warning, and defaultResponse.warnings
    ''' only accepts this type.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class warningMessage
        Inherits abstractMessage

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Adds no members; defaultResponse.infos is typed to this class, so messages from that array
    ''' always arrive as infoMessage.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class infoMessage
        Inherits abstractMessage

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Adds no members; defaultResponse.error holds one instance of it.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class errorMessage
        Inherits abstractMessage

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Common base of the response classes, carrying ok, dontRetry, one error and the infos and
    ''' warnings arrays. The XmlInclude list lets a reply declared as defaultResponse be read as its
    ''' specific type by xsi:type; a new subclass left out of the list fails with an unexpected-type
    ''' error when serialized through the base type.
    ''' </summary>
    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(availabilityResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(hipCustomerLookupResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(createOrUpdateBookingResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(resourceResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(createOrUpdateSerivceResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(serviceResourceResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(syncTriggerResponse)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(lookupBookingResponse)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(bookingResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(absenceResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(valueObject)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(bookingStatusResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(categoryResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(createOrUpdateBookingCompanyResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(serviceResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(customerResp)),
     System.Xml.Serialization.XmlIncludeAttribute(GetType(createOrUpdateItemResp)),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class defaultResponse

        ''' <summary>
        ''' Always written with no Specified flag, so a response that never set it sends False, and
        ''' a missing element on reading also yields False.
        ''' </summary>
        Private dontRetryField As Boolean
        ''' <summary>
        ''' A single error, not an array; Nothing omits the element.
        ''' </summary>
        Private errorField As errorMessage
        Private infosField() As infoMessage
        ''' <summary>
        ''' Always written; because a missing element also reads as False, a False here can come
        ''' from either an explicit value or an absent element.
        ''' </summary>
        Private okField As Boolean
        Private warningsField() As warningMessage

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property dontRetry() As Boolean
            Get
                Return Me.dontRetryField
            End Get
            Set(ByVal value As Boolean)
                Me.dontRetryField = value
            End Set
        End Property

        ''' <summary>
        ''' Brackets escape the VB keyword Error; the XML element name stays error.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property [error]() As errorMessage
            Get
                Return Me.errorField
            End Get
            Set(ByVal value As errorMessage)
                Me.errorField = value
            End Set
        End Property

        ''' <summary>
        ''' Items are written as repeated infos elements with no wrapper; without IsNullable a
        ''' Nothing entry is skipped instead of being written as nil, so positions are not kept.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("infos", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property infos() As infoMessage()
            Get
                Return Me.infosField
            End Get
            Set(ByVal value As infoMessage())
                Me.infosField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property ok() As Boolean
            Get
                Return Me.okField
            End Get
            Set(ByVal value As Boolean)
                Me.okField = value
            End Set
        End Property

        ''' <summary>
        ''' Same layout as infos: repeated warnings elements with no wrapper, each holding one
        ''' warningMessage's text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("warnings", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property warnings() As warningMessage()
            Get
                Return Me.warningsField
            End Get
            Set(ByVal value As warningMessage())
                Me.warningsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one nested availability object to the common response members; Nothing omits the
    ''' element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class availabilityResp
        Inherits defaultResponse

        Private availabilityField As availability

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property availability() As availability
            Get
                Return Me.availabilityField
            End Get
            Set(ByVal value As availability)
                Me.availabilityField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds bookingCompanyid, eventid and name to the common response members.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class hipCustomerLookupResp
        Inherits defaultResponse

        ''' <summary>
        ''' Neither this nor eventid has a Specified flag, so after reading, 0 can come from either
        ''' a sent 0 or an absent element.
        ''' </summary>
        Private bookingCompanyidField As Integer
        Private eventidField As Integer
        Private nameField As String

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property bookingCompanyid() As Integer
            Get
                Return Me.bookingCompanyidField
            End Get
            Set(ByVal value As Integer)
                Me.bookingCompanyidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property eventid() As Integer
            Get
                Return Me.eventidField
            End Get
            Set(ByVal value As Integer)
                Me.eventidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property name() As String
            Get
                Return Me.nameField
            End Get
            Set(ByVal value As String)
                Me.nameField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class createOrUpdateBookingResp
        Inherits defaultResponse

        ''' <summary>
        ''' Always written, like webserviceResourceid and webserviceid; none of the three has a
        ''' Specified flag.
        ''' </summary>
        Private webserviceCustomeridField As Integer
        Private webserviceResourceidField As Integer
        ''' <summary>
        ''' Held as an array of idPair objects rather than plain integers.
        ''' </summary>
        Private webserviceServiceidsField() As idPair
        Private webserviceidField As Integer

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceCustomerid() As Integer
            Get
                Return Me.webserviceCustomeridField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceCustomeridField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceResourceid() As Integer
            Get
                Return Me.webserviceResourceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceResourceidField = value
            End Set
        End Property

        ''' <summary>
        ''' Same layout as booking.bookingLines: sibling webserviceServiceids elements with no
        ''' wrapper, and a Nothing entry is written as xsi:nil so positions are kept.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("webserviceServiceids", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>
        Public Property webserviceServiceids() As idPair()
            Get
                Return Me.webserviceServiceidsField
            End Get
            Set(ByVal value As idPair())
                Me.webserviceServiceidsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one nested resource object to the common response members; Nothing omits the element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class resourceResp
        Inherits defaultResponse

        Private resourceField As resource

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property resource() As resource
            Get
                Return Me.resourceField
            End Get
            Set(ByVal value As resource)
                Me.resourceField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds an array of idPair objects and an integer webserviceid to the common response members.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class createOrUpdateSerivceResp
        Inherits defaultResponse

        Private categoryIdPairField() As idPair
        Private webserviceidField As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Repeated categoryIdPair elements with no wrapper; IsNullable True keeps Nothing entries
        ''' as xsi:nil elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("categoryIdPair", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=True)>
        Public Property categoryIdPair() As idPair()
            Get
                Return Me.categoryIdPairField
            End Get
            Set(ByVal value As idPair())
                Me.categoryIdPairField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one nested serviceResource object to the common response members; Nothing omits the
    ''' element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class serviceResourceResp
        Inherits defaultResponse

        Private serviceResourceField As serviceResource

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property serviceResource() As serviceResource
            Get
                Return Me.serviceResourceField
            End Get
            Set(ByVal value As serviceResource)
                Me.serviceResourceField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Links a service and a resource by their webservice ids and has its own optional
    ''' webserviceid. Example: webserviceResourceid = 3 and webserviceServiceid = 5 with the flag
    ''' left False sends both link ids and no webserviceid element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class serviceResource

        Private partneridField As String
        ''' <summary>
        ''' Always written, like webserviceServiceid, so a link whose ids were never set sends 0 for
        ''' both.
        ''' </summary>
        Private webserviceResourceidField As Integer
        Private webserviceServiceidField As Integer
        Private webserviceidField As Integer
        Private webserviceidFieldSpecified As Boolean

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property partnerid() As String
            Get
                Return Me.partneridField
            End Get
            Set(ByVal value As String)
                Me.partneridField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceResourceid() As Integer
            Get
                Return Me.webserviceResourceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceResourceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceServiceid() As Integer
            Get
                Return Me.webserviceServiceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceServiceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property webserviceidSpecified() As Boolean
            Get
                Return Me.webserviceidFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.webserviceidFieldSpecified = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one integer count to the common response members; it is always written, so 0 is sent
    ''' when never set.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class syncTriggerResponse
        Inherits defaultResponse

        Private createdEventCountField As Integer

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property createdEventCount() As Integer
            Get
                Return Me.createdEventCountField
            End Get
            Set(ByVal value As Integer)
                Me.createdEventCountField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds displayInfo, an optional startTime and a webserviceid to the common response members.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class lookupBookingResponse
        Inherits defaultResponse

        Private displayInfoField As String
        Private startTimeField As Date
        ''' <summary>
        ''' startTime is only written when this is True, while webserviceid below has no such flag
        ''' and is always written.
        ''' </summary>
        Private startTimeFieldSpecified As Boolean
        Private webserviceidField As Integer

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property displayInfo() As String
            Get
                Return Me.displayInfoField
            End Get
            Set(ByVal value As String)
                Me.displayInfoField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property startTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set(ByVal value As Date)
                Me.startTimeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>
        Public Property startTimeSpecified() As Boolean
            Get
                Return Me.startTimeFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.startTimeFieldSpecified = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set(ByVal value As Integer)
                Me.webserviceidField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one nested booking, with its customer, resource and lines, to the common response
    ''' members; Nothing omits the element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class bookingResp
        Inherits defaultResponse

        Private bookingField As booking

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property booking() As booking
            Get
                Return Me.bookingField
            End Get
            Set(ByVal value As booking)
                Me.bookingField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Adds one nested absence object to the common response members; Nothing omits the element.
    ''' </summary>
    <System.SerializableAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),
     System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Class absenceResp
        Inherits defaultResponse

        Private absenceField As absence

        Public Sub New()
        End Sub

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public Property absence() As absence
            Get
                Return Me.absenceField
            End Get
            Set(ByVal value As absence)
                Me.absenceField = value
            End Set
        End Property
    End Class

End Namespace
