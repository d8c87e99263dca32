''' <summary>
''' Custom property attributes for use in forms and supporting (Your house of cards)
''' </summary>
Public Class ALTALIOAttribute
    Inherits System.Attribute


#Region "Class variable"
    ''' <summary>
    ''' Set only through a constructor. The PropertyType property has no setter and no alias, so a
    ''' named attribute argument cannot change it.
    ''' </summary>
    Private mPropertyType As PropertyType
    ''' <summary>
    ''' Stored as given. The all-optional constructor defaults it to an empty string, and the others
    ''' take it as passed, Nothing included.
    ''' </summary>
    Private mFormat As String
    ''' <summary>
    ''' One value sits behind Width, ColumnPos, DataPosition, Translate, MaxLength, FieldLength and
    ''' VisibleIndex, so setting any of them as a named argument overwrites the rest. With Width:=80
    ''' and MaxLength:=20 on one attribute, every one of them reads back whichever was assigned
    ''' last.
    ''' </summary>
    Private mWidth As Integer
    ''' <summary>
    ''' One value sits behind Name, Caption, Text, DataText, DisplayName, Alias and ALTALIOCaption.
    ''' Name itself is read-only, so a caption given by name goes in through one of the others; for
    ''' example, Caption:="Customer" makes Name return "Customer".
    ''' </summary>
    Private mName As String

    ''' <summary>
    ''' Also writable through the Readonly property. The constructors that don't take it leave it
    ''' False.
    ''' </summary>
    Private mReadonly As Boolean
    ''' <summary>
    ''' Backs both Editable, which is read-only, and EditControl, the writable way to set it by
    ''' name.
    ''' </summary>
    Private mEditable As Boolean
    ''' <summary>
    ''' Starts True. The chained constructors never assign it, so only the all-optional constructor
    ''' or a Save, Persistent, Updatable or Insert named argument can make it False.
    ''' </summary>
    Private mSaveable As Boolean = True
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Same as the six-argument form with Readonly and Editable False.
    ''' </summary>
    Public Sub New(ByVal PropertyType As PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Name As String)
        Me.New(PropertyType, Format, Width, Name, False, False)
    End Sub

    Public Sub New(ByVal PropertyType As PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Name As String, ByVal [Readonly] As Boolean)
        Me.New(PropertyType, Format, Width, Name, [Readonly], False)
    End Sub

    ''' <summary>
    ''' Every other constructor ends here. It sets all fields but mSaveable, which keeps its
    ''' initializer unless the caller sets it afterwards.
    ''' </summary>
    Public Sub New(ByVal PropertyType As PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Name As String, ByVal [Readonly] As Boolean, ByVal Editable As Boolean)
        mPropertyType = PropertyType
        mFormat = Format
        mWidth = Width
        mName = Name
        mReadonly = [Readonly]
        mEditable = Editable
    End Sub

    ''' <summary>
    ''' The form DRANEVEXAttribute hands on: the caption with the number and class of its text.
    ''' </summary>
    Public Sub New(ByVal PropertyType As PropertyType, ByVal Format As String, ByVal Width As Integer, ByVal Name As String, ByVal MessageID As Integer, ByVal [Object] As String)
        ' MessageID and Object are accepted and dropped, so the attribute ends up as the
        ' four-argument form: not read-only, not editable, Saveable True.
        Me.New(PropertyType, Format, Width, Name, False, False)
    End Sub

    ''' <summary>
    ''' Every argument may be left out; Saveable False keeps a Native property out of the standard values.
    ''' </summary>
    Public Sub New(Optional ByVal PropertyType As PropertyType = PropertyType.Native, Optional ByVal Format As String = "", Optional ByVal Width As Integer = 100, Optional ByVal Name As String = "", Optional ByVal [Readonly] As Boolean = False, Optional ByVal Editable As Boolean = False, Optional ByVal Saveable As Boolean = True)
        ' Saveable is written after the chained call because that call leaves mSaveable at its
        ' True initializer. With no arguments the attribute is Native, with an empty format, width
        ' 100 and an empty name.
        Me.New(PropertyType, Format, Width, Name, [Readonly], Editable)
        mSaveable = Saveable
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property Editable() As Boolean
        Get
            Return mEditable
        End Get
    End Property

    Public ReadOnly Property PropertyType() As PropertyType
        Get
            Return mPropertyType
        End Get
    End Property
    Public Property Format() As String
        Get
            Return mFormat
        End Get
        Set(ByVal value As String)
            mFormat = value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public Property [Readonly]() As Boolean
        Get
            Return mReadonly
        End Get
        Set(ByVal value As Boolean)
            mReadonly = value
        End Set
    End Property

    Public ReadOnly Property Saveable() As Boolean
        Get
            Return mSaveable
        End Get
    End Property
    ''' <summary>
    ''' Link and UseValue are stored on their own, default to False and are not touched by any
    ''' constructor.
    ''' </summary>
    Public Property Link As Boolean
    Public Property UseValue As Boolean

    ' The names the business classes give these values when they set them by name.
    Public Property Caption() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property Text() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property DataText() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property [Alias]() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property ColumnPos() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property DataPosition() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property Translate() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property MaxLength() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property ALTALIOCaption() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property FieldLength() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property VisibleIndex() As Integer
        Get
            Return mWidth
        End Get
        Set(ByVal value As Integer)
            mWidth = value
        End Set
    End Property
    Public Property EditControl() As Boolean
        Get
            Return mEditable
        End Get
        Set(ByVal value As Boolean)
            mEditable = value
        End Set
    End Property
    ''' <summary>
    ''' Save, Persistent, Updatable and Insert all read and write mSaveable, the same value Saveable
    ''' returns, so giving two of them opposite values leaves only one of them in effect.
    ''' </summary>
    Public Property Save() As Boolean
        Get
            Return mSaveable
        End Get
        Set(ByVal value As Boolean)
            mSaveable = value
        End Set
    End Property
    Public Property Persistent() As Boolean
        Get
            Return mSaveable
        End Get
        Set(ByVal value As Boolean)
            mSaveable = value
        End Set
    End Property
    Public Property Updatable() As Boolean
        Get
            Return mSaveable
        End Get
        Set(ByVal value As Boolean)
            mSaveable = value
        End Set
    End Property
    Public Property Insert() As Boolean
        Get
            Return mSaveable
        End Get
        Set(ByVal value As Boolean)
            mSaveable = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Custom class attributes intended for type descriptors and property collections
''' </summary>
Public Class ALTALIOClassAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' The four values are held as given; nothing in this class parses DefaultColumns or
    ''' DefaultSort.
    ''' </summary>
    Private mDefaultColumns As String
    Private mDefaultSort As String
    Private mLocalizedClassName As String
    Private mLocalizedPluralClassName As String

    ''' <summary>
    ''' With a single argument, VB picks this overload over the next one, which would need its
    ''' optional DefaultSort filled in; either way DefaultSort stays Nothing.
    ''' </summary>
    Public Sub New(ByVal DefaultColumns As String)
        mDefaultColumns = DefaultColumns
    End Sub

    Public Sub New(ByVal DefaultColumns As String, Optional ByVal DefaultSort As String = Nothing)
        mDefaultColumns = DefaultColumns
        mDefaultSort = DefaultSort
    End Sub

    ''' <summary>
    ''' The only constructor that sets the localized names. Otherwise they are Nothing unless
    ''' DataText or DataTextPlural is given by name.
    ''' </summary>
    Public Sub New(ByVal defaultColumns As String, ByVal defaultSort As String, ByVal localizedClassName As String, ByVal LocalizedPluralClassName As String)
        mDefaultColumns = defaultColumns
        mDefaultSort = defaultSort
        mLocalizedClassName = localizedClassName
        mLocalizedPluralClassName = LocalizedPluralClassName
    End Sub

    Public ReadOnly Property DefaultSort() As String
        Get
            Return mDefaultSort
        End Get
    End Property
    Public ReadOnly Property DefaultColumns() As String
        Get
            Return mDefaultColumns
        End Get
    End Property
    Public ReadOnly Property LocalizedClassName() As String
        Get
            Return mLocalizedClassName
        End Get
    End Property
    Public ReadOnly Property LocalizedPluralClassName() As String
        Get
            Return mLocalizedPluralClassName
        End Get
    End Property
    ''' <summary>
    ''' Writable alias of LocalizedClassName, so the singular name can be set as a named argument
    ''' with the shorter constructors.
    ''' </summary>
    Public Property DataText() As String
        Get
            Return mLocalizedClassName
        End Get
        Set(ByVal value As String)
            mLocalizedClassName = value
        End Set
    End Property
    ''' <summary>
    ''' The same for LocalizedPluralClassName.
    ''' </summary>
    Public Property DataTextPlural() As String
        Get
            Return mLocalizedPluralClassName
        End Get
        Set(ByVal value As String)
            mLocalizedPluralClassName = value
        End Set
    End Property
End Class
