' Represents an order template stored as one row of the OrderTemplates table, along with its order
' documents, auto fields and an optional logo image. The constructors either load a row through
' FetchMe or fall back to MyBase.Init for defaults. Each property setter goes through
' ChangeProperty and raises a change notification only when ChangeProperty reports a change.
' SaveMe inserts or updates the row, and DeleteMe processes the child lists before deleting it.
' ValidateMe keeps mError and the IsValid flag current, and IDataErrorInfo exposes that text; the
' logo is loaded lazily with its own query, separately from FetchMe.
Imports System.Data.SqlClient
Imports PELLANOR.Tools
Imports PELLANOR

<ALTALIOClass("ID,Name", "Name")> _
Public Class OrderTemplate
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo


    Private mOptionalInSearch As Boolean
    Private mAffectsCreditLimit As Boolean
    Private mHideFromSearch As Boolean
    Private mSetDateOnExit As Boolean
    Private mExcludeTurnover As Boolean
    ''' <summary>
    ''' Set once GetImage has run, so a template whose stored logo is null is not queried again on
    ''' every Logo read. FetchMe and ClearMe reset it.
    ''' </summary>
    Private mLogoFetched As Boolean
    Private mLogo As System.Drawing.Image
    Private mRequireFullDelivery As Boolean
    Private mInvoiceFrequency As Integer
    Private mInvoiceFrequencyType As InvoiceFrequencyEnum
    Private mName As String
    Private mAffectsAvailability As Boolean
    Private mCanBeInvoiced As Boolean
    Private mPrintPickingList As Boolean
    Private mPrintInvoice As Boolean
    Private mChooseDocuments As Boolean
    Private mPrintOrderInfoInvoice As Boolean
    ''' <summary>
    ''' Both lists are created lazily by their properties. FetchMe, SaveMe, ValidateMe and ClearMe
    ''' touch them only when they already exist.
    ''' </summary>
    Private mOrderDocuments As SmartList(Of OrderDocument)
    Private mAutoFields As SmartList(Of OrderTemplateAutoField)
    Private mSortorder As Integer

    ''' <summary>
    ''' Holds the newline-joined messages from the last ValidateMe run. It is Nothing until
    ''' ValidateMe first runs, which VB string comparison treats the same as an empty string.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves the object in its initialised, unsaved
    ''' state instead of failing.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        ' Set before FetchMe, because the fetch path is used here without MyBase.Init having run
        ' first.
        mSqlId = "OrderTemplateID"
        If ID = 0 OrElse Not FetchMe(Nothing, "OrderTemplateID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Goes through the property rather than the field, so the change notification and
        ' ValidateMe run for the new name.
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies only the ID and the scalar settings. The logo, the logo-fetched flag, both lists and
    ''' mError are not copied, so the copy's lists start out uncreated and its logo is fetched again
    ''' by ID on first read.
    ''' </summary>
    Public Sub New(ByVal original As OrderTemplate)
        mSqlId = "OrderTemplateID"
        Me.mID = original.mID
        Me.mName = original.mName
        Me.mAffectsAvailability = original.mAffectsAvailability
        Me.mCanBeInvoiced = original.mCanBeInvoiced
        Me.mPrintPickingList = original.mPrintPickingList
        Me.mPrintInvoice = original.mPrintInvoice
        Me.mPrintOrderInfoInvoice = original.mPrintOrderInfoInvoice
        Me.mInvoiceFrequency = original.mInvoiceFrequency
        Me.mInvoiceFrequencyType = original.mInvoiceFrequencyType
        Me.mRequireFullDelivery = original.mRequireFullDelivery
        Me.mSortorder = original.mSortorder
        Me.mExcludeTurnover = original.mExcludeTurnover
        Me.mChooseDocuments = original.mChooseDocuments
        Me.mSetDateOnExit = original.mSetDateOnExit
        Me.mHideFromSearch = original.mHideFromSearch
        Me.mAffectsCreditLimit = original.mAffectsCreditLimit
        Me.mOptionalInSearch = original.mOptionalInSearch
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' ValidateMe runs only on an actual change, because a blank name is the only
            ' per-property rule it checks.
            If ChangeProperty(Of String)(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 72, "Påvirker disponibelt")> _
    Public Property AffectsAvailability() As Boolean
        Get
            Return mAffectsAvailability
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mAffectsAvailability, value) Then OnPropertyChange("AffectsAvailability")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 65, "Kan faktureres")> _
    Public Property CanBeInvoiced() As Boolean
        Get
            Return mCanBeInvoiced
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mCanBeInvoiced, value) Then OnPropertyChange("CanBeInvoiced")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 66, "Skriv plukkliste")> _
    Public Property PrintPickingList() As Boolean
        Get
            Return mPrintPickingList
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mPrintPickingList, value) Then OnPropertyChange("PrintPickingList")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 60, "Skriv faktura")> _
    Public Property PrintInvoice() As Boolean
        Get
            Return mPrintInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mPrintInvoice, value) Then OnPropertyChange("PrintInvoice")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 111, "Skriv ordreinfo på faktura")> _
    Public Property PrintOrderInfoInvoice() As Boolean
        Get
            Return mPrintOrderInfoInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mPrintOrderInfoInvoice, value) Then OnPropertyChange("PrintOrderInfoInvoice")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 70, "Ordredokumenter")> _
    Public ReadOnly Property OrderDocuments() As SmartList(Of OrderDocument)
        Get
            If mOrderDocuments Is Nothing Then
                mOrderDocuments = New SmartList(Of OrderDocument)(Me)
                ' ListIsValidChanged is hooked only here, so changes in the validity of the
                ' document list feed back into the template's own validity.
                AddHandler mOrderDocuments.ListChanged, AddressOf ListChanged
                AddHandler mOrderDocuments.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mOrderDocuments
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 100, "AutoFelter", False, True, True)> _
    Public ReadOnly Property AutoFields() As SmartList(Of OrderTemplateAutoField)
        Get
            If mAutoFields Is Nothing Then
                mAutoFields = New SmartList(Of OrderTemplateAutoField)(Me)
                ' Only ListChanged is hooked here, so edits mark the template dirty, but the
                ' validity of the auto fields never reaches ValidateMe.
                AddHandler mAutoFields.ListChanged, AddressOf ListChanged
            End If
            Return mAutoFields
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 50, "Abo intervall type")> _
    Public Property InvoiceFrequencyType() As InvoiceFrequencyEnum
        Get
            Return mInvoiceFrequencyType
        End Get
        Set(ByVal value As InvoiceFrequencyEnum)
            If ChangeProperty(Of InvoiceFrequencyEnum)(mInvoiceFrequencyType, value) Then OnPropertyChange("InvoiceFrequencyType")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 50, "Abo Intervall")> _
    Public Property InvoiceFrequency() As Integer
        Get
            Return mInvoiceFrequency
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(Of Integer)(mInvoiceFrequency, value) Then
                OnPropertyChange("InvoiceFrequency")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Fulleveres")> _
    Public Property RequireFullDelivery() As Boolean
        Get
            Return mRequireFullDelivery
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mRequireFullDelivery, value) Then OnPropertyChange("RequireFullDelivery")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Logo")> _
    Public Property Logo() As System.Drawing.Image
        Get
            ' The ID > 0 check keeps unsaved templates from querying the database. Once GetImage
            ' has found a null logo, mLogoFetched stops any further queries until the next fetch.
            If mLogo Is Nothing AndAlso Not mLogoFetched AndAlso ID > 0 Then
                GetImage()
            End If
            Return mLogo
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' Assigns the field directly without ChangeProperty, so even assigning the same image
            ' marks the object changed and dirty.
            mLogo = value
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.IsDirty)
            OnPropertyChange("Logo")
        End Set
    End Property

    ''' <summary>
    ''' Reads only the Logo column for the current ID and decodes the bytes into an image. A DBNull
    ''' value leaves mLogo as it was. The connection is closed afterwards, and the fetched flag is
    ''' set whether or not an image was found.
    ''' </summary>
    Protected Sub GetImage()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderTemplateId", mID)
        SqlCmd.CommandText = "Select Logo from OrderTemplates where OrderTemplateId=@OrderTemplateId"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim tmpImage As Object
        tmpImage = SqlCmd.ExecuteScalar
        If Not IsDBNull(tmpImage) Then
            Dim b As Byte()
            b = tmpImage
            mLogo = Drawing.Image.FromStream(New System.IO.MemoryStream(b), True)
        End If
        SqlCon.Close()
        mLogoFetched = True
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 61, "Sortering")> _
    Public Property Sortorder() As Integer
        Get
            Return mSortorder
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(Of Integer)(mSortorder, value) Then OnPropertyChange("Sortorder")
        End Set
    End Property


    ''' <summary>
    ''' Shared handler for both child lists. Any add, remove or item change marks the template as
    ''' changed and dirty, so the owner sees that it has to be saved.
    ''' </summary>
    Public Sub ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.IsDirty)
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 69, "Unnta statistikk")> _
    Public Property ExcludeTurnover() As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mExcludeTurnover, value) Then OnPropertyChange("ExcludeTurnover")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 72, "Velg utskrifter")> _
    Public Property ChooseDocuments() As Boolean
        Get
            Return mChooseDocuments
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mChooseDocuments, value) Then OnPropertyChange("ChooseDocuments")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Sett dato ved bytte")> _
    Public Property SetDateOnExit() As Boolean
        Get
            Return mSetDateOnExit
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(Of Boolean)(mSetDateOnExit, value) Then OnPropertyChange("SetDateOnExit")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Fjern fra søk i kasse")> _
    Public Property HideFromSearch() As Boolean
        Get
            Return mHideFromSearch
        End Get
        Set(value As Boolean)
            ' Turning the flag on is refused when Setup.SharedProVersion is False. The exception
            ' is thrown before ChangeProperty runs, so the field keeps its old value. Setting
            ' False is always accepted.
            If value = True AndAlso Setup.SharedProVersion = False Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne fjerne ordremalen fra søk i kasse")
            End If

            If ChangeProperty(Of Boolean)(mHideFromSearch, value) Then
                OnPropertyChange("HideFromSearch")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Påvirker kredittgrense")> _
    Public Property AffectsCreditLimit() As Boolean
        Get
            Return mAffectsCreditLimit
        End Get
        Set(value As Boolean)
            ' The same SharedProVersion gate as HideFromSearch: only enabling is blocked, and the
            ' field is not changed when it is.
            If value = True AndAlso Setup.SharedProVersion = False Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å få ordremalen til å påvirke kredittgrense")
            End If

            If ChangeProperty(Of Boolean)(mAffectsCreditLimit, value) Then
                OnPropertyChange("AffectsCreditLimit")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Skjul fra søk i kasse")> _
    Public Property OptionalInSearch() As Boolean
        Get
            Return mOptionalInSearch
        End Get
        Set(value As Boolean)
            ' The same gate again. Without SharedProVersion this flag can only stay False or be
            ' cleared.
            If value = True AndAlso Setup.SharedProVersion = False Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne skjule ordremalen fra søk i kasse")
            End If

            If ChangeProperty(Of Boolean)(mOptionalInSearch, value) Then
                OnPropertyChange("OptionalInSearch")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The child lists are marked deleted and their changes accepted before the template row is
    ''' deleted. Reading the properties creates the lists if they do not exist yet.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        OrderDocuments.MarkItemsDeleted()
        OrderDocuments.AcceptChanges()
        AutoFields.MarkItemsDeleted()
        AutoFields.AcceptChanges()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("OrderTemplateID", mID)
        cmd.CommandText = "Delete from OrderTemplates where OrderTemplateID=@OrderTemplateID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, meaning another table still refers to
            ' this template. It becomes a WarningException that names the template and the table
            ' taken from the error message. Any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs on success and on both exception paths, so the connection opened above is
            ' always closed.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one row into the fields. When SqlReader is Nothing, it builds its own query from the
    ''' optional Filter and a reader that closes the connection with it. When a reader is passed in,
    ''' it reads the next row from that reader, so a caller can step through a result set with
    ''' CloseReader set to False. Returns False and closes the reader when no row is left, whatever
    ''' CloseReader says.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select OrderTemplateID, Name, AffectsAvailability, CanBeInvoiced, PrintPickingList, PrintInvoice, PrintOrderInfoInvoice, InvoiceFrequency, RequireFullDelivery, Sortorder, ExcludeTurnover, ChooseDocuments, SetDateOnExit, InvoiceFrequencyType, HideFromSearch, AffectsCreditLimit, OptionalInSearch from OrderTemplates"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            ' Column positions follow the SELECT list above. Adding a column means changing the
            ' query and these indexes together.
            mID = SqlReader(0)
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            mAffectsAvailability = ObjectBase.IsNull(SqlReader(2), False)
            mCanBeInvoiced = ObjectBase.IsNull(SqlReader(3), False)
            mPrintPickingList = ObjectBase.IsNull(SqlReader(4), False)
            mPrintInvoice = ObjectBase.IsNull(SqlReader(5), False)
            ' A null column here defaults to True, unlike the other flags, which matches the True
            ' default used by InitMe and ClearMe.
            mPrintOrderInfoInvoice = ObjectBase.IsNull(SqlReader(6), True)
            mInvoiceFrequency = ObjectBase.IsNull(SqlReader(7), 0)
            mRequireFullDelivery = ObjectBase.IsNull(SqlReader(8), False)
            ' A null sort order falls back to the ID. For example, row 7 with a null Sortorder
            ' gets Sortorder 7.
            mSortorder = ObjectBase.IsNull(SqlReader(9), mID)
            mExcludeTurnover = If(SqlReader.IsDBNull(10) = False, SqlReader.GetBoolean(10), False)
            mChooseDocuments = If(SqlReader.IsDBNull(11) = False, SqlReader.GetBoolean(11), False)
            If SqlReader.IsDBNull(12) = True Then
                mSetDateOnExit = False
            Else
                mSetDateOnExit = SqlReader.GetBoolean(12)
            End If
            If SqlReader.IsDBNull(13) = True Then
                ' A null type becomes Month, the same default that ClearMe uses.
                mInvoiceFrequencyType = InvoiceFrequencyEnum.Month
            Else
                mInvoiceFrequencyType = CType(SqlReader.GetInt32(13), InvoiceFrequencyEnum)
            End If
            mHideFromSearch = SqlReader.GetBoolean(14)
            mAffectsCreditLimit = SqlReader.GetBoolean(15)
            mOptionalInSearch = SqlReader.GetBoolean(16)

            If CloseReader Then
                SqlReader.Close()
            End If
            ' Only lists that already exist are refilled here, so a fetch does not create list
            ' objects nobody has asked for.
            If Not mOrderDocuments Is Nothing Then
                mOrderDocuments.Fill(Me)
            End If
            If Not mAutoFields Is Nothing Then
                mAutoFields.Fill(Me)
            End If
            ' Drops any cached logo so that the next Logo read fetches the image stored for the
            ' newly loaded row.
            mLogo = Nothing
            mLogoFetched = False
            ' State is reset after all fields are assigned, so the load itself does not leave the
            ' object marked as changed. Validation and notifications then run against the loaded
            ' values.
            SetObjectState(IObjectBase.ObjectStateEnum.IsUnchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name tells bound listeners that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Saves only when IsValid is set. Otherwise it throws a WarningException carrying mError,
    ''' without touching the database.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("AffectsAvailability", mAffectsAvailability)
            cmd.Parameters.AddWithValue("CanBeInvoiced", mCanBeInvoiced)
            cmd.Parameters.AddWithValue("PrintPickingList", mPrintPickingList)
            cmd.Parameters.AddWithValue("PrintInvoice", mPrintInvoice)
            cmd.Parameters.AddWithValue("PrintOrderInfoInvoice", mPrintOrderInfoInvoice)
            cmd.Parameters.AddWithValue("InvoiceFrequency", mInvoiceFrequency)
            cmd.Parameters.AddWithValue("RequireFullDelivery", mRequireFullDelivery)
            cmd.Parameters.AddWithValue("Sortorder", mSortorder)
            cmd.Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
            cmd.Parameters.AddWithValue("ChooseDocuments", mChooseDocuments)
            cmd.Parameters.AddWithValue("SetDateOnExit", mSetDateOnExit)
            cmd.Parameters.AddWithValue("InvoiceFrequencyType", mInvoiceFrequencyType)
            ' These three flags are sent with an explicit Bit type, while the other parameters
            ' take their types from the values.
            cmd.Parameters.Add("HideFromSearch", SqlDbType.Bit).Value = mHideFromSearch
            cmd.Parameters.Add("AffectsCreditLimit", SqlDbType.Bit).Value = mAffectsCreditLimit
            cmd.Parameters.Add("OptionalInSearch", SqlDbType.Bit).Value = mOptionalInSearch
            cmd.Parameters.Add("Logo", SqlDbType.Image)
            If mLogo Is Nothing Then
                cmd.Parameters("Logo").Value = DBNull.Value
            Else
                ' The stored bytes come from ResizeImageAndReturnByteArray rather than from the
                ' assigned image itself, so a later GetImage returns the processed image.
                cmd.Parameters("Logo").Value = ResizeImageAndReturnByteArray(mLogo, 840, 240, True, False)
            End If

            If mID = 0 Then
                cmd.CommandText = "Insert into OrderTemplates (Name,AffectsAvailability,CanBeInvoiced,PrintPickingList,PrintInvoice,PrintOrderInfoInvoice,InvoiceFrequency,RequireFullDelivery,Logo,Sortorder,ExcludeTurnover,ChooseDocuments,SetDateOnExit,InvoiceFrequencyType, HideFromSearch, AffectsCreditLimit, OptionalInSearch) output inserted.OrderTemplateID Values (@Name,@AffectsAvailability,@CanBeInvoiced,@PrintPickingList,@PrintInvoice,@PrintOrderInfoInvoice,@InvoiceFrequency,@RequireFullDelivery,@Logo,@Sortorder,@ExcludeTurnover,@ChooseDocuments,@SetDateOnExit,@InvoiceFrequencyType, @HideFromSearch, @AffectsCreditLimit, @OptionalInSearch)"
                ' The OUTPUT clause returns the new identity value, which ExecuteScalar reads.
                ' Assigning it through ChangeProperty, followed by the ID notifications, lets
                ' listeners pick up the key of the new row.
                ChangeProperty(Of Integer)(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                ' The key parameter is added only on update, because the insert statement has no
                ' @OrderTemplateID.
                cmd.Parameters.AddWithValue("OrderTemplateID", mID)
                cmd.CommandText = "Update OrderTemplates set Name=@Name, AffectsAvailability=@AffectsAvailability, CanBeInvoiced=@CanBeInvoiced, PrintPickingList=@PrintPickingList, PrintInvoice=@PrintInvoice, PrintOrderInfoInvoice=@PrintOrderInfoInvoice, InvoiceFrequency=@InvoiceFrequency, RequireFullDelivery=@RequireFullDelivery, Logo=@Logo, Sortorder=@Sortorder, ExcludeTurnover=@ExcludeTurnover, ChooseDocuments=@ChooseDocuments, SetDateOnExit=@SetDateOnExit, InvoiceFrequencyType=@InvoiceFrequencyType, HideFromSearch=@HideFromSearch, AffectsCreditLimit=@AffectsCreditLimit, OptionalInSearch=@OptionalInSearch where OrderTemplateID=@OrderTemplateID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
            ' Only lists that already exist have their changes accepted once the row is written.
            If Not mOrderDocuments Is Nothing Then
                mOrderDocuments.AcceptChanges()
            End If
            If Not mAutoFields Is Nothing Then
                mAutoFields.AcceptChanges()
            End If
        Else
            Throw New System.ComponentModel.WarningException("Ordretypen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the full error list each time instead of updating it in place. mName must not be
    ''' Nothing when this runs, because its Length is read. For example, a blank name together with
    ''' an invalid document list gives two messages joined by a newline.
    ''' </summary>
    Protected Sub ValidateMe()
        Dim tmpErrorList As New List(Of String)

        If mName.Length <= 0 Then
            tmpErrorList.Add("Navn kan ikke være blankt")
        End If

        If Not mOrderDocuments Is Nothing AndAlso Not mOrderDocuments.IsValid Then
            tmpErrorList.Add("Feil på ordredokument lista")
        End If

        If tmpErrorList.Count > 0 Then
            Dim NewError As String = Join(tmpErrorList.ToArray, vbNewLine)
            ' Raises the Error notification only when the text actually differs, so repeated
            ' validation of an unchanged state stays quiet.
            If mError <> NewError Then
                mError = NewError
                OnPropertyChange("Error")
            End If
            ' The validity flag is set on every run, whether or not the message changed.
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
    ''' Sets only the defaults that differ from the zero values of the fields, and the SQL key name.
    ''' Every other field keeps its zero value.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "OrderTemplateID"
        mName = String.Empty
        mCanBeInvoiced = True
        mAffectsAvailability = True
        mSortorder = 99
        mPrintOrderInfoInvoice = True
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every scalar field to the same defaults that FetchMe uses for null columns. Existing
    ''' lists are emptied rather than replaced, so their event handlers stay attached.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCanBeInvoiced = True
        mAffectsAvailability = True
        mLogo = Nothing
        mExcludeTurnover = False
        mLogoFetched = False
        mChooseDocuments = False
        mSortorder = 99
        mSetDateOnExit = False
        mHideFromSearch = False
        mAffectsCreditLimit = False
        mOptionalInSearch = False
        mInvoiceFrequencyType = InvoiceFrequencyEnum.Month
        mInvoiceFrequency = 0
        mRequireFullDelivery = False
        mPrintOrderInfoInvoice = True
        If Not mOrderDocuments Is Nothing Then mOrderDocuments.Clear()
        If Not mAutoFields Is Nothing Then mAutoFields.Clear()

        mPrintInvoice = False
        mPrintPickingList = False

        ValidateMe()
    End Sub

#Region " Error handling "
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No errors are reported per column. Every message goes only into Error, so column-level
    ''' binding never shows an error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Revalidates the template when the validity of the order-document list changes, which keeps
    ''' "Feil på ordredokument lista" in mError in step with that list.
    ''' </summary>
    Public Sub ListIsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Returns the bare name, which is an empty string for a new template that has no name yet.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
