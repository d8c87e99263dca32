' Holds one field placed on a label layout: its rectangle, font, format, alignment, colour,
' padding, split and orientation settings, plus two rule fields and a rule operator. Every
' property setter passes the new value through the base class's ChangeProperty and raises a change
' notification only when that call returns True. FetchMe loads a row from LabelLayoutFields,
' SaveMe inserts or updates it, and DeleteMe removes it; each opens the shared SqlCon when it is
' closed. The object is valid only while Field is non-empty, and ValidateMe keeps that flag and
' the mError text in step. ReadXml and WriteXml carry the same settings as child elements, with
' enums written by name and the colour as an ARGB integer.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Drawing
Imports PELLANOR

''' <summary>
''' A child business object of a label layout: it reports its validation message through
''' IDataErrorInfo.Error and controls its own XML shape through IXmlSerializable.
''' </summary>
<ALTALIOClass("Field,Left,Top,Right,Bottom,FontName,Size,FontStyle,Format,Align", "Field", "Felt", "Felter")> _
Public Class LabelLayoutField
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild
    Implements IDataErrorInfo
    Implements Xml.Serialization.IXmlSerializable

    'LabelLayoutField
    Private mVertical As Boolean
    Private mSplitString As String
    Private mSplitField As Integer
    Private mPadding As PaddingEnum
    Private mTotalLength As Integer
    Private mPaddingChar As Char
    ''' <summary>
    ''' Kept as a Color in memory but stored as its ARGB integer, both in the database and in XML.
    ''' </summary>
    Private mColor As Color
    ''' <summary>
    ''' Holds the parent layout's ID; it is set together with mLabelLayout by the parent
    ''' constructor, by SetParent, and on fetch from column 1.
    ''' </summary>
    Private mLabelLayoutId As Integer
    Private mLabelLayout As PELLANOR.ObjectBase
    Private mField As String
    Private mLeft As Single
    Private mTop As Single
    Private mBottom As Single
    Private mRight As Single
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Kept as a plain Integer; the RuleOperator property casts it to and from the
    ''' PELLANOR.RuleOperator enum.
    ''' </summary>
    Private mRuleOperator As Integer
    Private mFontName As String
    Private mSize As Single
    Private mFontStyle As FontStyle
    Private mFormat As String
    Private mAlign As StringAlignment
    ''' <summary>
    ''' The current validation message. It is empty when valid and is exposed as
    ''' IDataErrorInfo.Error.
    ''' </summary>
    Private mError As String

    ''' <summary>
    ''' Creates a field with no parent; SetParent must be called before SaveMe, or the save is
    ''' refused with a warning.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Reads Parent.ID at this moment, so the stored parent ID is whatever the layout's ID is when
    ''' the field is created.
    ''' </summary>
    Public Sub New(Parent As LabelLayout)
        Init()
        Me.mLabelLayoutId = Parent.ID
        Me.mLabelLayout = Parent
    End Sub

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 200, "Felt")> _
    Public Property Field() As String
        Get
            Return Me.mField
        End Get
        Set(ByVal Value As String)
            ' Field is the only setter that revalidates, and it does so before notifying, so
            ' listeners already see the new IsValid and Error values.
            If MyBase.ChangeProperty(Me.mField, Value) Then
                ValidateMe()
                MyBase.OnPropertyChange("Field")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 50, "Venstre")> _
    Public Property Left() As Single
        Get
            Return Me.mLeft
        End Get
        Set(ByVal Value As Single)
            If MyBase.ChangeProperty(Me.mLeft, Value) Then
                MyBase.OnPropertyChange("Left")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 40, "Topp")> _
    Public Property Top() As Single
        Get
            Return Me.mTop
        End Get
        Set(ByVal Value As Single)
            If MyBase.ChangeProperty(Me.mTop, Value) Then
                MyBase.OnPropertyChange("Top")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 40, "Bunn")> _
    Public Property Bottom() As Single
        Get
            Return Me.mBottom
        End Get
        Set(ByVal Value As Single)
            If MyBase.ChangeProperty(Me.mBottom, Value) Then
                MyBase.OnPropertyChange("Bottom")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 40, "Høyre")> _
    Public Property Right() As Single
        Get
            Return Me.mRight
        End Get
        Set(ByVal Value As Single)
            If MyBase.ChangeProperty(Me.mRight, Value) Then
                MyBase.OnPropertyChange("Right")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 100, "RegelFelt1")> _
    Public Property RuleField1() As String
        Get
            Return Me.mRuleField1
        End Get
        Set(ByVal Value As String)
            If MyBase.ChangeProperty(Me.mRuleField1, Value) Then
                MyBase.OnPropertyChange("RuleField1")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 100, "RegelFelt2")> _
    Public Property RuleField2() As String
        Get
            Return Me.mRuleField2
        End Get
        Set(ByVal Value As String)
            If MyBase.ChangeProperty(Me.mRuleField2, Value) Then
                MyBase.OnPropertyChange("RuleField2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 100, "Regeloperatør")> _
    Public Property RuleOperator() As PELLANOR.RuleOperator
        Get
            ' The getter converts the stored Integer back to the enum; no range check is made, so
            ' any stored number comes through as is.
            Return CType(Me.mRuleOperator, PELLANOR.RuleOperator)
        End Get
        Set(ByVal Value As PELLANOR.RuleOperator)
            ' The generic form is used because the backing field is an Integer while the property
            ' is an enum.
            If MyBase.ChangeProperty(Of Integer)(Me.mRuleOperator, CInt(Value)) Then
                MyBase.OnPropertyChange("RuleOperator")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 80, "Fontnavn")> _
    Public Property FontName() As String
        Get
            Return Me.mFontName
        End Get

        Set(ByVal Value As String)
            If MyBase.ChangeProperty(Me.mFontName, Value) Then
                MyBase.OnPropertyChange("FontName")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 50, "FontStr.")> _
    Public Property Size() As Single
        Get
            Return Me.mSize
        End Get
        Set(ByVal Value As Single)
            If MyBase.ChangeProperty(Me.mSize, Value) Then
                MyBase.OnPropertyChange("Size")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "FontStil")> _
    Public Property FontStyle() As FontStyle
        Get
            Return Me.mFontStyle
        End Get
        Set(ByVal Value As FontStyle)
            If MyBase.ChangeProperty(Me.mFontStyle, Value) Then
                MyBase.OnPropertyChange("FontStyle")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Format")> _
    Public Property Format() As String
        Get
            Return Me.mFormat
        End Get
        Set(ByVal Value As String)
            If MyBase.ChangeProperty(Me.mFormat, Value) Then
                MyBase.OnPropertyChange("Format")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Justering")> _
    Public Property Align() As StringAlignment
        Get
            Return Me.mAlign
        End Get
        Set(ByVal Value As StringAlignment)
            If MyBase.ChangeProperty(Me.mAlign, Value) Then
                MyBase.OnPropertyChange("Align")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Farge")> _
    Public Property Color() As Color
        Get
            Return Me.mColor
        End Get
        Set(ByVal Value As Color)
            If MyBase.ChangeProperty(Me.mColor, Value) Then
                MyBase.OnPropertyChange("Color")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Padding")> _
  Public Property Padding() As PaddingEnum
        Get
            Return Me.mPadding
        End Get
        Set(ByVal Value As PaddingEnum)
            If MyBase.ChangeProperty(Me.mPadding, Value) Then
                MyBase.OnPropertyChange("Padding")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Totalbredde")> _
    Public Property TotalLength() As Integer
        Get
            Return Me.mTotalLength
        End Get
        Set(value As Integer)
            If MyBase.ChangeProperty(Me.mTotalLength, value) Then
                MyBase.OnPropertyChange("TotalLength")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Paddingchar")> _
    Public Property PaddingChar() As Char
        Get
            Return Me.mPaddingChar
        End Get
        Set(value As Char)
            If MyBase.ChangeProperty(Me.mPaddingChar, value) Then
                MyBase.OnPropertyChange("PaddingChar")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Split på")> _
    Public Property SplitString() As String
        Get
            Return Me.mSplitString
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(Me.mSplitString, value) Then
                MyBase.OnPropertyChange("SplitString")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Split felt")> _
    Public Property SplitField() As Integer
        Get
            Return Me.mSplitField
        End Get
        Set(value As Integer)
            If MyBase.ChangeProperty(Me.mSplitField, value) Then
                MyBase.OnPropertyChange("SplitField")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.None, "", 70, "Vertikal")> _
    Public Property Vertical() As Boolean
        Get
            Return Me.mVertical
        End Get
        Set(value As Boolean)
            If MyBase.ChangeProperty(Me.mVertical, value) Then
                MyBase.OnPropertyChange("Vertical")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resets every setting to its default: zero position, Arial 12 regular, black, near alignment,
    ''' no padding, space padding character. The object is marked invalid because Field becomes
    ''' empty.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        Me.mField = String.Empty
        Me.mLeft = 0
        Me.mTop = 0
        Me.mBottom = 0
        Me.mSplitString = String.Empty
        Me.mVertical = False
        Me.mSplitField = 0
        Me.mRight = 0
        Me.mRuleField1 = String.Empty
        Me.mRuleField2 = String.Empty
        Me.mColor = Color.Black
        Me.mRuleOperator = 0
        Me.mFontName = "Arial"
        Me.mSize = 12
        Me.mFontStyle = FontStyle.Regular
        Me.mFormat = String.Empty
        Me.mAlign = StringAlignment.Near
        Me.mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        ' Preset so Error already explains the invalid state before any validation has run.
        Me.mError = "Du må angi et felt"
        MyBase.SetIsValid(False)
    End Sub

    ''' <summary>
    ''' Deletes this object's row by ID, then always closes the connection in the Finally block,
    ''' whether the delete succeeded or failed.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim sqlCom As SqlCommand = SqlCon.CreateCommand

        sqlCom.Parameters.AddWithValue("LabelLayoutFieldId", mID)
        sqlCom.CommandText = "Delete from LabelLayoutFields where LabelLayoutFieldId=@LabelLayoutFieldId"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            sqlCom.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' whose localized text names this field and the table parsed from the server message;
            ' any other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Works in two modes. With no reader, it runs its own SELECT, optionally filtered. With a
    ''' reader passed in (as fill does), it reads the next row of that shared result, and Filter is
    ''' ignored. It returns False and closes the reader once the rows run out.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlCommand = SqlCon.CreateCommand
            SqlComm.CommandText = "Select LabelLayoutFieldId, LabelLayoutId, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar, SplitString, SplitField, Vertical from LabelLayoutFields"
            ' Filter is inserted as raw SQL after WHERE, for example "LabelLayoutId=7" from fill.
            If Filter <> "" Then
                SqlComm.CommandText += " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing this reader also close SqlCon, so the caller does not
            ' close the connection separately.
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' The ordinals 0 to 21 must match the column order of the SELECT above; inserting or
            ' reordering a column shifts every index after it.
            MyBase.mID = CInt(SqlReader(0))
            Me.mLabelLayoutId = CInt(SqlReader(1))
            Me.mField = CStr(SqlReader(2))
            Me.mLeft = CSng(SqlReader(3))
            Me.mTop = CSng(SqlReader(4))
            Me.mBottom = CSng(SqlReader(5))
            Me.mRight = CSng(SqlReader(6))
            Me.mRuleField1 = CStr(SqlReader(7))
            Me.mRuleField2 = CStr(SqlReader(8))
            Me.mRuleOperator = CInt(SqlReader(9))
            Me.mFontName = CStr(SqlReader(10))
            Me.mSize = CSng(SqlReader(11))
            Me.mFontStyle = CType(CInt(SqlReader(12)), FontStyle)
            Me.mFormat = CStr(SqlReader(13))
            Me.mAlign = CType(CInt(SqlReader(14)), StringAlignment)
            ' Columns 15 to 21 go through IsNull with a default, so a NULL colour becomes
            ' Color.Black.ToArgb (-16777216) and is then turned back into a Color. The earlier
            ' columns are converted directly.
            mColor = Color.FromArgb(CInt(PELLANOR.ObjectBase.IsNull(SqlReader(15), Color.Black.ToArgb)))
            mPadding = CType(CInt(PELLANOR.ObjectBase.IsNull(SqlReader(16), PaddingEnum.None)), PaddingEnum)
            mTotalLength = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(17), 0))
            ' CChar keeps only the first character of the stored value; a NULL becomes a single
            ' space.
            mPaddingChar = CChar(PELLANOR.ObjectBase.IsNull(SqlReader(18), " "))
            mSplitString = CStr(PELLANOR.ObjectBase.IsNull(SqlReader(19), String.Empty))
            mSplitField = CInt(PELLANOR.ObjectBase.IsNull(SqlReader(20), 0))
            mVertical = CBool(PELLANOR.ObjectBase.IsNull(SqlReader(21), False))
            ' A caller that reads several children from one reader passes False, so the reader
            ' stays open for the next row.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' After loading, the object is marked persistent and unchanged before the ID-changed
            ' and refresh events fire. Listeners therefore never see the freshly loaded values
            ' flagged as user edits. The empty property name in the refresh signals that all
            ' properties changed.
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.osPersistent)
            MyBase.SetIsChanged(False)
            ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed when no row remains, even if CloseReader is False, which ends a
            ' child-loading loop.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets defaults and the SQL key name. Unlike ClearMe, it leaves position, split, orientation
    ''' and rule operator at their existing values, and it sets mIsValid directly instead of calling
    ''' SetIsValid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        ' Names the key column the base class uses for this table.
        mSqlId = "LabelLayoutFieldId"
        Me.mField = String.Empty
        Me.mRuleField1 = String.Empty
        Me.mRuleField2 = String.Empty
        Me.mFontName = "Arial"
        Me.mSize = 12
        Me.mSplitString = String.Empty
        Me.mColor = Color.Black
        Me.mFontStyle = FontStyle.Regular
        Me.mFormat = String.Empty
        Me.mAlign = StringAlignment.Near
        Me.mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        Me.mError = "Du må angi et felt"
        MyBase.mIsValid = False
    End Sub

    ''' <summary>
    ''' Saves in one of two ways: it inserts when mID is 0 and otherwise updates the existing row.
    ''' It first requires IsValid and a positive parent ID, and throws a WarningException if either
    ''' check fails.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            ' The parent ID is resolved from mLabelLayout and mLabelLayoutId; a value of 0 or
            ' below means the field belongs to no layout yet.
            If PELLANOR.ObjectBase.ISNullID(Me.mLabelLayout, Me.mLabelLayoutId) > 0 Then
                If SqlCon.State = ConnectionState.Closed Then
                    SqlCon.Open()
                End If
                Dim sqlCom As SqlCommand = SqlCon.CreateCommand

                sqlCom.Parameters.AddWithValue("LabelLayoutId", ISNullID(mLabelLayout, mLabelLayoutId))
                sqlCom.Parameters.AddWithValue("Field", mField)
                sqlCom.Parameters.AddWithValue("Left", mLeft)
                sqlCom.Parameters.AddWithValue("Top", mTop)
                sqlCom.Parameters.AddWithValue("Bottom", mBottom)
                sqlCom.Parameters.AddWithValue("Right", mRight)
                sqlCom.Parameters.AddWithValue("RuleField1", mRuleField1)
                sqlCom.Parameters.AddWithValue("RuleField2", mRuleField2)
                sqlCom.Parameters.AddWithValue("RuleOperator", mRuleOperator)
                sqlCom.Parameters.AddWithValue("FontName", mFontName)
                sqlCom.Parameters.AddWithValue("Size", mSize)
                sqlCom.Parameters.AddWithValue("FontStyle", mFontStyle)
                sqlCom.Parameters.AddWithValue("Format", mFormat)
                sqlCom.Parameters.AddWithValue("Align", mAlign)
                sqlCom.Parameters.AddWithValue("Color", mColor.ToArgb)
                sqlCom.Parameters.AddWithValue("Padding", mPadding)
                sqlCom.Parameters.AddWithValue("TotalLength", mTotalLength)
                sqlCom.Parameters.AddWithValue("PaddingChar", mPaddingChar)
                sqlCom.Parameters.AddWithValue("SplitString", mSplitString)
                sqlCom.Parameters.AddWithValue("SplitField", mSplitField)
                sqlCom.Parameters.AddWithValue("Vertical", mVertical)
                ' The OUTPUT clause returns the new key from the same INSERT, so ExecuteScalar
                ' yields it without a second query.
                If Me.mID = 0 Then
                    sqlCom.CommandText = "Insert into LabelLayoutFields (LabelLayoutId, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar, SplitString, SplitField, Vertical) output inserted.LabelLayoutFieldId values (@LabelLayoutId, @Field, @Left, @Top, @Bottom, @Right, @RuleField1, @RuleField2, @RuleOperator, @FontName, @Size, @FontStyle, @Format, @Align, @Color, @Padding, @TotalLength, @PaddingChar, @SplitString, @SplitField, @Vertical)"
                    ' For example, if the insert returns 42, mID becomes 42 and later saves take
                    ' the update branch.
                    MyBase.ChangeProperty(Me.mID, Convert.ToInt32(sqlCom.ExecuteScalar()))
                    MyBase.OnPropertyChange("ID")
                    MyBase.OnIdChanged()
                Else
                    ' The update does not write LabelLayoutId, so the parent column is set only on
                    ' insert.
                    sqlCom.Parameters.AddWithValue("LabelLayoutFieldId", mID)
                    sqlCom.CommandText = "Update LabelLayoutFields set Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator,FontName=@FontName,Size=@Size,FontStyle=@FontStyle,Format=@Format,Align=@Align, Color=@Color, Padding=@Padding, TotalLength=@TotalLength, PaddingChar=@PaddingChar, SplitString=@SplitString, SplitField=@SplitField, Vertical=@Vertical where LabelLayoutFieldId=@LabelLayoutFieldId"
                    sqlCom.ExecuteNonQuery()
                End If
                ' The connection is closed only on the success path here; an exception from
                ' ExecuteScalar or ExecuteNonQuery leaves it as it is.
                SqlCon.Close()
            Else
                Throw New WarningException("Etikettfeltet hører ikke til noen etikettlayout")
            End If
        Else
            Throw New WarningException("Etikettfeltet er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Loads the next child row for Parent from the given reader and keeps the reader open for the
    ''' siblings that follow. The filter string is used only when Reader is Nothing.
    ''' </summary>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "LabelLayoutId=" & Parent.ID, False)
    End Function

    ''' <summary>
    ''' The only rule is that Field must be non-empty. It is run from the Field setter and after
    ''' every fetch, but not by the other setters.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty
        If mField = String.Empty Then
            mError = "Du må angi et felt"
        End If

        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Must be called on a field built with the parameterless constructor before it can be saved;
    ''' it records both the layout object and its current ID.
    ''' </summary>
    Public Sub SetParent(value As LabelLayout)
        mLabelLayoutId = value.ID
        mLabelLayout = value
    End Sub

    Public Overloads ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are never reported; every column returns an empty string, so only Error
    ''' carries the message.
    ''' </summary>
    Public Overloads ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns no schema; the XML shape is defined entirely by ReadXml and WriteXml.
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects a LabelLayoutField wrapper element and dispatches on each child element's name, so
    ''' element order does not matter and unknown elements are skipped. It stops at the wrapper's
    ''' end tag. No ID or parent ID is read, so a loaded field is not linked to a database row.
    ''' </summary>
    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        reader.ReadStartElement("LabelLayoutField")
        While Not reader.EOF
            Select Case reader.NodeType
                Case Xml.XmlNodeType.Element
                    Select Case reader.Name
                        Case "Color"
                            ' Colour is the one value assigned straight to its field, so it raises
                            ' no change notification and skips ChangeProperty.
                            Me.mColor = Color.FromArgb(reader.ReadElementContentAsInt)
                        Case "Field"
                            ' Going through the property runs ValidateMe, so a field read from XML
                            ' becomes valid once a non-empty Field element is read.
                            Me.Field = reader.ReadElementContentAsString
                        Case "Left"
                            Me.Left = reader.ReadElementContentAsFloat
                        Case "Top"
                            Me.Top = reader.ReadElementContentAsFloat
                        Case "Bottom"
                            Me.Bottom = reader.ReadElementContentAsFloat
                        Case "Right"
                            Me.Right = reader.ReadElementContentAsFloat
                        Case "RuleField1"
                            Me.RuleField1 = reader.ReadElementContentAsString
                        Case "RuleField2"
                            Me.RuleField2 = reader.ReadElementContentAsString
                        Case "RuleOperator"
                            Me.RuleOperator = CType(reader.ReadElementContentAsInt, PELLANOR.RuleOperator)
                        Case "FontName"
                            Me.FontName = reader.ReadElementContentAsString
                        Case "Size"
                            Me.Size = reader.ReadElementContentAsFloat
                        Case "FontStyle"
                            ' Enums are read by name, matching the ToString output of WriteXml,
                            ' for example "Bold" or "Center".
                            Me.FontStyle = CType(CInt([Enum].Parse(GetType(FontStyle), reader.ReadElementContentAsString)), FontStyle)
                        Case "Format"
                            Me.Format = reader.ReadElementContentAsString
                        Case "Align"
                            Me.Align = CType(CInt([Enum].Parse(GetType(StringAlignment), reader.ReadElementContentAsString)), StringAlignment)
                        Case "Padding"
                            Me.Padding = CType(CInt([Enum].Parse(GetType(PaddingEnum), reader.ReadElementContentAsString)), PaddingEnum)
                        Case "TotalLength"
                            Me.TotalLength = reader.ReadElementContentAsInt
                        Case "PaddingChar"
                            ' CChar keeps the first character of the element text.
                            Me.PaddingChar = CChar(reader.ReadElementContentAsString)
                        Case "SplitString"
                            Me.SplitString = reader.ReadElementContentAsString
                        Case "SplitField"
                            Me.SplitField = reader.ReadElementContentAsInt
                        Case "Vertical"
                            Me.Vertical = reader.ReadElementContentAsBoolean
                        Case Else
                            reader.Skip()
                    End Select
                ' Reaching the wrapper's end tag consumes it and leaves the loop, so the reader is
                ' positioned after this object.
                Case Xml.XmlNodeType.EndElement
                    reader.ReadEndElement()
                    Exit While
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Writes only the inner elements; the LabelLayoutField wrapper that ReadXml expects is written
    ''' by the surrounding serializer. Enums are written as names, RuleOperator as an integer and
    ''' Color as ARGB.
    ''' </summary>
    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        WriteElement(writer, "Color", mColor.ToArgb)
        WriteElement(writer, "Field", mField)
        WriteElement(writer, "Left", mLeft)
        WriteElement(writer, "Top", mTop)
        WriteElement(writer, "Bottom", mBottom)
        WriteElement(writer, "Right", mRight)
        WriteElement(writer, "RuleField1", mRuleField1)
        WriteElement(writer, "RuleField2", mRuleField2)
        WriteElement(writer, "RuleOperator", mRuleOperator)
        WriteElement(writer, "FontName", mFontName)
        WriteElement(writer, "Size", mSize)
        WriteElement(writer, "FontStyle", mFontStyle.ToString)
        WriteElement(writer, "Format", mFormat)
        WriteElement(writer, "Align", mAlign.ToString)
        WriteElement(writer, "Padding", mPadding.ToString)
        WriteElement(writer, "TotalLength", mTotalLength)
        ' A control character cannot be written safely as XML text, so it is replaced by a space;
        ' that space is what ReadXml loads back.
        WriteElement(writer, "PaddingChar", If(Char.IsControl(mPaddingChar), " ", mPaddingChar.ToString))
        WriteElement(writer, "SplitString", mSplitString)
        WriteElement(writer, "SplitField", mSplitField)
        WriteElement(writer, "Vertical", mVertical)
    End Sub

    ''' <summary>
    ''' WriteValue formats the boxed value by its runtime type, so Single, Integer, Boolean and
    ''' String values all use XML conventions (booleans, for example, become "true" or "false").
    ''' </summary>
    Private Sub WriteElement(Writer As Xml.XmlWriter, Name As String, Value As Object)
        Writer.WriteStartElement(Name)
        Writer.WriteValue(Value)
        Writer.WriteEndElement()
    End Sub

End Class
