' Holds one sheet-label layout (sheet size, margins, orientation, label size, label grid and gaps)
' together with a child list of fields, and keeps a per-property error list that backs
' IDataErrorInfo. The Name, Width and Height setters, changes to the field list, loads and resets
' all rerun ValidateMe, which rebuilds the rule dictionary, the joined error text and the validity
' flag. SaveMe writes only while that flag is set: it inserts when mID is zero and updates
' otherwise. FetchMe fills the fields from one LabelLayouts row, either through its own query or
' from a reader the caller passes in. ReadXml and WriteXml move the same values to and from XML,
' with each field handled by XmlSerializer inside a LabelLayoutFields element.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
Imports System.Runtime.Remoting.Messaging
Imports System.Xml
Imports System.Xml.Serialization


<PELLANOR.ALTALIOClassAttribute("Name,Width,Height,Landscape,MultiPage,LabelCountX,LabelCountY", "Name", "Etikett", "Etiketter")>
Public Class LabelLayout
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IXmlSerializable
    ''' <summary>
    ''' Created lazily by the LabelLayoutFields property, which also attaches the change
    ''' handlers. FetchMe, SaveMe and WriteXml use this field directly rather than the property.
    ''' </summary>
    Dim mLabelLayoutFields As SmartList(Of LabelLayoutField)
    Dim mName As String
    Dim mDescription As String
    Dim mWidth As Single
    Dim mHeight As Single
    Dim mMarginX As Single
    Dim mMarginY As Single
    Dim mLandscape As Boolean
    Dim mMultiPage As Boolean
    Dim mLabelWidth As Single
    Dim mLabelHeight As Single
    Dim mLabelCountX As Int32
    Dim mLabelCountY As Int32
    Dim mLabelGapX As Single
    Dim mLabelGapY As Single
    ''' <summary>
    ''' All current rule messages joined with CRLF, or empty once every rule passes; SaveMe puts
    ''' it in its exception text and IDataErrorInfo.Error returns it.
    ''' </summary>
    Dim mError As String
    ''' <summary>
    ''' Maps a property name to its failing message. A key is present only while that rule
    ''' fails, so Count = 0 means the layout is valid.
    ''' </summary>
    Dim mRules As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.New()
        mSqlId = "LabelLayoutId"
        Init()
    End Sub

    Public Sub New(ID As Integer)
        MyBase.New()
        mSqlId = "LabelLayoutId"
        ' ID 0 means a new, unsaved layout. If no row matches the ID, the object falls back to
        ' the same empty state as the parameterless constructor; for example, New(5) with no
        ' row 5 gives an empty layout with mID unchanged by FetchMe.
        If ID = 0 OrElse Not FetchMe(Nothing, "LabelLayoutId=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(Name As String)
        MyBase.New()
        mSqlId = "LabelLayoutId"
        ' Init runs first and the name is then set through the property, so validation and
        ' change notification run for it.
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Navn på etikett (navnet vises i valg av etikett). 
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 200, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get

        Set(value As String)
            ' ValidateMe runs only when ChangeProperty reports a new value. Because it runs
            ' before the Name notification, listeners see the updated Error text when they
            ' react.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Beskrivelse av etiketten
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 200, "Beskrivelse")>
    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            ' Description has no rule, so it does not revalidate.
            If ChangeProperty(mDescription, value) Then
                OnPropertyChange("Description")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Bredde i mm på hele arket
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 50, "Bredde")>
    Public Property Width As Single
        Get
            Return mWidth
        End Get

        Set(value As Single)
            If ChangeProperty(mWidth, value) Then
                ValidateMe()
                OnPropertyChange("Width")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Høyde i mm på hele arket
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 50, "Høyde")>
    Public Property Height As Single
        Get
            Return mHeight
        End Get

        Set(value As Single)
            If ChangeProperty(mHeight, value) Then
                ValidateMe()
                OnPropertyChange("Height")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter and the ones below for margins, orientation, label size, counts and gaps
    ''' only notify; no rule checks them, so zero or negative values are accepted and leave
    ''' IsValid unchanged.
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "H. Marg")>
    Public Property MarginX As Single
        Get
            Return mMarginX
        End Get
        Set(value As Single)
            If ChangeProperty(mMarginX, value) Then
                OnPropertyChange("MarginX")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "V. Marg")>
    Public Property MarginY As Single
        Get
            Return mMarginY
        End Get
        Set(value As Single)
            If ChangeProperty(mMarginY, value) Then
                OnPropertyChange("MarginY")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 70, "Liggende")>
    Public Property Landscape As Boolean
        Get
            Return mLandscape
        End Get
        Set(value As Boolean)
            If ChangeProperty(mLandscape, value) Then
                OnPropertyChange("Landscape")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 70, "Multiark")>
    Public Property MultiPage As Boolean
        Get
            Return mMultiPage
        End Get
        Set(value As Boolean)
            If ChangeProperty(mMultiPage, value) Then
                OnPropertyChange("MultiPage")
            End If
        End Set
    End Property


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "Etikettbredde")>
    Public Property LabelWidth As Single
        Get
            Return mLabelWidth
        End Get
        Set(value As Single)
            If ChangeProperty(mLabelWidth, value) Then
                OnPropertyChange("LabelWidth")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "Etiketthøyde")>
    Public Property LabelHeight As Single
        Get
            Return mLabelHeight
        End Get
        Set(value As Single)
            If ChangeProperty(mLabelHeight, value) Then
                OnPropertyChange("LabelHeight")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 70, "H. Antall")>
    Public Property LabelCountX As Int32
        Get
            Return mLabelCountX
        End Get
        Set(value As Int32)
            If ChangeProperty(mLabelCountX, value) Then
                OnPropertyChange("LabelCountX")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 70, "V. Antall")>
    Public Property LabelCountY As Int32
        Get
            Return mLabelCountY
        End Get
        Set(value As Int32)
            If ChangeProperty(mLabelCountY, value) Then
                OnPropertyChange("LabelCountY")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "H. Mellomrom")>
    Public Property LabelGapX As Single
        Get
            Return mLabelGapX
        End Get
        Set(value As Single)
            If ChangeProperty(mLabelGapX, value) Then
                OnPropertyChange("LabelGapX")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsText, "", 40, "V. Mellomrom")>
    Public Property LabelGapY As Single
        Get
            Return mLabelGapY
        End Get
        Set(value As Single)
            If ChangeProperty(mLabelGapY, value) Then
                OnPropertyChange("LabelGapY")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Felter som er en del av etikettlayouten
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.jsList, "", 100, "Felter")>
    Public ReadOnly Property LabelLayoutFields As SmartList(Of LabelLayoutField)
        Get
            ' The handlers are attached once, when the list is first created. ListChanged
            ' marks the layout itself as changed, and IsValidChanged lets an invalid field
            ' make the layout invalid.
            If mLabelLayoutFields Is Nothing Then
                mLabelLayoutFields = New SmartList(Of LabelLayoutField)(Me)
                AddHandler mLabelLayoutFields.ListChanged, AddressOf ListChanged
                AddHandler mLabelLayoutFields.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mLabelLayoutFields
        End Get
    End Property

    Private Sub ListChanged(sender As Object, e As ListChangedEventArgs)
        ' Any add, remove or edit in the field list marks the parent layout as changed and
        ' revalidates it, because an empty list or an invalid field is one of the layout's
        ' rules.
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        SetIsChanged(True)
        ValidateMe()
    End Sub

    Public Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every value to empty or zero. ValidateMe then records the Name, Width, Height and
    ''' field errors, and SetIsValid(False) forces the layout to be invalid in any case.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDescription = String.Empty

        mWidth = 0
        mHeight = 0
        mMarginX = 0
        mMarginY = 0
        mLandscape = False
        mMultiPage = False
        mLabelWidth = 0
        mLabelHeight = 0
        mLabelCountX = 0
        mLabelCountY = 0
        mLabelGapX = 0
        mLabelGapY = 0
        ValidateMe()
        SetIsValid(False)
    End Sub

    ''' <summary>
    ''' The field list is marked deleted and its changes are accepted before the layout row is
    ''' deleted. If the row delete then fails, the field step has already run.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        LabelLayoutFields.MarkItemsDeleted()
        LabelLayoutFields.AcceptChanges()

        Dim cmd = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("LabelLayoutId", mID)
        cmd.CommandText = "Delete from LabelLayouts where LabelLayoutId=@LabelLayoutId"

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint violation. It is turned into a
            ' WarningException naming this layout and the table parsed from the error message;
            ' any other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName,
                                                          PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Closes the connection on success and on failure.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With SqlReader Nothing, the method builds and opens its own reader. With a reader from
    ''' the caller, it only reads that reader's next row, and CloseReader = False lets the
    ''' caller keep stepping through further rows. Returns False and closes the reader when no
    ''' row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd = SqlCon.CreateCommand
            cmd.CommandText =
                "Select LabelLayoutId, Name, Width, Height, MarginX, MarginY, Landscape, MultiPage, " &
                "LabelWidth, LabelHeight, LabelCountX, LabelCountY, LabelGapX, LabelGapY, Description " &
                "from LabelLayouts"
            ' Filter is appended verbatim after WHERE. An empty filter selects every row, and
            ' only one of them is read here.
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' CommandBehavior.CloseConnection makes closing the reader also close SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            ' The ordinals follow the SELECT column order above, and the two must change
            ' together. The numeric columns are read with GetDecimal, so they must be decimal
            ' in the table. Convert.ToInt32 rounds a decimal count to the nearest even
            ' integer, so 2.5 becomes 2.
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            mWidth = Convert.ToSingle(SqlReader.GetDecimal(2))
            mHeight = Convert.ToSingle(SqlReader.GetDecimal(3))
            mMarginX = Convert.ToSingle(SqlReader.GetDecimal(4))
            mMarginY = Convert.ToSingle(SqlReader.GetDecimal(5))
            mLandscape = SqlReader.GetBoolean(6)
            mMultiPage = SqlReader.GetBoolean(7)
            mLabelWidth = Convert.ToSingle(SqlReader.GetDecimal(8))
            mLabelHeight = Convert.ToSingle(SqlReader.GetDecimal(9))
            mLabelCountX = Convert.ToInt32(SqlReader.GetDecimal(10))
            mLabelCountY = Convert.ToInt32(SqlReader.GetDecimal(11))
            mLabelGapX = Convert.ToSingle(SqlReader.GetDecimal(12))
            mLabelGapY = Convert.ToSingle(SqlReader.GetDecimal(13))
            mDescription = SqlReader.GetString(14)

            If CloseReader Then
                SqlReader.Close()
            End If

            ' The field list is refilled only if it has already been created.
            If mLabelLayoutFields IsNot Nothing Then
                mLabelLayoutFields.Fill(Me)
            End If

            ' The loaded row counts as unchanged. ValidateMe runs after the values are set, so
            ' IsValid and Error describe the stored data.
            SetObjectState(IObjectBase.ObjectStateEnum.NotChanged)
            SetIsChanged(False)

            ValidateMe()

            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function

    ''' <summary>
    ''' The strings are set to empty rather than left as Nothing, because ValidateMe reads
    ''' mName.Length. The layout then starts invalid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "LabelLayoutId"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Refuses to write an invalid layout and throws a WarningException whose text lists every
    ''' current rule message.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            Dim cmd = SqlCon.CreateCommand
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

            ' mID = 0 marks a row that is not yet stored. OUTPUT inserted.LabelLayoutId
            ' returns the new identity as the single value read by ExecuteScalar, and that
            ' value becomes mID, so a later save takes the update branch.
            If mID = 0 Then
                cmd.CommandText = "Insert into LabelLayouts " &
                                  "(Name, Description, Width, Height, MarginX, MarginY, Landscape, MultiPage, " &
                                  "LabelWidth, LabelHeight, LabelCountX, LabelCountY, LabelGapX, LabelGapY) " &
                                  "output inserted.LabelLayoutId " &
                                  "values " &
                                  "(@Name, @Description, @Width, @Height, @MarginX, @MarginY, @Landscape, @MultiPage, " &
                                  "@LabelWidth, @LabelHeight, @LabelCountX, @LabelCountY, @LabelGapX, @LabelGapY)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The key parameter is needed only by the UPDATE; the INSERT gets its key from
                ' the database.
                cmd.Parameters.AddWithValue("LabelLayoutId", mID)
                cmd.CommandText = "Update LabelLayouts " &
                                  "set " &
                                  "Name=@Name, " &
                                  "Description=@Description, " &
                                  "Width=@Width, " &
                                  "Height=@Height, " &
                                  "MarginX=@MarginX, " &
                                  "MarginY=@MarginY, " &
                                  "Landscape=@Landscape, " &
                                  "MultiPage=@MultiPage," &
                                  "LabelWidth=@LabelWidth," &
                                  "LabelHeight=@LabelHeight," &
                                  "LabelCountX=@LabelCountX," &
                                  "LabelCountY=@LabelCountY," &
                                  "LabelGapX=@LabelGapX," &
                                  "LabelGapY=@LabelGapY" &
                                  " where LabelLayoutId=@LabelLayoutId"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()

            ' The field list's changes are accepted only if the list was ever created.
            If mLabelLayoutFields IsNot Nothing Then
                mLabelLayoutFields.AcceptChanges()
            End If
        Else
            Throw New WarningException("Etikettlayout er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Re-checks four rules: Name not empty, Width &gt; 0, Height &gt; 0, and at least one
    ''' field with every field valid. Each rule adds or removes its own key, so calling this
    ''' repeatedly is harmless. Example: name "A4", Width 0, Height 297 and one valid field
    ''' leave only the Width key, so Error becomes "Bredde nå være et positivt tall" and IsValid
    ''' becomes False.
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

        ' Reading the property here creates the field list if it does not exist yet. An empty
        ' list fails the rule.
        If LabelLayoutFields.Count = 0 Then
            mRules("LabelLayoutFields") = "Etiketten inneholder ingen felter"
        Else
            If Not LabelLayoutFields.IsValid Then
                mRules("LabelLayoutFields") = "Etiketten inneholder felter med feil"
            Else
                mRules.Remove("LabelLayoutFields")
            End If
        End If

        If mRules.Count > 0 Then
            ' VB arrays are declared by upper bound, so Count - 1 gives room for exactly Count
            ' messages. The messages are joined in the dictionary's enumeration order.
            Dim s(mRules.Count - 1) As String
            mRules.Values.CopyTo(s, 0)
            Dim NewError = Join(s, vbCrLf)
            ' The Error notification is raised only when the joined text actually differs,
            ' which avoids redundant change notifications.
            If mError <> NewError Then
                mError = NewError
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

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Keys are property names: "Name", "Width", "Height" and "LabelLayoutFields". Any other
    ''' column name, or a rule that currently passes, gives an empty string.
    ''' </summary>
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Function GetSchema() As Schema.XmlSchema Implements IXmlSerializable.GetSchema
        ' Returning Nothing is allowed for IXmlSerializable and means no schema is supplied.
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects to be positioned on a LabelLayout start element and reads until the reader
    ''' reaches EOF. Known elements are assigned through the property setters, so Name, Width
    ''' and Height revalidate and every change notifies. Unknown elements are skipped.
    ''' </summary>
    Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        reader.ReadStartElement("LabelLayout")

        Do While Not reader.EOF
            Select Case reader.NodeType
                Case XmlNodeType.Element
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
                        ' Spelled "Multipage" with a lowercase p, matching WriteXml. The two
                        ' spellings must stay identical, otherwise the value falls to the Case
                        ' Else branch and is skipped.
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

                        ' ReadSubtree gives a reader limited to this element, and the first
                        ' Read positions it on the LabelLayoutFields start tag. Each
                        ' LabelLayoutField child is deserialized, which advances past that
                        ' child; any other node is stepped over. Fields are appended to the
                        ' existing list, which is not cleared first.
                        Case "LabelLayoutFields"
                            Dim SubTree As XmlReader = reader.ReadSubtree()
                            SubTree.Read()
                            Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(LabelLayoutField))
                            Do While SubTree.EOF = False
                                If SubTree.Name = "LabelLayoutField" Then
                                    Dim o As LabelLayoutField = DirectCast(Serializer.Deserialize(SubTree), LabelLayoutField)
                                    ' The parent is set before Add, so the field already
                                    ' belongs to this layout when ListChanged triggers
                                    ' revalidation.
                                    o.SetParent(Me)
                                    LabelLayoutFields.Add(o)
                                Else
                                    SubTree.Read()
                                End If
                            Loop
                            ' Closing the subtree reader leaves the outer reader on the
                            ' LabelLayoutFields end tag, which the EndElement branch below
                            ' then consumes.
                            SubTree.Close()
                        Case Else
                            reader.Skip()
                    End Select

                ' Consumes both the LabelLayoutFields end tag and the closing LabelLayout tag.
                Case XmlNodeType.EndElement
                    reader.ReadEndElement()

                Case Else
                    reader.Skip()
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Writes only the child elements, not a LabelLayout wrapper; ReadXml expects that wrapper
    ''' to be present already. The element names and their order must match the names tested in
    ''' ReadXml.
    ''' </summary>
    Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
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

        ' Each field is written as a LabelLayoutField element by XmlSerializer, which is the
        ' same form ReadXml deserializes.
        writer.WriteStartElement("LabelLayoutFields")
        Dim Serializer As New Xml.Serialization.XmlSerializer(GetType(LabelLayoutField))
        For Each o In mLabelLayoutFields
            Serializer.Serialize(writer, o)
        Next
        writer.WriteEndElement()
    End Sub

    Private Sub WriteElement(Writer As XmlWriter, Name As String, Value As Object)
        Writer.WriteStartElement(Name)
        ' WriteValue formats by runtime type in XML Schema form, for example a Single as
        ' "210.5" and a Boolean as "true". These are the forms ReadElementContentAsFloat and
        ' ReadElementContentAsBoolean parse back.
        Writer.WriteValue(Value)
        Writer.WriteEndElement()
    End Sub

End Class
