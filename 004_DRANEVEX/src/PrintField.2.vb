' Represents one printable field of a print list as a row in the PrintFields table, holding its
' position, rule fields, font, format, alignment, colour and padding settings. Every property
' setter goes through ChangeProperty and raises a change notification only when ChangeProperty
' returns True; the Field setter also re-runs validation. The base class drives the overridden
' members: InitMe and ClearMe set defaults, FetchMe loads one row from a reader, SaveMe inserts or
' updates the row, and DeleteMe removes it. Only rows whose Section is not null are read as
' fields. A field must have a non-empty Field and a parent list ID above zero before it can be
' saved.
Imports System.Drawing
Imports PELLANOR
Imports System.ComponentModel

Public Class PrintField
    Inherits ObjectBase
    Implements IChild
    Implements IDataErrorInfo
#Region "Properties"

    Private mPadding As PaddingEnum
    Private mTotalLength As Integer
    Private mPaddingChar As Char
    Private mColor As Color
    ''' <summary>
    ''' ID of the owning print list, taken from the parent in the constructor or from the
    ''' PrintListID column on fetch; SaveMe passes it together with mList to ISNullID to get the
    ''' PrintListID it writes.
    ''' </summary>
    Private mListID As Integer
    Private mList As ObjectBase
    Private mField As String
    Private mLeft As Integer
    Private mTop As Integer
    Private mBottom As Integer
    Private mRight As Integer
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Stored as Integer and cast to and from the RuleOperator enum by the property, so the
    ''' database holds the enum's numeric value.
    ''' </summary>
    Private mRuleOperator As Integer
    ''' <summary>
    ''' Section also marks the row as a field rather than a list: FetchMe here reads only rows where
    ''' section is not null.
    ''' </summary>
    Private mSection As Integer
    Private mFontName As String
    Private mSize As Integer
    Private mFontStyle As FontStyle
    Private mFormat As String
    Private mAlign As StringAlignment

    ''' <summary>
    ''' Message returned through IDataErrorInfo.Error; ValidateMe sets it to empty when it finds no
    ''' problem.
    ''' </summary>
    Private mError As String

    ''' <summary>
    ''' Leaves the owning list unset, so SaveMe will reject the field unless a list ID above zero is
    ''' supplied later.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Keeps both the parent's current ID and the parent object itself; SaveMe hands both to
    ''' ISNullID when it writes PrintListID.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        MyBase.Init()
        mListID = Parent.ID
        mList = Parent
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 200, "Felt")> _
    Public Property Field() As String
        Get
            Return mField
        End Get
        Set(ByVal value As String)
            ' Field is the only property that affects validity, so this is the only setter that
            ' calls ValidateMe, and it does so before the notification so listeners already see
            ' the updated IsValid and Error.
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Field")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 50, "Venstre")> _
    Public Property Left() As Integer
        Get
            Return mLeft
        End Get
        Set(ByVal value As Integer)
            ' When ChangeProperty returns False the value is unchanged and no PropertyChange
            ' notification is raised; the other setters follow the same pattern.
            If ChangeProperty(mLeft, value) Then
                OnPropertyChange("Left")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 40, "Topp")> _
    Public Property Top() As Integer
        Get
            Return mTop
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mTop, value) Then
                OnPropertyChange("Top")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 40, "Bunn")> _
    Public Property Bottom() As Integer
        Get
            Return mBottom
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mBottom, value) Then
                OnPropertyChange("Bottom")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 40, "Høyre")> _
    Public Property Right() As Integer
        Get
            Return mRight
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mRight, value) Then
                OnPropertyChange("Right")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 100, "RegelFelt1")> _
    Public Property RuleField1() As String
        Get
            Return mRuleField1
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mRuleField1, value) Then
                OnPropertyChange("RuleField1")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 100, "RegelFelt2")> _
    Public Property RuleField2() As String
        Get
            Return mRuleField2
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mRuleField2, value) Then
                OnPropertyChange("RuleField2")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Regeloperatør")> _
    Public Property RuleOperator() As RuleOperator
        Get
            ' The enum is rebuilt from the stored integer on every read, and the setter compares
            ' the integer form, so setting the same enum value raises no notification.
            Return CType(mRuleOperator, RuleOperator)
        End Get
        Set(ByVal value As RuleOperator)
            If ChangeProperty(mRuleOperator, CInt(value)) Then
                OnPropertyChange("RuleOperator")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Section")> _
    Public Property Section() As Integer
        Get
            Return mSection
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSection, value) Then
                OnPropertyChange("Section")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 80, "Fontnavn")> _
    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mFontName, value) Then
                OnPropertyChange("FontName")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 50, "FontStr.")> _
    Public Property Size() As Integer
        Get
            Return mSize
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSize, value) Then
                OnPropertyChange("Size")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 70, "FontStil")> _
    Public Property FontStyle() As FontStyle
        Get
            Return mFontStyle
        End Get
        Set(ByVal value As FontStyle)
            If ChangeProperty(mFontStyle, value) Then
                OnPropertyChange("FontStyle")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Format")> _
    Public Property Format() As String
        Get
            Return mFormat
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mFormat, value) Then
                OnPropertyChange("Format")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Justering")> _
    Public Property Align() As StringAlignment
        Get
            Return mAlign
        End Get
        Set(ByVal value As StringAlignment)
            If ChangeProperty(mAlign, value) Then
                OnPropertyChange("Align")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Persisted as an ARGB integer by SaveMe and rebuilt with Color.FromArgb in FetchMe.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Text, "", 70, "Farge")> _
    Public Property Color() As Color
        Get
            Return mColor
        End Get
        Set(ByVal value As Color)
            If ChangeProperty(mColor, value) Then
                OnPropertyChange("Color")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Padding, TotalLength and PaddingChar are only stored and loaded in this class; nothing here
    ''' applies them to the printed value.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Text, "", 70, "Padding")> _
    Public Property Padding() As PaddingEnum
        Get
            Return mPadding
        End Get
        Set(ByVal value As PaddingEnum)
            If ChangeProperty(mPadding, value) Then
                OnPropertyChange("Padding")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Totalbredde")> _
    Public Property TotalLength() As Integer
        Get
            Return mTotalLength
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mTotalLength, value) Then
                OnPropertyChange("TotalLength")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Paddingchar")> _
    Public Property PaddingChar() As Char
        Get
            Return mPaddingChar
        End Get
        Set(ByVal value As Char)
            If ChangeProperty(mPaddingChar, value) Then
                OnPropertyChange("PaddingChar")
            End If
        End Set
    End Property

#End Region

#Region "Implement abstract members"
    ''' <summary>
    ''' Resets every setting to the same defaults as InitMe, with an empty Field, so the object ends
    ''' invalid with the empty-field message; unlike InitMe it also zeroes positions, rule operator
    ''' and section explicitly and reports invalidity through SetIsValid.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mField = String.Empty
        mLeft = 0
        mTop = 0
        mBottom = 0
        mRight = 0
        mColor = Color.Black
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mRuleOperator = 0
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        mSection = 0
        mFontName = "Arial"
        mSize = 12
        mFontStyle = System.Drawing.FontStyle.Regular
        mFormat = String.Empty
        mAlign = StringAlignment.Near
        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim Command As SqlClient.SqlCommand

        Command = SqlCon.CreateCommand
        Command.Parameters.AddWithValue("PrintFieldID", mID)
        Command.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"
        ' The connection is opened only if it is closed, and the Finally block closes it whether
        ' the delete succeeds or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Command.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it becomes a WarningException naming
            ' this field and the table extracted from the error text. Any other SqlException is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one row into this object. With no reader it runs its own query over field rows
    ''' (section is not null), appending Filter as an extra AND condition; with a reader it just
    ''' reads the next row, which lets fill walk a shared result set, one call per field.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Command As SqlClient.SqlCommand
            Command = SqlCon.CreateCommand
            Command.CommandText = "Select PrintFieldID, PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, Section, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar from PrintFields where section is not null"
            If Filter <> "" Then Command.CommandText += " and " & Filter
            ' Hent inn rader og fyll ut
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = Command.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader(0)
            mListID = SqlReader(1)
            mField = SqlReader(2)
            mLeft = SqlReader(3)
            mTop = SqlReader(4)
            mBottom = SqlReader(5)
            mRight = SqlReader(6)
            mRuleField1 = SqlReader(7)
            mRuleField2 = SqlReader(8)
            mRuleOperator = SqlReader(9)
            mSection = SqlReader(10)
            mFontName = SqlReader(11)
            mSize = SqlReader(12)
            mFontStyle = SqlReader(13)
            mFormat = SqlReader(14)
            mAlign = SqlReader(15)
            ' The last four columns go through IsNull with a fallback: black's ARGB value for
            ' Color, PaddingEnum.None, 0 and a space; the earlier columns are assigned directly.
            mColor = Color.FromArgb(IsNull(SqlReader(16), Color.Black.ToArgb))
            mPadding = IsNull(SqlReader(17), PaddingEnum.None)
            mTotalLength = IsNull(SqlReader(18), 0)
            mPaddingChar = IsNull(SqlReader(19), " ")
            ' When CloseReader is False the reader stays open after this row so the caller can
            ' continue reading.
            If CloseReader Then SqlReader.Close()
            ' After loading, the object is set to state 0 and marked unchanged, revalidated from
            ' the loaded Field, and listeners are told that the ID and all properties changed.
            SetObjectState(0)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            ' No row left: the reader is closed here regardless of CloseReader, and False tells
            ' the caller to stop.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the starting defaults: empty field and rule fields, black 12-point regular Arial, near
    ''' alignment, no padding with a space as pad character. The object starts invalid with the
    ''' empty-field message, with mIsValid set directly rather than through SetIsValid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        ' Key column name handed to the base class for this table.
        Me.mSqlId = "PrintFieldID"
        mField = String.Empty
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        mFontName = "Arial"
        mColor = Color.Black
        mSize = 12
        mFontStyle = System.Drawing.FontStyle.Regular
        mFormat = String.Empty
        mAlign = StringAlignment.Near
        mError = "Du må angi et felt"

        mIsValid = False
    End Sub

    Protected Overrides Sub SaveMe()
        ' Refuses to save while ValidateMe's rule fails, putting the current error text in the
        ' warning.
        If Not IsValid Then
            Throw New WarningException("PrintFeltet er ikke gyldig" & vbCrLf & mError)
        End If
        ' The owning list's ID must be above zero, so a field whose list is still new with ID 0 is
        ' rejected.
        If ISNullID(mList, mListID) <= 0 Then
            Throw New WarningException("PrintFeltet hører ikke til noen printliste")
        End If

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Command = SqlCon.CreateCommand
        Command.Parameters.AddWithValue("PrintListID", ISNullID(mList, mListID))
        Command.Parameters.AddWithValue("Field", mField)
        Command.Parameters.AddWithValue("Left", mLeft)
        Command.Parameters.AddWithValue("Top", mTop)
        Command.Parameters.AddWithValue("Bottom", mBottom)
        Command.Parameters.AddWithValue("Right", mRight)
        Command.Parameters.AddWithValue("RuleField1", mRuleField1)
        Command.Parameters.AddWithValue("RuleField2", mRuleField2)
        Command.Parameters.AddWithValue("RuleOperator", mRuleOperator)
        Command.Parameters.AddWithValue("Section", mSection)
        Command.Parameters.AddWithValue("FontName", mFontName)
        Command.Parameters.AddWithValue("Size", mSize)
        Command.Parameters.AddWithValue("FontStyle", mFontStyle)
        Command.Parameters.AddWithValue("Format", mFormat)
        Command.Parameters.AddWithValue("Align", mAlign)
        ' Colour is written as a single ARGB integer, the form FetchMe turns back into a Color.
        Command.Parameters.AddWithValue("Color", mColor.ToArgb)
        Command.Parameters.AddWithValue("Padding", mPadding)
        Command.Parameters.AddWithValue("TotalLength", mTotalLength)
        Command.Parameters.AddWithValue("PaddingChar", mPaddingChar)
        ' mID 0 means a new row: the insert returns the generated PrintFieldID through OUTPUT,
        ' which ChangeProperty stores before ID listeners are notified. Otherwise the row is
        ' updated by key; PrintListID is not in the update, so a saved field keeps its list.
        If mID = 0 Then
            Command.CommandText = "Insert into PrintFields (PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, Section, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar) output inserted.PrintFieldID values (@PrintListID, @Field, @Left, @Top, @Bottom, @Right, @RuleField1, @RuleField2, @RuleOperator, @Section, @FontName, @Size, @FontStyle, @Format, @Align, @Color, @Padding, @TotalLength, @PaddingChar)"
            ChangeProperty(mID, Convert.ToInt32(Command.ExecuteScalar))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Command.Parameters.AddWithValue("PrintFieldID", mID)
            Command.CommandText = "Update PrintFields set Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator,Section=@Section,FontName=@FontName,Size=@Size,FontStyle=@FontStyle,Format=@Format,Align=@Align, Color=@Color, Padding=@Padding, TotalLength=@TotalLength, PaddingChar=@PaddingChar where PrintFieldID=@PrintFieldID"
            Command.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

#End Region
    ''' <summary>
    ''' Child-loading entry point: reads the next field row whose PrintListID is Parent's ID,
    ''' leaving the reader open so the next call continues with the following row.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "PrintListID=" & Parent.ID, False)
    End Function

    ''' <summary>
    ''' The only rule is a non-empty Field; the result feeds IsValid, which SaveMe checks, and the
    ''' Error text.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty
        If mField = String.Empty Then
            mError = "Du må angi et felt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column messages are produced; all errors surface through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


End Class
