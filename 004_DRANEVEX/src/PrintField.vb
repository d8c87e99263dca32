' Represents one printable field on a print layout and stores it as a row of the PrintFields table
' whose Section column is not null. Properties hold position, rule, section, font, format,
' alignment, colour and padding settings. Each setter goes through ChangeProperty and raises a
' change notification, and setting Field also revalidates. FetchMe reads a row, either through its
' own query or from a reader handed in by fill. SaveMe inserts or updates depending on whether an
' ID exists, and DeleteMe turns a constraint conflict into a warning. Validity, reported through
' IDataErrorInfo, depends only on Field being non-empty.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
Imports System.Drawing

Public Class PrintField
    Inherits ObjectBase
    Implements IChild, IDataErrorInfo

#Region "Declarations"
    ''' <summary>
    ''' ID of the owning list row; set by the parent constructor or overwritten from the PrintListID
    ''' column on fetch, and passed with mList to ISNullID when saving.
    ''' </summary>
    Private mListID As Integer
    ''' <summary>
    ''' Owning object given to the parent constructor; stays Nothing when the parameterless
    ''' constructor is used.
    ''' </summary>
    Private mList As ObjectBase
    Private mField As String
    Private mLeft As Integer
    Private mTop As Integer
    Private mBottom As Integer
    Private mRight As Integer
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Held as an Integer; the RuleOperator property converts it to and from the enum.
    ''' </summary>
    Private mRuleOperator As Integer
    ''' <summary>
    ''' Layout section number; a non-null Section is what marks a PrintFields row as a field rather
    ''' than a list when loading.
    ''' </summary>
    Private mSection As Integer
    Private mFontName As String
    Private mSize As Integer
    Private mFontStyle As FontStyle
    Private mFormat As String
    Private mAlign As StringAlignment
    Private mColor As Color
    Private mPadding As PaddingEnum
    ''' <summary>
    ''' Width used together with mPadding and mPaddingChar; zero when unset or when the database
    ''' column is null.
    ''' </summary>
    Private mTotalLength As Integer
    Private mPaddingChar As Char
    ''' <summary>
    ''' Current validation message; empty when valid, and appended to the heading of SaveMe's
    ''' exception when not.
    ''' </summary>
    Private mError As String
#End Region

#Region "Constuctors"

    ''' <summary>
    ''' Leaves mList and mListID at their defaults; a later fetch fills mListID from the row.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Binds the field to its parent list: the parent's current ID is copied now, and the parent
    ''' object is kept for ISNullID at save time.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        Init()
        mListID = Parent.ID
        mList = Parent
    End Sub
#End Region

#Region "Properties"

    <ALTALIO(PropertyType.StringL, "", 200, "Felt")>
    Public Property Field As String
        Get
            Return mField
        End Get
        Set(value As String)
            ' Field is the only validated property, so only its setter calls ValidateMe before
            ' notifying.
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Field")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 50, "Venstre")>
    Public Property Left As Integer
        Get
            Return mLeft
        End Get
        Set(value As Integer)
            ' The notification is raised only when ChangeProperty reports that the value actually
            ' changed.
            If ChangeProperty(mLeft, value) Then OnPropertyChange("Left")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 40, "Topp")>
    Public Property Top() As Integer
        Get
            Return mTop
        End Get
        Set(value As Integer)
            If ChangeProperty(mTop, value) Then OnPropertyChange("Top")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 40, "Bunn")>
    Public Property Bottom() As Integer
        Get
            Return mBottom
        End Get
        Set(value As Integer)
            If ChangeProperty(mBottom, value) Then OnPropertyChange("Bottom")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 40, "Høyre")>
    Public Property Right() As Integer
        Get
            Return mRight
        End Get
        Set(value As Integer)
            If ChangeProperty(mRight, value) Then OnPropertyChange("Right")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 100, "RegelFelt1")>
    Public Property RuleField1() As String
        Get
            Return mRuleField1
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField1, value) Then OnPropertyChange("RuleField1")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 100, "RegelFelt2")>
    Public Property RuleField2() As String
        Get
            Return mRuleField2
        End Get
        Set(value As String)
            If ChangeProperty(mRuleField2, value) Then OnPropertyChange("RuleField2")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 100, "Regeloperatør")>
    Public Property RuleOperator() As RuleOperator
        Get
            ' mRuleOperator is an Integer, so the getter converts it to the enum implicitly and
            ' the setter converts back with CInt before comparing.
            Return mRuleOperator
        End Get
        Set(value As RuleOperator)
            If ChangeProperty(mRuleOperator, CInt(value)) Then OnPropertyChange("RuleOperator")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 100, "Section")>
    Public Property Section As Integer
        Get
            Return mSection
        End Get
        Set(value As Integer)
            If ChangeProperty(mSection, value) Then OnPropertyChange("Section")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 80, "Fontnavn")>
    Public Property FontName As String
        Get
            Return mFontName
        End Get
        Set(value As String)
            If ChangeProperty(mFontName, value) Then OnPropertyChange("FontName")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 50, "FontStr.")>
    Public Property Size As Integer
        Get
            Return mSize
        End Get
        Set(value As Integer)
            If ChangeProperty(mSize, value) Then OnPropertyChange("Size")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "FontStil")>
    Public Property FontStyle As FontStyle
        Get
            Return mFontStyle
        End Get
        Set(value As FontStyle)
            If ChangeProperty(mFontStyle, value) Then OnPropertyChange("FontStyle")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "Format")>
    Public Property Format As String
        Get
            Return mFormat
        End Get
        Set(value As String)
            If ChangeProperty(mFormat, value) Then OnPropertyChange("Format")
        End Set
    End Property
#Disable Warning HA2022 ' Avoid Boolean fields.
    <ALTALIO(PropertyType.StringL, "", 70, "Justering")>
    Public Property Align As StringAlignment
#Enable Warning HA2022 ' Avoid Boolean fields.
        Get
            Return mAlign
        End Get
        Set(value As StringAlignment)
            If ChangeProperty(mAlign, value) Then OnPropertyChange("Align")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "Farge")>
    Public Property Color As Color
        Get
            Return mColor
        End Get
        Set(value As Color)
            ' Colour is kept as a Color value here and written as its ARGB integer in SaveMe.
            If ChangeProperty(mColor, value) Then OnPropertyChange("Color")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "Padding")>
    Public Property Padding As PaddingEnum
        Get
            Return mPadding
        End Get
        Set(value As PaddingEnum)
            If ChangeProperty(mPadding, value) Then OnPropertyChange("Padding")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "Totalbredde")>
    Public Property TotalLength As Integer
        Get
            Return mTotalLength
        End Get
        Set(value As Integer)
            If ChangeProperty(mTotalLength, value) Then OnPropertyChange("TotalLength")
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 70, "Paddingchar")>
    Public Property PaddingChar As Char
        Get
            Return mPaddingChar
        End Get
        Set(value As Char)
            If ChangeProperty(mPaddingChar, value) Then OnPropertyChange("PaddingChar")
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Resets the settings to the same defaults InitMe uses, and also zeroes position, section and
    ''' rule operator. The object is marked invalid because Field is empty again.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mField = String.Empty
        mLeft = 0
        mTop = 0
        mBottom = 0
        mRight = 0
        mColor = color.Black
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mRuleOperator = PELLANOR.RuleOperator.None
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        mSection = 0
        mFontName = "Arial"
        mSize = 12
        mFontStyle = FontStyle.Regular
        mFormat = String.Empty
        mAlign = StringAlignment.Near
        ' Message and invalid state match what ValidateMe produces for an empty Field.
        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        ' Deletes only this row, by its ID. The shared connection is opened if needed and closed
        ' in Finally whether or not the delete succeeds.
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("PrintFieldID", mID)
        Cmd.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlException
            ' 547 is SQL Server's constraint-conflict error; here it becomes a WarningException
            ' naming this field and the table parsed from the message, while any other SQL error
            ' is rethrown unchanged.
            If Ex.Number = 547 Then Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(Ex.Message)))
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the next row into this object. When SqlReader is Nothing, it runs its own query with
    ''' Filter appended by AND and hands the new reader back through ByRef, so the caller can read
    ''' further rows from it. A reader passed in is advanced as is, and Filter is ignored.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            ' Only rows with a non-null Section are fields; rows with a null Section are loaded by
            ' PrintList instead.
            Cmd.CommandText = "Select PrintFieldID, PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, Section, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar from PrintFields where section is not null"
            If Filter <> "" Then Cmd.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the shared connection to the reader, so closing the reader also
            ' closes the connection.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Columns are read by ordinal, so the order must match the SELECT list above.
        If SqlReader.Read() Then
            mID = SqlReader(0)
            mListID = SqlReader(1)
            mField = SqlReader(2)
            mLeft = SqlReader(3)
            mTop = SqlReader(4)
            mBottom = SqlReader(5)
            mRight = SqlReader(6)
            mRuleField1 = SqlReader(7)
            mRuleField2 = SqlReader(8)
            mRuleOperator = CInt(SqlReader(9))
            mSection = SqlReader(10)
            mFontName = CType(SqlReader(11), String)
            mSize = SqlReader(12)
            mFontStyle = SqlReader(13)
            mFormat = SqlReader(14)
            mAlign = SqlReader(15)
            ' Columns 16 to 19 are wrapped in IsNull with a fallback value, whereas the columns
            ' above are assigned directly. Colour comes back from the ARGB integer that SaveMe
            ' wrote.
            mColor = Color.FromArgb((CType(IsNull(SqlReader(16), -16777216), Integer)))
            mPadding = CType(IsNull(SqlReader(17), PaddingEnum.None), PaddingEnum)
            mTotalLength = CType(IsNull(SqlReader(18), 0), Integer)
            ' CType from a string to Char takes its first character, so the " " fallback yields a
            ' space.
            mPaddingChar = CType(IsNull(SqlReader(19), " "), Char)

            ' With CloseReader False, the reader stays open for the next sibling; fill passes
            ' False.
            If CloseReader Then SqlReader.Close()
            ' A freshly loaded object is clean and unchanged, then revalidated because Field came
            ' straight from the database without the setter.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No more rows: the reader is closed here even when the caller supplied it, and False
            ' tells a looping caller to stop.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Names the ID column in mSqlId and sets starting defaults; position fields keep Integer's
    ''' default of zero.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PrintFieldID"
        mField = String.Empty
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mPadding = PaddingEnum.None
        mTotalLength = 0
        mPaddingChar = " "c
        mFontName = "Arial"
        mColor = Color.Black
        mSize = 12
        mFontStyle = FontStyle.Regular
        mFormat = String.Empty
        mAlign = StringAlignment.Near
        mError = "Du må angi et felt"
        ' Starts invalid because Field starts empty.
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Writes all settings. A new object (mID = 0) is inserted and gets its ID from the OUTPUT
    ''' clause; an existing one is updated by ID.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' The parent ID resolved from mList and mListID must be positive; otherwise a warning
            ' is thrown and nothing is written.
            If ISNullID(mList, mListID) > 0 Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim Cmd As SqlCommand = SqlCon.CreateCommand

                ' PrintListID is written only on insert; the UPDATE below does not set it, so an
                ' existing field keeps its original list.
                Cmd.Parameters.AddWithValue("PrintListID", ISNullID(mList, mListID))
                Cmd.Parameters.AddWithValue("Field", mField)
                Cmd.Parameters.AddWithValue("Left", mLeft)
                Cmd.Parameters.AddWithValue("Top", mTop)
                Cmd.Parameters.AddWithValue("Bottom", mBottom)
                Cmd.Parameters.AddWithValue("Right", mRight)
                Cmd.Parameters.AddWithValue("RuleField1", mRuleField1)
                Cmd.Parameters.AddWithValue("RuleField2", mRuleField2)
                Cmd.Parameters.AddWithValue("RuleOperator", mRuleOperator)
                Cmd.Parameters.AddWithValue("Section", mSection)
                Cmd.Parameters.AddWithValue("FontName", mFontName)
                Cmd.Parameters.AddWithValue("Size", mSize)
                Cmd.Parameters.AddWithValue("FontStyle", mFontStyle)
                Cmd.Parameters.AddWithValue("Format", mFormat)
                Cmd.Parameters.AddWithValue("Align", mAlign)
                ' Saved as an ARGB integer, matching the FromArgb call in FetchMe.
                Cmd.Parameters.AddWithValue("Color", mColor.ToArgb)
                Cmd.Parameters.AddWithValue("Padding", mPadding)
                Cmd.Parameters.AddWithValue("TotalLength", mTotalLength)
                Cmd.Parameters.AddWithValue("PaddingChar", mPaddingChar)

                If mID = 0 Then
                    Cmd.CommandText = "Insert into PrintFields (PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator, Section, FontName, Size, FontStyle, Format, Align, Color, Padding, TotalLength, PaddingChar) " & _
                                      "output inserted.PrintFieldID values " & _
                                      "(@PrintListID, @Field, @Left, @Top, @Bottom, @Right, @RuleField1, @RuleField2, @RuleOperator, @Section, @FontName, @Size, @FontStyle, @Format, @Align, @Color, @Padding, @TotalLength, @PaddingChar)"
                    ' ExecuteScalar returns the PrintFieldID emitted by OUTPUT inserted.
                    ' ChangeProperty stores it in mID, and OnIdChanged lets listeners react to the
                    ' new key.
                    ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                    OnPropertyChange("ID")
                    OnIdChanged()
                Else
                    ' The ID parameter is added only for the update, because the insert statement
                    ' does not reference it.
                    Cmd.Parameters.AddWithValue("PrintFieldID", mID)
                    Cmd.CommandText = "Update PrintFields set Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator,Section=@Section,FontName=@FontName,Size=@Size,FontStyle=@FontStyle,Format=@Format,Align=@Align, Color=@Color, Padding=@Padding, TotalLength=@TotalLength, PaddingChar=@PaddingChar where PrintFieldID=@PrintFieldID"
                    Cmd.ExecuteNonQuery()
                End If

                SqlCon.Close()
            Else
                Throw New WarningException("PrintFeltet hører ikke til noen printliste")
            End If
        Else
            ' A validation failure reports ValidateMe's message on a second line.
            Throw New WarningException("PrintFeltet er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' IChild entry point for loading a parent's fields. It filters on the parent's ID and keeps
    ''' the reader open, so the caller can fill further siblings from the same reader.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "PrintListID=" & CStr(Parent.ID), False)
    End Function

    ''' <summary>
    ''' Field is the only rule. In VB, Nothing also compares equal to String.Empty, so a Nothing
    ''' Field makes the object invalid too; any other value clears the message.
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

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' Object-level error for data binding, equal to the current validation message.
    ''' </summary>
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are never reported: every column name yields an empty string, so bound
    ''' controls see only the object-level Error.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

End Class
