' Keeps one label-sheet layout (page size, margins, orientation, label grid and spacing, plus a
' child list of fields) in step with the LabelLayouts table and with XML. FetchMe fills the fields
' from a data reader, SaveMe inserts or updates depending on whether the ID is still 0, and
' DeleteMe handles the child list before removing the row. ValidateMe rebuilds a rule dictionary
' keyed by property name, which feeds IsValid, the IDataErrorInfo members, and the check that
' stops SaveMe. The field list is created lazily and its change events mark the layout changed and
' revalidate it.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("Name,Width,Height,Landscape,MultiPage,LabelCountX,LabelCountY", "Name", "Etikett", "Etiketter")> _
Public Class LabelLayout
    Inherits ObjectBase
    Implements IDataErrorInfo, System.Xml.Serialization.IXmlSerializable

    ''' <summary>
    ''' The key column name is set before Init so that base-class code running during initialisation
    ''' already sees it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mSqlId = "LabelLayoutId"
        Init()
    End Sub
    ''' <summary>
    ''' An ID of 0 or a failed fetch both fall back to Init, so the object ends up either loaded or
    ''' blank, never half-filled.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        mSqlId = "LabelLayoutId"

        If ID = 0 OrElse Not FetchMe(ID) Then Init()
    End Sub
    ''' <summary>
    ''' Name is assigned through the property after Init, so the Name rule is re-evaluated and
    ''' change notification fires.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.New()
        mSqlId = "LabelLayoutId"
        Init()
        Me.Name = Name
    End Sub
#Region " Fields"
    ''' <summary>
    ''' Stays Nothing until the LabelLayoutFields property first builds it; FetchMe and SaveMe check
    ''' for Nothing rather than forcing creation.
    ''' </summary>
    Private mLabelLayoutFields As SmartList(Of LabelLayoutField)

    Private mName As String
    Private mDescription As String
    Private mWidth As Single
    Private mHeight As Single
    Private mMarginX As Single
    Private mMarginY As Single
    Private mLandscape As Boolean
    Private mMultiPage As Boolean
    Private mLabelWidth As Single
    Private mLabelHeight As Single
    Private mLabelCountX As Integer
    Private mLabelCountY As Integer
    Private mLabelGapX As Single
    Private mLabelGapY As Single
#End Region
#Region " Properties"
    ''' <summary>
    ''' Only Name, Width and Height call ValidateMe in their setters, because those are the only
    ''' scalar values with a rule.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.StringType, "", 200, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 200, "Beskrivelse")> _
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If
        End Set
    End Property
    ''' <summary>
    ''' A value of 0 or below sets the "Width" rule, so the layout becomes invalid until a positive
    ''' width is given.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.StringType, "", 50, "Bredde")> _
    Public Property Width() As Single
        Get
            Return mWidth
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mWidth, value) Then
                ValidateMe()
                OnPropertyChange("Width")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 50, "Høyde")> _
    Public Property Height() As Single
        Get
            Return mHeight
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mHeight, value) Then
                ValidateMe()
                OnPropertyChange("Height")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The margin, orientation, label-size, count and gap setters only raise change notification;
    ''' no validation rule depends on them.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "H. Marg")> _
    Public Property MarginX() As Single
        Get
            Return mMarginX
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mMarginX, value) Then
                OnPropertyChange("MarginX")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "V. Marg")> _
    Public Property MarginY() As Single
        Get
            Return mMarginY
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mMarginY, value) Then
                OnPropertyChange("MarginY")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 70, "Liggende")> _
    Public Property Landscape() As Boolean
        Get
            Return mLandscape
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mLandscape, value) Then
                OnPropertyChange("Landscape")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 70, "Multiark")> _
    Public Property MultiPage() As Boolean
        Get
            Return mMultiPage
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mMultiPage, value) Then
                OnPropertyChange("MultiPage")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "Etikettbredde")> _
    Public Property LabelWidth() As Single
        Get
            Return mLabelWidth
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mLabelWidth, value) Then
                OnPropertyChange("LabelWidth")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "Etiketthøyde")> _
    Public Property LabelHeight() As Single
        Get
            Return mLabelHeight
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mLabelHeight, value) Then
                OnPropertyChange("LabelHeight")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 70, "H. Antall")> _
    Public Property LabelCountX() As Integer
        Get
            Return mLabelCountX
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLabelCountX, value) Then
                OnPropertyChange("LabelCountX")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 70, "V. Antall")> _
    Public Property LabelCountY() As Integer
        Get
            Return mLabelCountY
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mLabelCountY, value) Then
                OnPropertyChange("LabelCountY")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "H. Mellomrom")> _
    Public Property LabelGapX() As Single
        Get
            Return mLabelGapX
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mLabelGapX, value) Then
                OnPropertyChange("LabelGapX")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.StringType, "", 40, "V. Mellomrom")> _
    Public Property LabelGapY() As Single
        Get
            Return mLabelGapY
        End Get
        Set(ByVal value As Single)
            If ChangeProperty(mLabelGapY, value) Then
                OnPropertyChange("LabelGapY")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The list is created with this layout passed as owner on first access, and the handlers are
    ''' attached once here.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartListType, "", 100, "Felter")> _
    Public ReadOnly Property LabelLayoutFields() As SmartList(Of LabelLayoutField)
        Get
            If mLabelLayoutFields Is Nothing Then
                mLabelLayoutFields = New SmartList(Of LabelLayoutField)(Me)
                ' Both handlers make edits inside the child list reach the layout's own state and
                ' validity.
                AddHandler mLabelLayoutFields.ListChanged, AddressOf ListChanged
                AddHandler mLabelLayoutFields.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mLabelLayoutFields
        End Get
    End Property
    ''' <summary>
    ''' Any add, remove or item change in the field list marks the layout as changed and revalidates
    ''' it. For example, removing the last field sets the "LabelLayoutFields" rule and makes the
    ''' layout invalid.
    ''' </summary>
    Private Sub ListChanged(sender As Object, e As ListChangedEventArgs)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        SetIsChanged(True)
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Called when the list's validity flips, so an invalid field makes the layout invalid without
    ''' any change to the list itself.
    ''' </summary>
    Public Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

#End Region
#Region " ObjectBase Implementation"
    ''' <summary>
    ''' Assigning Nothing to the Single, Integer and Boolean fields sets them to 0 or False, so
    ''' Width and Height fail their positive-number rules.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDescription = String.Empty
        mWidth = Nothing
        mHeight = Nothing
        mMarginX = Nothing
        mMarginY = Nothing
        mLandscape = Nothing
        mMultiPage = Nothing
        mLabelWidth = Nothing
        mLabelHeight = Nothing
        mLabelCountX = Nothing
        mLabelCountY = Nothing
        mLabelGapX = Nothing
        mLabelGapY = Nothing

        ' ValidateMe runs first so the error texts are current, then the layout is forced invalid
        ' whatever ValidateMe concluded.
        ValidateMe()
        SetIsValid(False)
    End Sub

    ''' <summary>
    ''' The child list is marked deleted and its changes accepted before the Delete statement for
    ''' the layout row runs.
    ''' </summary>
    Protected Overrides Sub DeleteMe()

        LabelLayoutFields.MarkItemsDeleted()
        LabelLayoutFields.AcceptChanges()

        Dim cmd As SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("LabelLayoutId", mID)
        cmd.CommandText = "Delete from LabelLayouts where LabelLayoutId=@LabelLayoutId"
        ' The connection is opened only if it is closed, and the Finally block closes it whether
        ' or not the delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict; it is turned into a WarningException
            ' naming the layout and the table reported in the error text, and all other SQL errors
            ' are rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' When no reader is passed in, the method runs its own Select, optionally narrowed by the
    ''' Filter text, and reads one row. A caller that passes an open reader with CloseReader False
    ''' can call it repeatedly to load one row per call.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select LabelLayoutId, Name, Width, Height, MarginX, MarginY, Landscape, MultiPage, LabelWidth, LabelHeight, LabelCountX, LabelCountY, LabelGapX, LabelGapY, Description from LabelLayouts"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' also closes SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' The column ordinals below must match the order of the Select list above.
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            ' The decimal column values are converted to Single, which can lose precision on
            ' values with many digits.
            mWidth = SqlReader.GetDecimal(2)
            mHeight = SqlReader.GetDecimal(3)
            mMarginX = SqlReader.GetDecimal(4)
            mMarginY = SqlReader.GetDecimal(5)
            mLandscape = SqlReader.GetBoolean(6)
            mMultiPage = SqlReader.GetBoolean(7)
            mLabelWidth = CSng(SqlReader.GetDecimal(8))
            mLabelHeight = CSng(SqlReader.GetDecimal(9))
            ' CInt rounds a decimal to the nearest even integer on a tie, so 2.5 becomes 2 and 3.5
            ' becomes 4.
            mLabelCountX = CInt(SqlReader.GetDecimal(10))
            mLabelCountY = CInt(SqlReader.GetDecimal(11))
            mLabelGapX = CSng(SqlReader.GetDecimal(12))
            mLabelGapY = CSng(SqlReader.GetDecimal(13))
            mDescription = SqlReader.GetString(14)
            ' The reader is left open when CloseReader is False so the caller can keep reading
            ' further rows.
            If CloseReader Then SqlReader.Close()

            ' The child list is refilled only if it already exists; otherwise it will be built
            ' fresh on first access.
            If Not mLabelLayoutFields Is Nothing Then mLabelLayoutFields.Fill(Me)

            ' Loaded data counts as unchanged, and validation then runs on the loaded values.
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name is passed because every field has just been replaced at once.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' A reader with no row is always closed here, even when CloseReader is False.
            SqlReader.Close()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Only Name and Description get explicit values here; ValidateMe needs mName to be non-Nothing
    ''' for its Length check.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "LabelLayoutId"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
        ' The backing field is set directly, so a fresh layout starts invalid regardless of the
        ' result ValidateMe reached.
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Saving requires IsValid; otherwise a WarningException carrying the current error text is
    ''' thrown and nothing is written.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Description", mDescription)
            cmd.Parameters.AddWithValue("Width", mWidth)
            cmd.Parameters.AddWithValue("Height", mHeight)
            cmd.Parameters.AddWithValue("MarginX", mMarginX)
            cmd.Parameters.AddWithValue("MarginY", mMarginY)
            cmd.Parameters.AddWithValue("Landscape", mLandscape)
            cmd.Parameters.AddWithValue("MultiPage", mMultiPage)
            cmd.Parameters.AddWithValue("LabelWidth", mLabelWidth)
            cmd.Parameters.AddWithValue("LabelHeight", mLabelHeight)
            cmd.Parameters.AddWithValue("LabelCountX", mLabelCountX)
            cmd.Parameters.AddWithValue("LabelCountY", mLabelCountY)
            cmd.Parameters.AddWithValue("LabelGapX", mLabelGapX)
            cmd.Parameters.AddWithValue("LabelGapY", mLabelGapY)

            ' An ID of 0 means the row has never been stored. The OUTPUT clause returns the new
            ' identity value, which ExecuteScalar reads back into mID.
            If mID = 0 Then
                cmd.CommandText = "Insert into LabelLayouts (Name, Description, Width, Height, MarginX, MarginY, Landscape, MultiPage, LabelWidth, LabelHeight, LabelCountX, LabelCountY, LabelGapX, LabelGapY) output inserted.LabelLayoutId values (@Name, @Description, @Width, @Height, @MarginX, @MarginY, @Landscape, @MultiPage, @LabelWidth, @LabelHeight, @LabelCountX, @LabelCountY, @LabelGapX, @LabelGapY)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The key parameter is added only for the Update, since the Insert lets the
                ' database generate it.
                cmd.Parameters.AddWithValue("LabelLayoutId", mID)
                cmd.CommandText = "Update LabelLayouts set Name=@Name, Description=@Description, Width=@Width, Height=@Height, MarginX=@MarginX, MarginY=@MarginY, Landscape=@Landscape, MultiPage=@MultiPage,LabelWidth=@LabelWidth,LabelHeight=@LabelHeight,LabelCountX=@LabelCountX,LabelCountY=@LabelCountY,LabelGapX=@LabelGapX,LabelGapY=@LabelGapY where LabelLayoutId=@LabelLayoutId"
                cmd.ExecuteNonQuery()
            End If

            SqlCon.Close()

            ' The child list's pending changes are accepted only if the list was ever created.
            If Not mLabelLayoutFields Is Nothing Then mLabelLayoutFields.AcceptChanges()
        Else
            Throw New WarningException("Etikettlayout er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

#End Region
#Region " Validation"
    ''' <summary>
    ''' Each rule is stored under the property name it concerns and removed once satisfied. For
    ''' example, an empty Name with Width 0 leaves two entries, so Error holds both messages
    ''' separated by newlines and IsValid becomes False.
    ''' </summary>
    Protected Sub ValidateMe()
        If mName.Length = 0 Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If
        If mWidth <= 0 Then
            mRules("Width") = "Bredde nå være et positivt tall"
        Else
            mRules.Remove("Width")
        End If
        If mHeight <= 0 Then
            mRules("Height") = "Høyde nå være et positivt tall"
        Else
            mRules.Remove("Height")
        End If
        ' Reading LabelLayoutFields here creates the list if needed, so validation always sees a
        ' list, possibly empty.
        If LabelLayoutFields.Count = 0 Then
            mRules("LabelLayoutFields") = "Etiketten inneholder ingen felter"
        ElseIf LabelLayoutFields.IsValid = False Then
            mRules("LabelLayoutFields") = "Etiketten inneholder felter med feil"
        Else
            mRules.Remove("LabelLayoutFields")
        End If

        ' The Error property changes and is announced only when the joined text actually differs
        ' from before.
        If mRules.Count > 0 Then
            Dim a(mRules.Count) As String
            mRules.Values.CopyTo(a, 0)
            Dim Errors As String = Join(a, vbNewLine)
            If mError <> Errors Then
                mError = Errors
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

    ''' <summary>
    ''' Holds the joined messages of all broken rules, or an empty string when there are none.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Maps a property name to its current error message. Only properties with a broken rule have
    ''' an entry.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the message for one property, or an empty string when that property has no broken
    ''' rule.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region
#Region " Xml Serialization"

    ''' <summary>
    ''' Returning Nothing is the usual pattern for IXmlSerializable, where the schema is not
    ''' supplied by the type.
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the elements that WriteXml produces, in any order, and ignores unknown elements.
    ''' Values are assigned through the properties, so each change runs change tracking and
    ''' validation. Fields are appended to the existing list rather than replacing it.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        ' Consumes the enclosing LabelLayout start tag that the serializer wrapped around the
        ' content.
        reader.ReadStartElement("LabelLayout")
        Do While Not reader.EOF
            Select Case reader.NodeType
                Case System.Xml.XmlNodeType.Element
                    Select Case reader.Name
                        Case "Name"
                            Name = reader.ReadElementContentAsString
                        Case "Description"
                            Description = reader.ReadElementContentAsString
                        Case "Width"
                            Width = reader.ReadElementContentAsFloat
                        Case "Height"
                            Height = reader.ReadElementContentAsFloat
                        Case "MarginX"
                            MarginX = reader.ReadElementContentAsFloat
                        Case "MarginY"
                            MarginY = reader.ReadElementContentAsFloat
                        Case "Landscape"
                            Landscape = reader.ReadElementContentAsBoolean
                        ' The element name is "Multipage" with a lowercase p, matching the name
                        ' WriteXml writes.
                        Case "Multipage"
                            MultiPage = reader.ReadElementContentAsBoolean
                        Case "LabelWidth"
                            LabelWidth = reader.ReadElementContentAsFloat
                        Case "LabelHeight"
                            LabelHeight = reader.ReadElementContentAsFloat
                        Case "LabelCountX"
                            LabelCountX = reader.ReadElementContentAsInt
                        Case "LabelCountY"
                            LabelCountY = reader.ReadElementContentAsInt
                        Case "LabelGapX"
                            LabelGapX = reader.ReadElementContentAsFloat
                        Case "LabelGapY"
                            LabelGapY = reader.ReadElementContentAsFloat
                        Case "LabelLayoutFields"
                            ' A subtree reader keeps field deserialization from reading past the
                            ' end of the LabelLayoutFields element. Read moves it onto that
                            ' element before the loop.
                            Dim r As System.Xml.XmlReader = reader.ReadSubtree
                            r.Read()
                            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(LabelLayoutField))
                            Do While Not r.EOF
                                If r.Name = "LabelLayoutField" Then
                                    Dim field As LabelLayoutField = DirectCast(ser.Deserialize(r), LabelLayoutField)
                                    ' Each deserialized field is attached to this layout before
                                    ' being added to the list.
                                    field.SetParent(Me)
                                    LabelLayoutFields.Add(field)
                                Else
                                    r.Read()
                                End If
                            Loop
                            ' Closing the subtree reader leaves the outer reader on the end tag of
                            ' LabelLayoutFields, which the EndElement case then consumes.
                            r.Close()
                        Case Else
                            reader.Skip()
                    End Select
                Case System.Xml.XmlNodeType.EndElement
                    ' Consumes end tags, including the final closing LabelLayout tag, until the
                    ' reader reaches EOF.
                    reader.ReadEndElement()
                Case Else
                    reader.Skip()
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Writes only the child elements; the serializer supplies the enclosing element. The element
    ''' names must match the cases in ReadXml for a round trip to work.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

        WriteElement(writer, "Name", mName)
        WriteElement(writer, "Description", mDescription)
        WriteElement(writer, "Width", mWidth)
        WriteElement(writer, "Height", mHeight)
        WriteElement(writer, "MarginX", mMarginX)
        WriteElement(writer, "MarginY", mMarginY)
        WriteElement(writer, "Landscape", mLandscape)
        WriteElement(writer, "Multipage", mMultiPage)
        WriteElement(writer, "LabelWidth", mLabelWidth)
        WriteElement(writer, "LabelHeight", mLabelHeight)
        WriteElement(writer, "LabelCountX", mLabelCountX)
        WriteElement(writer, "LabelCountY", mLabelCountY)
        WriteElement(writer, "LabelGapX", mLabelGapX)
        WriteElement(writer, "LabelGapY", mLabelGapY)

        writer.WriteStartElement("LabelLayoutFields")
        Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(LabelLayoutField))
        ' Each field is written with its own XmlSerializer output, producing the LabelLayoutField
        ' elements that ReadXml looks for.
        For Each field As LabelLayoutField In mLabelLayoutFields
            ser.Serialize(writer, field)
        Next
        writer.WriteEndElement()

    End Sub

    ''' <summary>
    ''' WriteValue formats Single, Integer and Boolean in XML schema form, which the
    ''' ReadElementContentAs methods parse back.
    ''' </summary>
    Private Sub WriteElement(ByVal Writer As System.Xml.XmlWriter, ByVal Name As String, ByVal Value As Object)
        Writer.WriteStartElement(Name)
        Writer.WriteValue(Value)
        Writer.WriteEndElement()
    End Sub
#End Region
End Class
