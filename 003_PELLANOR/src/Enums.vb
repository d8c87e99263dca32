''' <summary>
''' How a property of a data object is shown and handled: Native values are saved as they are,
''' Identity is the object's key, and ALTALIOObject holds another data object whose properties are
''' listed beside its own. The other names are these three under the names the business classes use.
''' </summary>
Public Enum PropertyType
    Native = 0
    Identity = 1
    ALTALIOObject = 2
    AggregatedObject = ALTALIOObject
    AltalioClass = ALTALIOObject
    ArrayListView = ALTALIOObject
    AsObject = ALTALIOObject
    BindingList = ALTALIOObject
    Child = ALTALIOObject
    ChildClass = ALTALIOObject
    ChildList = ALTALIOObject
    Children = ALTALIOObject
    [Class] = ALTALIOObject
    Collection = ALTALIOObject
    CollectionObject = ALTALIOObject
    ComplexType = ALTALIOObject
    ComplexTypes = ALTALIOObject
    Component = ALTALIOObject
    HasOne = ALTALIOObject
    jsList = ALTALIOObject
    Link = ALTALIOObject
    Linked = ALTALIOObject
    LinkedProperty = ALTALIOObject
    List = ALTALIOObject
    ListChild = ALTALIOObject
    liste = ALTALIOObject
    Lookup = ALTALIOObject
    Multi = ALTALIOObject
    Obj = ALTALIOObject
    [Object] = ALTALIOObject
    ObjectBase = ALTALIOObject
    ObjectList = ALTALIOObject
    ObjectPointer = ALTALIOObject
    objectRef = ALTALIOObject
    ObjectReference = ALTALIOObject
    ObjectType = ALTALIOObject
    ObjectValue = ALTALIOObject
    ObjectX = ALTALIOObject
    DraneVex = ALTALIOObject
    LinkedObject = ALTALIOObject
    IDAttribute = ALTALIOObject
    LinkLocked = ALTALIOObject
    oList = ALTALIOObject
    OneToMany = ALTALIOObject
    OneToOne = ALTALIOObject
    Parent = ALTALIOObject
    pObject = ALTALIOObject
    Pointer = ALTALIOObject
    Propertyobject = ALTALIOObject
    ptObjekt = ALTALIOObject
    ReadSingleObject = ALTALIOObject
    referance = ALTALIOObject
    Reference = ALTALIOObject
    Related = ALTALIOObject
    SmartList = ALTALIOObject
    SmartListType = ALTALIOObject
    SmoObject = ALTALIOObject
    SubCollection = ALTALIOObject
    TypeObject = ALTALIOObject
    TypeObjectReference = ALTALIOObject
    TypeReference = ALTALIOObject
    ValueObject = ALTALIOObject
    Aut = Identity
    Key = Identity
    All = Native
    AllObjectStates = Native
    Any = Native
    APIMON = Native
    AsString = Native
    Blank = Native
    [Char] = Native
    Combo = Native
    NumericTextBox = Native
    StringField = Native
    StringL = Native
    Combobox = Native
    Count = Native
    Data = Native
    [Decimal] = Native
    DecimalType = Native
    DecimalValue = Native
    DisplayMe = Native
    EditBeforeSave = Native
    Fixed = Native
    GetOnly = Native
    Hidden = Native
    Int = Native
    [Integer] = Native
    IntegerX = Native
    jsText = Native
    loadonce = Native
    MaxString = Native
    MustHave = Native
    NoAutoCreate = Native
    nofind = Native
    None = Native
    noproperty = Native
    Normal = Native
    SimpleTextBox = Native
    NormalText = Native
    noview = Native
    OptionalProperty = Native
    oString = Native
    pInteger = Native
    Popup = Native
    [Property] = Native
    pString = Native
    ptString = Native
    [ReadOnly] = Native
    ReadWhenNew = Native
    ReadWrite = Native
    RequiredField = Native
    Simple = Native
    SimpleType = Native
    SingleValue = Native
    SmoString = Native
    Standard = Native
    Str = Native
    [String] = Native
    StringType = Native
    StringX = Native
    Tab = Native
    TabularData = Native
    [Text] = Native
    Textbox = Native
    TextSearch = Native
    TString = Native
    TypeInt = Native
    TypeNormal = Native
    TypeString = Native
    Update = Native
    Value = Native
    VarChar = Native
    Visible = Native
End Enum

''' <summary>
''' How a filter rule joins the ones before it.
''' </summary>
Public Enum FilterOperation
    [And] = 0
    [Or] = 1
    None = [And]
    [Nothing] = [And]
    NotEquals = [And]
    LessThan = [And]
End Enum

''' <summary>
''' When an imported field overwrites the value already there.
''' </summary>
Public Enum WhenToUpdate
    Always = 0
    NoBlanks = 1
    ReceivingEmpty = 2
End Enum

''' <summary>
''' The outcome of taking a Lock: got it, someone else holds it, or the database could not be reached.
''' </summary>
Public Enum LockResult
    OK = 0
    AllreadyLocked = 1
    SqlConnectionProblem = 2
    Success = OK
    Free = OK
    Locked = AllreadyLocked
    LockUnavailableTemporary = AllreadyLocked
    LockFailedAllreadyLocked = AllreadyLocked
    LockAlreadyExists = AllreadyLocked
    HasBeenAlreadyLocked = AllreadyLocked
    CurrentlyLocked = AllreadyLocked
    Busy = AllreadyLocked
    AlreadyLocked = AllreadyLocked
    Failed = SqlConnectionProblem
    SqlError = SqlConnectionProblem
    LockUnavailblePermanent = SqlConnectionProblem
End Enum

''' <summary>
''' The kind of object a Lock row is for (column OT of the Locking table).
''' </summary>
Public Enum LockObjectType
    Server = 0
    [Module] = 1
    ZALE = 2
    WebJournal = 3
    SystemObject = 4
    Lock = 5
    Import = 6
    FullSaleProcess = 7
    AutoJournal = 8
    AutoJob = 9
End Enum

''' <summary>
''' The comparison of a rule checked by Misc.CheckRule.
''' </summary>
Public Enum RuleOperator
    None = 0
    Equal = 1
    NotEqual = 2
    LessThan = 3
    MoreThan = 4
    Equals = Equal
    Eq = Equal
    NotEquals = NotEqual
    Nq = NotEqual
    LT = LessThan
    Less = LessThan
    LessThen = LessThan
    More = MoreThan
    GreaterThan = MoreThan
    GreaterThen = MoreThan
    GreatherThan = MoreThan
    GT = MoreThan
End Enum
