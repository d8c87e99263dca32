' Represents one positioned, styled field on a label layout and keeps it in step with a row of the
' LabelLayoutFields table and with an XML form. Each property setter passes the new value to
' ChangeProperty and raises a change notification only when that call returns true. Field also
' re-runs validation, because a non-empty Field is the only rule and SaveMe refuses to store an
' invalid object. FetchMe loads a row either from its own query or from a reader supplied by fill,
' so a parent can walk one reader across all its children. SaveMe inserts when mID is zero and
' updates otherwise, and the parent link must be set first.
Imports PELLANOR
Imports System.Data.SqlClient

''' <summary>
''' Validation is exposed through IDataErrorInfo, where only the object-level Error carries a
''' message. IXmlSerializable lets the field be written and read without the database.
''' </summary>
<ALTALIOClassAttribute("Field,Left,Top,Right,Bottom,FontName,Size,FontStyle,Format,Align", "Field", "Felt", "Felter")> Public Class LabelLayoutField
    Inherits ObjectBase
    Implements IChild
    Implements System.ComponentModel.IDataErrorInfo
    Implements Xml.Serialization.IXmlSerializable

    ''' <summary>
    ''' Leaves the parent link unset, so SetParent must be called before SaveMe or the save throws.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Keeps both the parent's ID and the parent reference, because SaveMe passes both to ISNullID.
    ''' </summary>
    Public Sub New(ByVal Parent As LabelLayout)
        Init()
        mLabelLayoutId = Parent.ID
        mLabelLayout = Parent
    End Sub


    ''' <summary>
    ''' This is the only setter that re-validates. Validation runs before the notification, so
    ''' listeners already see the new IsValid, and clearing the field makes the object invalid
    ''' again.
    ''' </summary>
    <ALTALIOAttribute(, "", 200, "Felt")> Public Property Field() As String
        Get
            Return mField
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mField, Value) Then
                ValidateMe()
                OnPropertyChange("Field")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The four edges are independent Singles stored in the fLeft, fTop, fBottom and fRight
    ''' columns. No ordering between them, such as Left below Right, is enforced here.
    ''' </summary>
    <ALTALIOAttribute(, "", 50, "Venstre")> Public Property Left() As Single
        Get
            Return mLeft
        End Get
        Set(ByVal Value As Single)
            If ChangeProperty(mLeft, Value) Then
                OnPropertyChange("Left")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 40, "Topp")> Public Property Top() As Single
        Get
            Return mTop
        End Get
        Set(ByVal Value As Single)
            If ChangeProperty(mTop, Value) Then
                OnPropertyChange("Top")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 40, "Bunn")> Public Property Bottom() As Single
        Get
            Return mBottom
        End Get
        Set(ByVal Value As Single)
            If ChangeProperty(mBottom, Value) Then
                OnPropertyChange("Bottom")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 40, "Høyre")> Public Property Right() As Single
        Get
            Return mRight
        End Get
        Set(ByVal Value As Single)
            If ChangeProperty(mRight, Value) Then
                OnPropertyChange("Right")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "", 100, "RegelFelt1")> Public Property RuleField1() As String
        Get
            Return mRuleField1
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mRuleField1, Value) Then
                OnPropertyChange("RuleField1")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 100, "RegelFelt2")> Public Property RuleField2() As String
        Get
            Return mRuleField2
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mRuleField2, Value) Then
                OnPropertyChange("RuleField2")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The backing field is an Integer. The setter converts the enum with CInt so ChangeProperty
    ''' compares integers, and the getter converts back to RuleOperator.
    ''' </summary>
    <ALTALIOAttribute(, "", 100, "Regeloperatør")> Public Property RuleOperator() As RuleOperator
        Get
            Return mRuleOperator
        End Get
        Set(ByVal Value As RuleOperator)
            If ChangeProperty(mRuleOperator, CInt(Value)) Then
                OnPropertyChange("RuleOperator")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "", 80, "Fontnavn")> Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mFontName, Value) Then
                OnPropertyChange("FontName")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 50, "FontStr.")> Public Property Size() As Single
        Get
            Return mSize
        End Get
        Set(ByVal Value As Single)
            If ChangeProperty(mSize, Value) Then
                OnPropertyChange("Size")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "FontStil")> Public Property FontStyle() As Drawing.FontStyle
        Get
            Return mFontStyle
        End Get
        Set(ByVal Value As Drawing.FontStyle)
            If ChangeProperty(mFontStyle, Value) Then
                OnPropertyChange("FontStyle")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "Format")> Public Property Format() As String
        Get
            Return mFormat
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mFormat, Value) Then
                OnPropertyChange("Format")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "Justering")> Public Property Align() As Drawing.StringAlignment
        Get
            Return mAlign
        End Get
        Set(ByVal Value As Drawing.StringAlignment)
            If ChangeProperty(mAlign, Value) Then
                OnPropertyChange("Align")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Colour is persisted as a single ARGB integer, both in the Color column and in the XML.
    ''' </summary>
    <ALTALIOAttribute(, "", 70, "Farge")> Public Property Color() As Drawing.Color
        Get
            Return mColor
        End Get
        Set(ByVal Value As Drawing.Color)
            If ChangeProperty(mColor, Value) Then
                OnPropertyChange("Color")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "", 70, "Padding")> Public Property Padding() As PaddingEnum
        Get
            Return mPadding
        End Get
        Set(ByVal Value As PaddingEnum)
            If ChangeProperty(mPadding, Value) Then
                OnPropertyChange("Padding")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "Totalbredde")> Public Property TotalLength() As Integer
        Get
            Return mTotalLength
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mTotalLength, Value) Then
                OnPropertyChange("TotalLength")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A control character stored here is written to XML as a space, so it does not survive a round
    ''' trip.
    ''' </summary>
    <ALTALIOAttribute(, "", 70, "Paddingchar")> Public Property PaddingChar() As Char
        Get
            Return mPaddingChar
        End Get
        Set(ByVal Value As Char)
            If ChangeProperty(mPaddingChar, Value) Then
                OnPropertyChange("PaddingChar")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "Split på")> Public Property SplitString() As String
        Get
            Return mSplitString
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mSplitString, Value) Then
                OnPropertyChange("SplitString")
            End If
        End Set
    End Property
    ''' <summary>
    ''' No range check is made against the number of parts SplitString would produce.
    ''' </summary>
    <ALTALIOAttribute(, "", 70, "Split felt")> Public Property SplitField() As Integer
        Get
            Return mSplitField
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mSplitField, Value) Then
                OnPropertyChange("SplitField")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, "", 70, "Vertikal")> Public Property Vertical() As Boolean
        Get
            Return mVertical
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mVertical, Value) Then
                OnPropertyChange("Vertical")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Resets every value to the same defaults InitMe uses, plus the edges, split settings,
    ''' Vertical and rule operator. mID and the parent link are left unchanged. The object ends
    ''' invalid because Field is empty.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mField = String.Empty
        mLeft = 0
        mTop = 0
        mBottom = 0
        mSplitString = String.Empty
        mVertical = False
        mSplitField = 0
        mRight = 0
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mColor = Drawing.Color.Black
        mRuleOperator = Nothing
        mFontName = "Arial"
        mSize = 12
        mFontStyle = Drawing.FontStyle.Regular
        mFormat = String.Empty
        mAlign = Drawing.StringAlignment.Near
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "

        ' Uses the same message ValidateMe produces for an empty Field, so Error stays consistent
        ' before any validation has run.
        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub


    ''' <summary>
    ''' Deletes by primary key only. The connection is opened if closed and is always closed again
    ''' in Finally, even when the delete fails.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        With SqlCon.CreateCommand
            .Parameters.AddWithValue("LabelLayoutFieldId", mID)
            .CommandText = "Delete from LabelLayoutFields where LabelLayoutFieldId=@LabelLayoutFieldId"

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Try
                .ExecuteNonQuery()
            Catch Ex As SqlException
                ' Error 547 is SQL Server's constraint-conflict number, meaning another row still
                ' refers to this one. It becomes a WarningException naming the field and the table
                ' taken from the server message. Any other SqlException is rethrown unchanged.
                If Ex.Number = 547 Then
                    Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(Ex.Message)))
                Else
                    Throw
                End If
            Finally
                SqlCon.Close()
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Works in two modes. With no reader, it builds and runs its own query. With a reader, as
    ''' passed by fill, it only consumes the next row. SqlReader is ByRef so the caller gets back a
    ''' reader opened here.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            With SqlCon.CreateCommand
                .CommandText = "Select " & _
                    "LabelLayoutFieldId, LabelLayoutId, Field, fLeft, fTop, fBottom, fRight, " & _
                    "RuleField1, RuleField2, RuleOperator, FontName, Size, FontStyle, Format, " & _
                    "Align, Color, Padding, TotalLength, PaddingChar, SplitString, SplitField, Vertical from LabelLayoutFields" & _
                    ""
                ' Filter is appended as raw SQL text after "where", so callers must pass a
                ' complete, well-formed condition.
                If Filter <> "" Then
                    .CommandText &= " where " & Filter
                End If

                If SqlCon.State = ConnectionState.Closed Then
                    SqlCon.Open()
                End If
                ' CloseConnection makes closing the reader also close SqlCon, so no separate Close
                ' is needed on this path.
                SqlReader = .ExecuteReader(CommandBehavior.CloseConnection)
            End With
        End If

        ' Item indexes 0 to 21 follow the column order of the select above, so adding or moving a
        ' column means changing both places.
        If SqlReader.Read Then
            ' Columns 0 to 14 are assigned without a null fallback, unlike columns 15 to 21, which
            ' were evidently added later with IsNull defaults.
            mID = SqlReader.Item(0)
            mLabelLayoutId = SqlReader.Item(1)
            mField = SqlReader.Item(2)
            mLeft = SqlReader.Item(3)
            mTop = SqlReader.Item(4)
            mBottom = SqlReader.Item(5)
            mRight = SqlReader.Item(6)
            mRuleField1 = SqlReader.Item(7)
            mRuleField2 = SqlReader.Item(8)
            mRuleOperator = SqlReader.Item(9)
            mFontName = SqlReader.Item(10)
            mSize = SqlReader.Item(11)
            mFontStyle = SqlReader.Item(12)
            mFormat = SqlReader.Item(13)
            mAlign = SqlReader.Item(14)
            ' A null Color falls back to ARGB &HFF000000, which is opaque black and matches the
            ' default set in InitMe.
            mColor = Drawing.Color.FromArgb(IsNull(SqlReader.Item(15), CType(&HFF000000, Integer)))
            mPadding = IsNull(SqlReader.Item(16), PaddingEnum.None)
            mTotalLength = IsNull(SqlReader.Item(17), 0)
            mPaddingChar = IsNull(SqlReader.Item(18), " ")
            mSplitString = IsNull(SqlReader.Item(19), String.Empty)
            mSplitField = IsNull(SqlReader.Item(20), 0)
            mVertical = IsNull(SqlReader.Item(21), False)

            ' fill passes False so the parent can keep reading further rows from the same reader.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' After a load the object is marked unchanged and not dirty, then validated, so a
            ' stored row with an empty Field still loads as invalid.
            SetObjectState(ObjectStateEnum.osUnchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name is the usual way to signal that every property may have
            ' changed.
            OnPropertyChange("")
            Return True
        Else
            ' When no row is left, the reader is closed here even if it belongs to a caller using
            ' fill. That ends the caller's loop over the reader.
            SqlReader.Close()
            Return False
        End If

    End Function


    ''' <summary>
    ''' mSqlId names the key column for ObjectBase. The object starts invalid because Field is
    ''' empty, and mIsValid is written directly here, whereas ClearMe goes through SetIsValid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "LabelLayoutFieldId"
        mField = String.Empty
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mFontName = "Arial"
        mSize = 12
        mSplitString = String.Empty
        mColor = Drawing.Color.Black
        mFontStyle = Drawing.FontStyle.Regular
        mFormat = String.Empty
        mAlign = Drawing.StringAlignment.Near
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "

        mError = "Du må angi et felt"
        mIsValid = False
    End Sub


    ''' <summary>
    ''' Only a valid object is stored. Otherwise a WarningException carries the generic message
    ''' followed by mError on a new line.
    ''' </summary>
    Protected Overrides Sub SaveMe()

        If IsValid Then
            ' The field must belong to a layout whose ID, as resolved by ISNullID, is greater than
            ' zero. A field attached to an unsaved parent with ID 0 is therefore rejected.
            If ISNullID(mLabelLayout, mLabelLayoutId) <= 0 Then Throw New System.ComponentModel.WarningException("Etikettfeltet hører ikke til noen etikettlayout")

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' One parameter set serves both statements. LabelLayoutId is bound but used only by
            ' the insert, so an update never moves a field to another layout.
            With SqlCon.CreateCommand
                .Parameters.AddWithValue("LabelLayoutId", ISNullID(mLabelLayout, mLabelLayoutId))
                .Parameters.AddWithValue("Field", mField)
                .Parameters.AddWithValue("Left", mLeft)
                .Parameters.AddWithValue("Top", mTop)
                .Parameters.AddWithValue("Bottom", mBottom)
                .Parameters.AddWithValue("Right", mRight)
                .Parameters.AddWithValue("RuleField1", mRuleField1)
                .Parameters.AddWithValue("RuleField2", mRuleField2)
                .Parameters.AddWithValue("RuleOperator", mRuleOperator)
                .Parameters.AddWithValue("FontName", mFontName)
                .Parameters.AddWithValue("Size", mSize)
                .Parameters.AddWithValue("FontStyle", mFontStyle)
                .Parameters.AddWithValue("Format", mFormat)
                .Parameters.AddWithValue("Align", mAlign)
                ' Stored as ToArgb, the same integer form FetchMe passes back to Color.FromArgb.
                .Parameters.AddWithValue("Color", mColor.ToArgb)
                .Parameters.AddWithValue("Padding", mPadding)
                .Parameters.AddWithValue("TotalLength", mTotalLength)
                .Parameters.AddWithValue("PaddingChar", mPaddingChar)
                .Parameters.AddWithValue("SplitString", mSplitString)
                .Parameters.AddWithValue("SplitField", mSplitField)
                .Parameters.AddWithValue("Vertical", mVertical)

                ' mID = 0 marks a new row. OUTPUT inserted.LabelLayoutFieldId makes ExecuteScalar
                ' return the generated key, which is stored through ChangeProperty before the ID
                ' notifications are raised.
                If mID = 0 Then
                    .CommandText = _
                     "Insert into LabelLayoutFields (" & _
                         "LabelLayoutId, Field, fLeft, fTop, fBottom, fRight, " & _
                         "RuleField1, RuleField2, RuleOperator, FontName, Size, FontStyle, Format, " & _
                         "Align, Color, Padding, TotalLength, PaddingChar, SplitString, SplitField, Vertical) " & _
                         "output inserted.LabelLayoutFieldId " & _
                     "values (" & _
                         "@LabelLayoutId, @Field, @Left, @Top, @Bottom, @Right, " & _
                         "@RuleField1, @RuleField2, @RuleOperator, @FontName, @Size, @FontStyle, @Format, " & _
                         "@Align, @Color, @Padding, @TotalLength, @PaddingChar, @SplitString, @SplitField, @Vertical)" & _
                        ""
                    ChangeProperty(mID, Convert.ToInt32(.ExecuteScalar()))
                    OnPropertyChange("ID")
                    OnIdChanged()
                Else
                    ' The key parameter is added only on the update path, since the insert
                    ' statement has no @LabelLayoutFieldId.
                    .Parameters.AddWithValue("LabelLayoutFieldId", mID)
                    .CommandText = _
                        "Update LabelLayoutFields set " & _
                            "Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, " & _
                            "RuleField1=@RuleField1, RuleField2=@RuleField2," & _
                            "RuleOperator=@RuleOperator,FontName=@FontName,Size=@Size,FontStyle=@FontStyle,Format=@Format,Align=@Align, " & _
                            "Color=@Color, Padding=@Padding, TotalLength=@TotalLength, PaddingChar=@PaddingChar, " & _
                            "SplitString=@SplitString, SplitField=@SplitField, Vertical=@Vertical " & _
                            "" & _
                            " where LabelLayoutFieldId=@LabelLayoutFieldId"
                    .ExecuteNonQuery()
                End If
            End With

            ' Not reached if a command throws, so on an exception the connection is left as it
            ' was.
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Etikettfeltet er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub


    ''' <summary>
    ''' Called by a parent to load one child per call. The LabelLayoutId filter is used only when
    ''' Reader is Nothing. Each call consumes one row and returns False, closing the reader, once
    ''' rows run out.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        Return FetchMe(Reader, "LabelLayoutId=" & Parent.ID, False)
    End Function


    ''' <summary>
    ''' mError is cleared first so an earlier message does not linger after Field becomes valid. In
    ''' VB a Nothing string compares equal to String.Empty, so Nothing also counts as empty.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty

        If mField = String.Empty Then mError = "Du må angi et felt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Does the same linking as the parent constructor, for objects created with New() or moved to
    ''' another layout.
    ''' </summary>
    Public Sub SetParent(ByVal value As LabelLayout)
        mLabelLayoutId = value.ID
        mLabelLayout = value
    End Sub

    ''' <summary>
    ''' Per-column errors are always empty, so bound controls show no field-level marks and only
    ''' Error reports a problem.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Private mVertical As Boolean
    Private mSplitString As String
    Private mSplitField As Integer
    Private mPadding As PaddingEnum
    Private mTotalLength As Integer
    Private mPaddingChar As Char
    Private mColor As Drawing.Color
    Private mLabelLayoutId As Integer
    Dim mLabelLayout As ObjectBase
    Private mField As String
    Private mLeft As Single
    Private mTop As Single
    Private mBottom As Single
    Private mRight As Single
    Private mRuleField1 As String
    Private mRuleField2 As String
    Private mRuleOperator As Integer
    Private mFontName As String
    Private mSize As Single
    Private mFontStyle As Drawing.FontStyle
    Private mFormat As String
    Private mAlign As Drawing.StringAlignment

    Private mError As String

#Region " IXmlSerializable implementasjon "
    ''' <summary>
    ''' Writes &lt;Name&gt;value&lt;/Name&gt;. WriteValue formats Single, Integer and Boolean in XML
    ''' schema form, which the matching ReadElementContentAs calls in ReadXml parse back.
    ''' </summary>
    Private Sub WriteElement(ByVal Writer As System.Xml.XmlWriter, ByVal Name As String, ByVal Value As Object)
        Writer.WriteStartElement(Name)
        Writer.WriteValue(Value)
        Writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Returning Nothing is the normal IXmlSerializable answer when no schema is supplied.
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Requires the enclosing element to be named LabelLayoutField and accepts child elements in
    ''' any order, skipping unknown names. It stops at the closing tag. Each ReadElementContentAs
    ''' call moves past its element, so the loop never calls Read itself.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        reader.ReadStartElement("LabelLayoutField")
        While Not reader.EOF
            Select Case reader.NodeType
                Case Xml.XmlNodeType.Element
                    Select Case reader.Name
                        Case "Color"
                            ' Color is written straight to the field, so unlike the other elements
                            ' it raises no change notification.
                            mColor = Drawing.Color.FromArgb(reader.ReadElementContentAsInt)
                        Case "Field"
                            ' Going through the property setters fires change notifications and,
                            ' for Field, re-validates. A document without a Field element leaves
                            ' the object invalid.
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
                            Me.RuleOperator = reader.ReadElementContentAsInt
                        Case "FontName"
                            Me.FontName = reader.ReadElementContentAsString
                        Case "Size"
                            Me.Size = reader.ReadElementContentAsFloat
                        Case "FontStyle"
                            ' Parses the name WriteXml produced. A combined style such as "Bold,
                            ' Italic" parses back to Bold Or Italic.
                            Me.FontStyle = System.Enum.Parse(GetType(Drawing.FontStyle), reader.ReadElementContentAsString)
                        Case "Format"
                            Me.Format = reader.ReadElementContentAsString
                        Case "Align"
                            Me.Align = System.Enum.Parse(GetType(Drawing.StringAlignment), reader.ReadElementContentAsString)
                        Case "Padding"
                            Me.Padding = System.Enum.Parse(GetType(PaddingEnum), reader.ReadElementContentAsString)
                        Case "TotalLength"
                            Me.TotalLength = reader.ReadElementContentAsInt
                        Case "PaddingChar"
                            ' The string content is converted to a Char, which keeps its first
                            ' character.
                            Me.PaddingChar = reader.ReadElementContentAsString
                        Case "SplitString"
                            Me.SplitString = reader.ReadElementContentAsString
                        Case "SplitField"
                            Me.SplitField = reader.ReadElementContentAsInt
                        Case "Vertical"
                            Me.Vertical = reader.ReadElementContentAsBoolean
                        Case Else
                            reader.Skip()
                    End Select
                Case Xml.XmlNodeType.EndElement
                    reader.ReadEndElement()
                    Exit While
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Writes only child elements, because the serializer writes the enclosing LabelLayoutField
    ''' element that ReadXml expects. Enums are written by name and Color as its ARGB integer.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        WriteElement(writer, "Color", mColor.ToArgb())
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
        ' A control character such as a tab is written as a single space, which is what ReadXml
        ' then reads back.
        WriteElement(writer, "PaddingChar", If(Char.IsControl(mPaddingChar), " ", mPaddingChar.ToString))
        WriteElement(writer, "SplitString", mSplitString)
        WriteElement(writer, "SplitField", mSplitField)
        WriteElement(writer, "Vertical", mVertical)
    End Sub
#End Region
End Class
