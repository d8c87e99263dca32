' Defines the XML message shapes exchanged with the booking web service.
' System.Xml.Serialization.XmlSerializer reads and writes them; they have no logic of their own.
' Every class is a plain property bag: each public property wraps one private field, and its
' attributes set the element name, the namespace form and whether the value is written at all.
' Data nests by composition: a search result holds customers, each customer holds bookings and
' notes, an absence code holds a pay type, and a booking company holds a contact that holds up to
' four addresses. Value-type members paired with an XxxSpecified flag are written only when that
' flag is True, so callers must set both.
Namespace no.hiptime
    
    ''' <summary>
    ''' Login payload that identifies the caller by a numeric company id plus password and version
    ''' strings. Every type in this namespace shares these class attributes. XmlType places the type
    ''' in the service's XML namespace, and Serializable also permits field-based runtime
    ''' serialization. DebuggerStepThrough makes the debugger step over the accessors, and
    ''' DesignerCategory("code") opens the class as code. XmlSerializer needs the implicit public
    ''' parameterless constructor, so a constructor with parameters must be accompanied by an
    ''' explicit empty one.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class credentials
        
        ''' <summary>
        ''' Integer with no bookingCompanyidSpecified partner, so it is written on every
        ''' serialization. An instance that was never assigned sends
        ''' &lt;bookingCompanyid&gt;0&lt;/bookingCompanyid&gt; instead of omitting the element.
        ''' </summary>
        Private bookingCompanyidField As Integer
        
        ''' <summary>
        ''' Reference-typed members like this one need no Specified flag, because XmlSerializer
        ''' omits the element when the value is Nothing. An empty string is written as an empty
        ''' element, so Nothing and "" are not interchangeable on the wire.
        ''' </summary>
        Private passwordField As String
        
        Private versionField As String
        
        ''' <summary>
        ''' XmlElement gives no name, so the element name is taken from the property name, and
        ''' renaming this property changes the XML that is sent. Unqualified means the child element
        ''' carries no namespace, even though the enclosing type is namespaced.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property bookingCompanyid() As Integer
            Get
                Return Me.bookingCompanyidField
            End Get
            Set
                ' Setters store the value without checks, so negative ids or Nothing reach the XML
                ' unchanged. Any validation has to happen before assignment.
                Me.bookingCompanyidField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Short note shown with a customer in lookup results, pairing free text with a partnerid
    ''' string. Both members are strings, so either one is left out of the XML when it is Nothing.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class lookupCustomerNote
        
        Private noteField As String
        
        ''' <summary>
        ''' Kept as a String rather than a number, so leading zeros or non-digit characters survive
        ''' a round trip unchanged.
        ''' </summary>
        Private partneridField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property note() As String
            Get
                Return Me.noteField
            End Get
            Set
                Me.noteField = value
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
    End Class
    
    ''' <summary>
    ''' One booking inside a customer lookup. XmlSerializer cannot mark a value type as missing on
    ''' its own, so bookingDate, end and start each have a companion Boolean. Each is written only
    ''' when its XxxSpecified is True. After deserialization, that flag tells whether the element
    ''' was present at all.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class lookupBooking
        
        Private bookingDateField As Date
        
        ''' <summary>
        ''' Backing store for bookingDateSpecified, and it starts False. Setting bookingDate alone
        ''' is therefore not enough: with bookingDate = Date.Today but this flag still False, the
        ''' serialized booking has no &lt;bookingDate&gt; element.
        ''' </summary>
        Private bookingDateFieldSpecified As Boolean
        
        Private endField As Integer
        
        Private endFieldSpecified As Boolean
        
        Private partneridField As String
        
        Private serviceNameField As String
        
        Private startField As Integer
        
        Private startFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property bookingDate() As Date
            Get
                Return Me.bookingDateField
            End Get
            Set
                Me.bookingDateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. XmlSerializer finds it by the naming
        ''' pattern of property name plus "Specified" and uses it to decide whether bookingDate is
        ''' written. When reading a document that contains &lt;bookingDate&gt;, it sets the flag to
        ''' True. Renaming either property breaks the pairing without any compile error.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property bookingDateSpecified() As Boolean
            Get
                Return Me.bookingDateFieldSpecified
            End Get
            Set
                Me.bookingDateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Square brackets escape the Visual Basic keyword End. The element name is still plain
        ''' "end", taken from the property name without the brackets.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property [end]() As Integer
            Get
                Return Me.endField
            End Get
            Set
                Me.endField = value
            End Set
        End Property
        
        ''' <summary>
        ''' On read, a missing &lt;end&gt; leaves end at 0 with endSpecified False, while
        ''' &lt;end&gt;0&lt;/end&gt; gives 0 with endSpecified True. Only this flag separates the
        ''' two cases.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property endSpecified() As Boolean
            Get
                Return Me.endFieldSpecified
            End Get
            Set
                Me.endFieldSpecified = value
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
        Public Property serviceName() As String
            Get
                Return Me.serviceNameField
            End Get
            Set
                Me.serviceNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Paired with startSpecified in the same way as end: assign startSpecified = True together
        ''' with start, or the value is dropped when the booking is sent.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property start() As Integer
            Get
                Return Me.startField
            End Get
            Set
                Me.startField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property startSpecified() As Boolean
            Get
                Return Me.startFieldSpecified
            End Get
            Set
                Me.startFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Customer record returned by a lookup. It combines contact details, one set of child fields
    ''' and two repeating collections. bookings and notes are arrays of the small types above; they
    ''' start as Nothing and are serialized flat, with no wrapper element around the items.
    ''' contactType is the only value-type member here and is paired with contactTypeSpecified.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class lookupCustomer
        
        Private addressField As String
        
        ''' <summary>
        ''' Fixed-size array, so adding a booking means building a larger array (for example with
        ''' ReDim Preserve) and assigning it back through the bookings property. Holds Nothing until
        ''' it is assigned.
        ''' </summary>
        Private bookingsField() As lookupBooking
        
        Private childFirstNameField As String
        
        Private childLastNameField As String
        
        Private childMobPhoneField As String
        
        ''' <summary>
        ''' childPartnerid, childFirstName, childLastName and childMobPhone are plain strings
        ''' directly on the customer element, not a nested object, so one customer carries at most
        ''' one child's details.
        ''' </summary>
        Private childPartneridField As String
        
        Private cityField As String
        
        Private contactPersonField As String
        
        ''' <summary>
        ''' Integer code that is sent only when contactTypeSpecified is also True. Assigning
        ''' contactType = 2 without the flag sends nothing.
        ''' </summary>
        Private contactTypeField As Integer
        
        Private contactTypeFieldSpecified As Boolean
        
        Private emailField As String
        
        Private firstNameField As String
        
        Private lastNameField As String
        
        Private notesField() As lookupCustomerNote
        
        Private orgnoField As String
        
        Private partneridField As String
        
        Private phoneField As String
        
        Private zipField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each array item becomes its own &lt;bookings&gt; element directly inside the customer
        ''' element, so three bookings produce three sibling &lt;bookings&gt; elements and no
        ''' container. IsNullable:=true writes a Nothing entry as &lt;bookings xsi:nil="true"/&gt;
        ''' rather than skipping it. That keeps the item count the same after a round trip.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("bookings", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property bookings() As lookupBooking()
            Get
                Return Me.bookingsField
            End Get
            Set
                Me.bookingsField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property childFirstName() As String
            Get
                Return Me.childFirstNameField
            End Get
            Set
                Me.childFirstNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property childLastName() As String
            Get
                Return Me.childLastNameField
            End Get
            Set
                Me.childLastNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property childMobPhone() As String
            Get
                Return Me.childMobPhoneField
            End Get
            Set
                Me.childMobPhoneField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property childPartnerid() As String
            Get
                Return Me.childPartneridField
            End Get
            Set
                Me.childPartneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property city() As String
            Get
                Return Me.cityField
            End Get
            Set
                Me.cityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property contactPerson() As String
            Get
                Return Me.contactPersonField
            End Get
            Set
                Me.contactPersonField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property contactType() As Integer
            Get
                Return Me.contactTypeField
            End Get
            Set
                Me.contactTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Set to True whenever contactType should appear in the request. XmlSerializer also sets
        ''' it to True when a response contains &lt;contactType&gt;, so check it before treating a 0
        ''' as real.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property contactTypeSpecified() As Boolean
            Get
                Return Me.contactTypeFieldSpecified
            End Get
            Set
                Me.contactTypeFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property firstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same flat layout as bookings: one &lt;notes&gt; element per lookupCustomerNote, with a
        ''' nil element for each Nothing entry.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("notes", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property notes() As lookupCustomerNote()
            Get
                Return Me.notesField
            End Get
            Set
                Me.notesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orgno() As String
            Get
                Return Me.orgnoField
            End Get
            Set
                Me.orgnoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' partnerid also appears on each booking and each note. These types do not check that the
        ''' nested values match the customer's.
        ''' </summary>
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
        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property zip() As String
            Get
                Return Me.zipField
            End Get
            Set
                Me.zipField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Top-level result of a customer search: an array of lookupCustomer plus an event id and a
    ''' timestamp. Only eventid has a Specified flag. timestamp is a Long without one, so it is
    ''' written on every serialization and reads back as 0 when the element is missing, just like a
    ''' real zero.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class hipCustomerSearchResult
        
        ''' <summary>
        ''' Holds Nothing until assigned, so code that loops over customers needs a Nothing check
        ''' first.
        ''' </summary>
        Private customersField() As lookupCustomer
        
        Private eventidField As Integer
        
        Private eventidFieldSpecified As Boolean
        
        Private timestampField As Long
        
        ''' <summary>
        ''' Flattened like the nested collections: each customer is a sibling &lt;customers&gt;
        ''' element. A Nothing entry becomes a nil element that reads back as a Nothing item, so
        ''' loops must also skip Nothing items inside the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("customers", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property customers() As lookupCustomer()
            Get
                Return Me.customersField
            End Get
            Set
                Me.customersField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property eventid() As Integer
            Get
                Return Me.eventidField
            End Get
            Set
                Me.eventidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flag for eventid. With eventid = 5 and this flag False, no &lt;eventid&gt; is written.
        ''' Reading a response sets it True only when &lt;eventid&gt; is present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property eventidSpecified() As Boolean
            Get
                Return Me.eventidFieldSpecified
            End Get
            Set
                Me.eventidFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Long rather than Integer, so larger values fit. A number outside Long's range in the XML
        ''' makes deserialization throw instead of wrapping around.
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
    End Class
    
    ''' <summary>
    ''' Opening-hours entry keyed by the Integer dayInWeek. Six of its value-type members (closesAt,
    ''' lastUpdate, lunchFrom, lunchTo, openFrom, webserviceid) have Specified flags and are sent
    ''' only when flagged. byAppointment and dayInWeek have no flag and are always written, as False
    ''' and 0 when left unset.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class openingHours
        
        ''' <summary>
        ''' Boolean without a flag. An unset instance sends
        ''' &lt;byAppointment&gt;false&lt;/byAppointment&gt;, so this value can never be left out of
        ''' a request.
        ''' </summary>
        Private byAppointmentField As Boolean
        
        Private closesAtField As Date
        
        Private closesAtFieldSpecified As Boolean
        
        ''' <summary>
        ''' Always written, with 0 sent when unassigned. The code places no range on it, so any
        ''' Integer reaches the XML.
        ''' </summary>
        Private dayInWeekField As Integer
        
        Private lastUpdateField As Date
        
        Private lastUpdateFieldSpecified As Boolean
        
        ''' <summary>
        ''' An unflagged Date is not sent, but the field still holds Date.MinValue by default. Code
        ''' reading lunchFrom should check lunchFromSpecified rather than compare against a sentinel
        ''' date.
        ''' </summary>
        Private lunchFromField As Date
        
        Private lunchFromFieldSpecified As Boolean
        
        Private lunchToField As Date
        
        Private lunchToFieldSpecified As Boolean
        
        ''' <summary>
        ''' openFrom, lunchFrom, lunchTo and closesAt are independent fields. Nothing here requires
        ''' openFrom to precede closesAt or the lunch break to lie between them.
        ''' </summary>
        Private openFromField As Date
        
        Private openFromFieldSpecified As Boolean
        
        Private partneridField As String
        
        ''' <summary>
        ''' Read together with webserviceidSpecified: a response sets that flag True only when
        ''' &lt;webserviceid&gt; was present, so a 0 here with the flag False means no id was
        ''' received.
        ''' </summary>
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property byAppointment() As Boolean
            Get
                Return Me.byAppointmentField
            End Get
            Set
                Me.byAppointmentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property closesAt() As Date
            Get
                Return Me.closesAtField
            End Get
            Set
                Me.closesAtField = value
            End Set
        End Property
        
        ''' <summary>
        ''' closesAtSpecified must be True for closesAt to be sent. Each of the other time fields
        ''' has its own flag that works the same way.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property closesAtSpecified() As Boolean
            Get
                Return Me.closesAtFieldSpecified
            End Get
            Set
                Me.closesAtFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property dayInWeek() As Integer
            Get
                Return Me.dayInWeekField
            End Get
            Set
                Me.dayInWeekField = value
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
        Public Property lunchFrom() As Date
            Get
                Return Me.lunchFromField
            End Get
            Set
                Me.lunchFromField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lunchFromSpecified() As Boolean
            Get
                Return Me.lunchFromFieldSpecified
            End Get
            Set
                Me.lunchFromFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lunchTo() As Date
            Get
                Return Me.lunchToField
            End Get
            Set
                Me.lunchToField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property lunchToSpecified() As Boolean
            Get
                Return Me.lunchToFieldSpecified
            End Get
            Set
                Me.lunchToFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property openFrom() As Date
            Get
                Return Me.openFromField
            End Get
            Set
                Me.openFromField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property openFromSpecified() As Boolean
            Get
                Return Me.openFromFieldSpecified
            End Get
            Set
                Me.openFromFieldSpecified = value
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
    ''' Full customer note record with created and lastUpdated timestamps and two integer ids. Each
    ''' of these value-type members is paired with a Specified flag, and note and partnerid are
    ''' strings. It has more members than lookupCustomerNote and is a separate class, so converting
    ''' between the two means copying members one by one.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class customerNote
        
        Private createdField As Date
        
        Private createdFieldSpecified As Boolean
        
        Private lastUpdatedField As Date
        
        Private lastUpdatedFieldSpecified As Boolean
        
        Private noteField As String
        
        Private partneridField As String
        
        ''' <summary>
        ''' The integer in webserviceCustomerid is sent only when webserviceCustomeridSpecified is
        ''' True. After reading, it is 0 with the flag False whenever the element was absent.
        ''' </summary>
        Private webserviceCustomeridField As Integer
        
        Private webserviceCustomeridFieldSpecified As Boolean
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        ''' <summary>
        ''' created and lastUpdated are independent of note: changing note does not touch
        ''' lastUpdated. Any timestamp change must be assigned explicitly, together with its flag.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property created() As Date
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property createdSpecified() As Boolean
            Get
                Return Me.createdFieldSpecified
            End Get
            Set
                Me.createdFieldSpecified = value
            End Set
        End Property
        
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
        Public Property note() As String
            Get
                Return Me.noteField
            End Get
            Set
                Me.noteField = value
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
        Public Property webserviceCustomerid() As Integer
            Get
                Return Me.webserviceCustomeridField
            End Get
            Set
                Me.webserviceCustomeridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property webserviceCustomeridSpecified() As Boolean
            Get
                Return Me.webserviceCustomeridFieldSpecified
            End Get
            Set
                Me.webserviceCustomeridFieldSpecified = value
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
    ''' Pay type as a code and name string pair, nested inside absenceCode. With only reference
    ''' members it needs no Specified flags. An instance whose two strings are both Nothing still
    ''' serializes, as an empty &lt;payType /&gt; element.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class payType
        
        Private codeField As String
        
        Private nameField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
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
    End Class
    
    ''' <summary>
    ''' Absence code made of code, name and partnerid strings, a nested payType object and a
    ''' blockedTime Boolean. blockedTime is always written, webserviceid only with its flag, and
    ''' payType is omitted entirely when Nothing.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class absenceCode
        
        ''' <summary>
        ''' No flag, so an absence code that never had this set is sent with blockedTime false.
        ''' </summary>
        Private blockedTimeField As Boolean
        
        Private codeField As String
        
        Private nameField As String
        
        Private partneridField As String
        
        ''' <summary>
        ''' Holds a reference to a separate payType instance. Several absence codes may share one
        ''' instance, but XmlSerializer writes a full copy of its element for each, and reading
        ''' creates a separate object per absence code.
        ''' </summary>
        Private payTypeField As payType
        
        Private webserviceidField As Integer
        
        Private webserviceidFieldSpecified As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property blockedTime() As Boolean
            Get
                Return Me.blockedTimeField
            End Get
            Set
                Me.blockedTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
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
        
        ''' <summary>
        ''' Property and class share the name payType, and As payType here resolves to the class.
        ''' The element name follows the property, so renaming the property changes the XML element,
        ''' while renaming the class changes only the XML type name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property payType() As payType
            Get
                Return Me.payTypeField
            End Get
            Set
                Me.payTypeField = value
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
    ''' Credential variant that identifies the caller by a licenseNo string instead of the Integer
    ''' bookingCompanyid used in credentials. All three members are strings, so any left as Nothing
    ''' is omitted from the request.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class testingCredentials
        
        Private licenseNoField As String
        
        Private passwordField As String
        
        Private versionField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property licenseNo() As String
            Get
                Return Me.licenseNoField
            End Get
            Set
                Me.licenseNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Company registration record: license number, password, an optional hubId, a drop-in customer
    ''' partnerid and a nested contact that in turn holds addresses. hubId is the only value type
    ''' and is sent only when hubIdSpecified is True.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class bookingCompany
        
        Private contactField As contact
        
        ''' <summary>
        ''' The underscore stays in the element name dropinCustomer_partnerid, because the element
        ''' name copies the property name verbatim.
        ''' </summary>
        Private dropinCustomer_partneridField As String
        
        Private hubIdField As Integer
        
        Private hubIdFieldSpecified As Boolean
        
        Private licenseNoField As String
        
        Private passwordField As String
        
        ''' <summary>
        ''' Serialized as a nested &lt;contact&gt; element with its own children. Nothing omits the
        ''' whole block, including every address under it.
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
        Public Property dropinCustomer_partnerid() As String
            Get
                Return Me.dropinCustomer_partneridField
            End Get
            Set
                Me.dropinCustomer_partneridField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property hubId() As Integer
            Get
                Return Me.hubIdField
            End Get
            Set
                Me.hubIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Flag for hubId: a hubId of 0 is sent only when this is True, and a response without
        ''' &lt;hubId&gt; leaves it False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property hubIdSpecified() As Boolean
            Get
                Return Me.hubIdFieldSpecified
            End Get
            Set
                Me.hubIdFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property licenseNo() As String
            Get
                Return Me.licenseNoField
            End Get
            Set
                Me.licenseNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Person or company contact: names, legal and company names, orgno, email, phone, a birthdate
    ''' and four separate address objects. Only birthdate has a Specified flag. contactType here has
    ''' none and is always written, unlike the optional contactType on lookupCustomer.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class contact
        
        ''' <summary>
        ''' Written only when birthdateSpecified is True, so a contact without a known birthdate
        ''' leaves the flag False instead of sending Date.MinValue.
        ''' </summary>
        Private birthdateField As Date
        
        Private birthdateFieldSpecified As Boolean
        
        Private companyNameField As String
        
        ''' <summary>
        ''' Always serialized, so an unassigned contact sends
        ''' &lt;contactType&gt;0&lt;/contactType&gt;.
        ''' </summary>
        Private contactTypeField As Integer
        
        ''' <summary>
        ''' The four address members are independent. Filling only postAddress leaves the other
        ''' three Nothing and absent from the XML. Assigning one address object to two members is
        ''' allowed and writes its content twice.
        ''' </summary>
        Private deliveryAddressField As address
        
        Private emailField As String
        
        Private firstNameField As String
        
        Private invoiceAddressField As address
        
        Private lastNameField As String
        
        Private legalNameField As String
        
        Private orgnoField As String
        
        Private phoneField As String
        
        Private postAddressField As address
        
        Private visitAddressField As address
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property birthdate() As Date
            Get
                Return Me.birthdateField
            End Get
            Set
                Me.birthdateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property birthdateSpecified() As Boolean
            Get
                Return Me.birthdateFieldSpecified
            End Get
            Set
                Me.birthdateFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property companyName() As String
            Get
                Return Me.companyNameField
            End Get
            Set
                Me.companyNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property contactType() As Integer
            Get
                Return Me.contactTypeField
            End Get
            Set
                Me.contactTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each address property produces its own element named after the property
        ''' (deliveryAddress, invoiceAddress, postAddress, visitAddress), all of the same address
        ''' type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property deliveryAddress() As address
            Get
                Return Me.deliveryAddressField
            End Get
            Set
                Me.deliveryAddressField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property firstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property invoiceAddress() As address
            Get
                Return Me.invoiceAddressField
            End Get
            Set
                Me.invoiceAddressField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property lastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property legalName() As String
            Get
                Return Me.legalNameField
            End Get
            Set
                Me.legalNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property orgno() As String
            Get
                Return Me.orgnoField
            End Get
            Set
                Me.orgnoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postAddress() As address
            Get
                Return Me.postAddressField
            End Get
            Set
                Me.postAddressField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property visitAddress() As address
            Get
                Return Me.visitAddressField
            End Get
            Set
                Me.visitAddressField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Postal address with three free-text lines, a country code, a post city and a post code, all
    ''' strings. This type requires none of them. A Nothing member is omitted, and an empty string
    ''' is written as an empty element.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class address
        
        ''' <summary>
        ''' The three lines are separate elements rather than one multi-line string. Text spread
        ''' over more lines has to be merged into these three before assignment.
        ''' </summary>
        Private addressLine1Field As String
        
        Private addressLine2Field As String
        
        Private addressLine3Field As String
        
        ''' <summary>
        ''' Free text; this type checks neither its length nor its format.
        ''' </summary>
        Private countryCodeField As String
        
        Private postCityField As String
        
        ''' <summary>
        ''' Kept as a String, so postal codes with leading zeros or letters keep their exact form.
        ''' </summary>
        Private postCodeField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property addressLine1() As String
            Get
                Return Me.addressLine1Field
            End Get
            Set
                Me.addressLine1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property addressLine2() As String
            Get
                Return Me.addressLine2Field
            End Get
            Set
                Me.addressLine2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property addressLine3() As String
            Get
                Return Me.addressLine3Field
            End Get
            Set
                Me.addressLine3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property countryCode() As String
            Get
                Return Me.countryCodeField
            End Get
            Set
                Me.countryCodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postCity() As String
            Get
                Return Me.postCityField
            End Get
            Set
                Me.postCityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property postCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
            End Set
        End Property
    End Class
    
End Namespace
