' Represents one order template row. Its settings sit in private fields and are exposed through
' change-tracking properties. FetchMe loads the row, SaveMe writes it and DeleteMe removes it, and
' the template's order documents and auto fields are held in lists created on first access. Every
' setter goes through ChangeProperty or SetIsChanged so edits are tracked, and Name edits and
' document-list validity changes rerun ValidateMe, whose result feeds IDataErrorInfo.Error and
' gates SaveMe. The logo is left out of the main select and is loaded on first read through
' GetImage.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,Name", "Name")> _
Public Class OrderTemplate
    Inherits Pellanor.ObjectBase
    Implements IDataErrorInfo

    Private mOptionalInSearch As Boolean
    Private mAffectsCreditLimit As Boolean
    Private mHideFromSearch As Boolean
    Private mSetDateOnExit As Boolean
    Private mExcludeTurnover As Boolean

    ''' <summary>
    ''' True once GetImage has queried the logo for the current ID, even when the column was null,
    ''' so the Logo getter does not query again; FetchMe and ClearMe reset it.
    ''' </summary>
    Private mLogoFetched As Boolean
    Private mLogo As Image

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
    ''' Stays Nothing until the OrderDocuments property is first read, which is why FetchMe, SaveMe,
    ''' ClearMe and ValidateMe test it before use.
    ''' </summary>
    Private mOrderDocuments As SmartList(Of OrderDocument)
    Private mAutoFields As SmartList(Of OrderTemplateAutoField)
    Private mSortorder As Integer
    ''' <summary>
    ''' Validation messages joined with line breaks by ValidateMe; returned by the Error property
    ''' and appended to the SaveMe warning.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Loads the template with this ID; when ID is 0 or no row matches, it falls back to Init
    ''' defaults so the object becomes a new, unsaved template. mSqlID is set before loading, as
    ''' InitMe does.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        mSqlID = "OrderTemplateID"
        If ID = 0 OrElse Not FetchMe(Nothing, "OrderTemplateID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Starts from defaults and then assigns the name through the property, so the setter's change
    ''' notification and ValidateMe run for the new name.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies the ID and scalar settings field by field without calling Init; the lists, logo and
    ''' error text are left unset, so reading Logo on a copy with ID &gt; 0 loads the image from the
    ''' database under the copied ID.
    ''' </summary>
    Public Sub New(original As OrderTemplate)
        ' Copy constructor
        mSqlID = "OrderTemplateID"
        mID = original.mID
        mName = original.mName
        mAffectsAvailability = original.mAffectsAvailability
        mCanBeInvoiced = original.mCanBeInvoiced
        mPrintPickingList = original.mPrintPickingList
        mPrintInvoice = original.mPrintInvoice
        mPrintOrderInfoInvoice = original.mPrintOrderInfoInvoice
        mInvoiceFrequency = original.mInvoiceFrequency
        mInvoiceFrequencyType = original.mInvoiceFrequencyType
        mRequireFullDelivery = original.mRequireFullDelivery
        mSortorder = original.mSortorder
        mExcludeTurnover = original.mExcludeTurnover
        mChooseDocuments = original.mChooseDocuments
        mSetDateOnExit = original.mSetDateOnExit
        mHideFromSearch = original.mHideFromSearch
        mAffectsCreditLimit = original.mAffectsCreditLimit
        mOptionalInSearch = original.mOptionalInSearch
    End Sub

    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Notification and revalidation happen only when ChangeProperty reports a change; Name
            ' is the only scalar property that reruns ValidateMe, since a blank name is the only
            ' scalar rule.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 72, "Påvirker disponibelt")> _
    Public Property AffectsAvailability() As Boolean
        Get
            Return mAffectsAvailability
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mAffectsAvailability, value) Then
                OnPropertyChange("AffectsAvailability")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 65, "Kan faktureres")> _
    Public Property CanBeInvoiced() As Boolean
        Get
            Return mCanBeInvoiced
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mCanBeInvoiced, value) Then
                OnPropertyChange("CanBeInvoiced")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 66, "Skriv plukkliste")> _
    Public Property PrintPickingList() As Boolean
        Get
            Return mPrintPickingList
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintPickingList, value) Then
                OnPropertyChange("PrintPickingList")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 60, "Skriv faktura")> _
    Public Property PrintInvoice() As Boolean
        Get
            Return mPrintInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintInvoice, value) Then
                OnPropertyChange("PrintInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 111, "Skriv ordreinfo på faktura")> _
    Public Property PrintOrderInfoInvoice() As Boolean
        Get
            Return mPrintOrderInfoInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mPrintOrderInfoInvoice, value) Then
                OnPropertyChange("PrintOrderInfoInvoice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.TabularData, "", 70, "Ordredokumenter")> _
    Public ReadOnly Property OrderDocuments() As SmartList(Of OrderDocument)
        Get
            ' Created on demand and bound to this template. ListChanged marks the template changed
            ' on any list edit, and ListIsValidChanged reruns ValidateMe, so an invalid document
            ' row makes the whole template invalid.
            If mOrderDocuments Is Nothing Then
                mOrderDocuments = New SmartList(Of OrderDocument)(Me)
                AddHandler mOrderDocuments.ListChanged, AddressOf ListChanged
                AddHandler mOrderDocuments.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mOrderDocuments
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.TabularData, "", 100, "AutoFelter", False, True, True)>
    Public ReadOnly Property AutoFields As SmartList(Of OrderTemplateAutoField)
        Get
            ' Like OrderDocuments, but only edits are hooked and validity changes are not, so
            ' auto-field validity does not enter ValidateMe.
            If mAutoFields Is Nothing Then
                mAutoFields = New SmartList(Of OrderTemplateAutoField)(Me)
                AddHandler mAutoFields.ListChanged, AddressOf ListChanged
            End If
            Return mAutoFields
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 50, "Abo intervall type")>
    Public Property InvoiceFrequencyType() As InvoiceFrequencyEnum
        Get
            Return mInvoiceFrequencyType
        End Get
        Set(ByVal Value As InvoiceFrequencyEnum)
            If ChangeProperty(mInvoiceFrequencyType, Value) Then
                OnPropertyChange("InvoiceFrequencyType")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 50, "Abo Intervall")> _
    Public Property InvoiceFrequency() As Integer
        Get
            Return mInvoiceFrequency
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mInvoiceFrequency, Value) Then
                OnPropertyChange("InvoiceFrequency")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 70, "Fulleveres")> _
    Public Property RequireFullDelivery() As Boolean
        Get
            Return mRequireFullDelivery
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mRequireFullDelivery, value) Then
                OnPropertyChange("RequireFullDelivery")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Logo")> _
    Public Property Logo() As Image
        Get
            ' Lazy load: it queries only when no image is held, no fetch has happened yet and the
            ' template has been stored (ID > 0). A new template, or one whose stored logo is null,
            ' returns Nothing without repeated queries.
            If mLogo Is Nothing AndAlso Not mLogoFetched AndAlso ID > 0 Then
                GetImage()
            End If
            Return mLogo
        End Get
        Set(ByVal Value As Image)
            ' There is no equality check, so assigning even the same image marks the object
            ' changed; assigning Nothing stores a null logo on the next save.
            mLogo = Value
            SetIsChanged(True)
            SetObjectState(IObjectBase.ObjectStateEnum.Changed)
            OnPropertyChange("Logo")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 61, "Sortering")> _
    Public Property Sortorder() As Integer
        Get
            Return mSortorder
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSortorder, value) Then
                OnPropertyChange("Sortorder")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 69, "Unnta statistikk")> _
    Public Property ExcludeTurnover() As Boolean
        Get
            Return mExcludeTurnover
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mExcludeTurnover, Value) Then
                OnPropertyChange("ExcludeTurnover")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 72, "Velg utskrifter")> _
    Public Property ChooseDocuments() As Boolean
        Get
            Return mChooseDocuments
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mChooseDocuments, Value) Then
                OnPropertyChange("ChooseDocuments")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Sett dato ved bytte")> _
    Public Property SetDateOnExit() As Boolean
        Get
            Return mSetDateOnExit
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(mSetDateOnExit, Value) Then
                OnPropertyChange("SetDateOnExit")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Fjern fra søk i kasse")>
    Public Property HideFromSearch() As Boolean
        Get
            Return mHideFromSearch
        End Get
        Set(ByVal Value As Boolean)
            ' Turning the flag on requires SharedProVersion. The exception is thrown before the
            ' field changes, so the old value stays; turning it off is always allowed.
            If Value AndAlso Not Setup.SharedProVersion Then
                Throw New WarningException("Du trenger pro versjon av Galderel for å kunne fjerne ordremalen fra søk i kasse")
            End If
            If ChangeProperty(mHideFromSearch, Value) Then
                OnPropertyChange("HideFromSearch")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Påvirker kredittgrense")>
    Public Property AffectsCreditLimit() As Boolean
        Get
            Return mAffectsCreditLimit
        End Get
        Set(ByVal Value As Boolean)
            ' Same rule as HideFromSearch: only enabling is blocked without SharedProVersion, and
            ' the field keeps its value when the exception is thrown.
            If Value AndAlso Not Setup.SharedProVersion Then
                Throw New WarningException("Du trenger pro versjon av Galderel for å få ordremalen til å påvirke kredittgrense")
            End If
            If ChangeProperty(mAffectsCreditLimit, Value) Then
                OnPropertyChange("AffectsCreditLimit")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Textbox, "", 100, "Skjul fra søk i kasse")>
    Public Property OptionalInSearch() As Boolean
        Get
            Return mOptionalInSearch
        End Get
        Set(ByVal Value As Boolean)
            ' Same guard again; a False value always passes to ChangeProperty.
            If Value AndAlso Not Setup.SharedProVersion Then
                Throw New WarningException("Du trenger pro versjon av Galderel for å kunne skjule ordremalen fra søk i kasse")
            End If
            If ChangeProperty(mOptionalInSearch, Value) Then
                OnPropertyChange("OptionalInSearch")
            End If
        End Set
    End Property


    Protected Overrides Sub DeleteMe()
        ' Child rows are marked deleted and committed before the template row is removed; reading
        ' these properties creates the lists if they do not exist yet.
        OrderDocuments.MarkItemsDeleted()
        OrderDocuments.AcceptChanges()
        AutoFields.MarkItemsDeleted()
        AutoFields.AcceptChanges()
        With SqlCon.CreateCommand
            .Parameters.AddWithValue("OrderTemplateID", mID)
            .CommandText = "Delete from OrderTemplates where OrderTemplateID=@OrderTemplateID"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Try
                .ExecuteNonQuery()
            Catch ex As SqlClient.SqlException
                ' SQL Server error 547 is a constraint violation, meaning other rows still
                ' reference this template. It becomes a warning naming the template and the table
                ' taken from the error message, and any other SQL error is rethrown unchanged.
                Select Case ex.Number
                    Case 547
                        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
                    Case Else
                        Throw
                End Select
            Finally
                ' Runs after success and after failure, so the connection is closed even when the
                ' delete is rejected.
                SqlCon.Close()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Loads one row into the fields. With no reader given, it builds the select, appends Filter as
    ''' a raw where clause and opens a reader that closes the connection when it closes. With a
    ''' reader given, it reads that reader's next row, so a caller can walk a multi-row result. It
    ''' returns True when a row was read.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            With SqlCon.CreateCommand
                .CommandText = "Select OrderTemplateID, Name, AffectsAvailability, CanBeInvoiced, PrintPickingList, PrintInvoice, PrintOrderInfoInvoice, InvoiceFrequency, RequireFullDelivery, Sortorder, ExcludeTurnover, ChooseDocuments, SetDateOnExit, InvoiceFrequencyType, HideFromSearch, AffectsCreditLimit, OptionalInSearch from OrderTemplates"
                If Filter <> "" Then .CommandText = .CommandText & " where " & Filter
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                SqlReader = .ExecuteReader(CommandBehavior.CloseConnection)
            End With
        End If
        If SqlReader.Read Then
            ' Columns are read by position, so their order must match the select list above;
            ' nullable columns fall back to defaults.
            mID = CInt(SqlReader(0))
            mName = CStr(IsNull(SqlReader(1), String.Empty))
            mAffectsAvailability = CBool(IsNull(SqlReader(2), False))
            mCanBeInvoiced = CBool(IsNull(SqlReader(3), False))
            mPrintPickingList = CBool(IsNull(SqlReader(4), False))
            mPrintInvoice = CBool(IsNull(SqlReader(5), False))
            ' Unlike the other flags, a null here means True, matching the InitMe and ClearMe
            ' default.
            mPrintOrderInfoInvoice = CBool(IsNull(SqlReader(6), True))
            mInvoiceFrequency = CInt(IsNull(SqlReader(7), 0))
            mRequireFullDelivery = CBool(IsNull(SqlReader(8), False))
            ' A null sort order falls back to the row's own ID; for example, template 7 with no
            ' sort order sorts as 7, not as the default 99.
            mSortorder = CInt(IsNull(SqlReader(9), mID))
            mExcludeTurnover = If(Not SqlReader.IsDBNull(10), SqlReader.GetBoolean(10), False)
            mChooseDocuments = If(Not SqlReader.IsDBNull(11), SqlReader.GetBoolean(11), False)


            If SqlReader.IsDBNull(12) Then
                mSetDateOnExit = False
            Else
                mSetDateOnExit = SqlReader.GetBoolean(12)
            End If
            ' A null interval type defaults to Month, the same value ClearMe uses.
            If SqlReader.IsDBNull(13) Then
                mInvoiceFrequencyType = InvoiceFrequencyEnum.Month
            Else
                mInvoiceFrequencyType = CType(SqlReader.GetInt32(13), InvoiceFrequencyEnum)
            End If

            ' These three are read directly with no null check, so the columns are expected to
            ' hold a value.
            mHideFromSearch = SqlReader.GetBoolean(14)
            mAffectsCreditLimit = SqlReader.GetBoolean(15)
            mOptionalInSearch = SqlReader.GetBoolean(16)
            ' The reader is closed here only when the caller asked for it; on the no-row path
            ' below it is always closed.
            If CloseReader Then SqlReader.Close()

            ' Only lists that already exist are refilled for the loaded row; lists never accessed
            ' are left to be created on first access.
            If mOrderDocuments IsNot Nothing Then
                mOrderDocuments.Fill(Me)
            End If
            If mAutoFields IsNot Nothing Then
                mAutoFields.Fill(Me)
            End If
            ' The logo is dropped and its fetch flag reset, so the next Logo read loads the image
            ' that belongs to the newly loaded row.
            mLogo = Nothing
            mLogoFetched = False
            ' State is reset to unchanged after all fields are written, so the load does not count
            ' as an edit; validation and notifications follow once the object is consistent.
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row matched: closing the reader also closes the connection when this method
            ' opened it, and the fields keep their earlier values.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' Invalid templates are never written; the warning carries the current error text from
        ' ValidateMe.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            With SqlCon.CreateCommand
                .Parameters.AddWithValue("Name", mName)
                .Parameters.AddWithValue("AffectsAvailability", mAffectsAvailability)
                .Parameters.AddWithValue("CanBeInvoiced", mCanBeInvoiced)
                .Parameters.AddWithValue("PrintPickingList", mPrintPickingList)
                .Parameters.AddWithValue("PrintInvoice", mPrintInvoice)
                .Parameters.AddWithValue("PrintOrderInfoInvoice", mPrintOrderInfoInvoice)
                .Parameters.AddWithValue("InvoiceFrequency", mInvoiceFrequency)
                .Parameters.AddWithValue("RequireFullDelivery", mRequireFullDelivery)
                .Parameters.AddWithValue("Sortorder", mSortorder)
                .Parameters.AddWithValue("ExcludeTurnover", mExcludeTurnover)
                .Parameters.AddWithValue("ChooseDocuments", mChooseDocuments)
                .Parameters.AddWithValue("SetDateOnExit", mSetDateOnExit)
                .Parameters.AddWithValue("InvoiceFrequencyType", mInvoiceFrequencyType)
                .Parameters.Add("HideFromSearch", SqlDbType.Bit).Value = mHideFromSearch
                .Parameters.Add("AffectsCreditLimit", SqlDbType.Bit).Value = mAffectsCreditLimit
                .Parameters.Add("OptionalInSearch", SqlDbType.Bit).Value = mOptionalInSearch

                ' mLogo is written as it stands on every save: Nothing becomes DBNull, and an
                ' image is passed through Tools.ResizeImageAndReturnByteArray with 840 and 240
                ' before storing.
                .Parameters.Add("Logo", SqlDbType.Image)
                If mLogo Is Nothing Then
                    .Parameters("Logo").Value = DBNull.Value
                Else
                    .Parameters("Logo").Value = Tools.ResizeImageAndReturnByteArray(mLogo, 840, 240, True, False)
                End If
                ' ID 0 means not yet stored. The insert's output clause returns the new identity,
                ' ExecuteScalar hands it back, and it becomes mID with ID notifications; otherwise
                ' the row with this ID is updated.
                If mID = 0 Then
                    .CommandText = "Insert into OrderTemplates (Name,AffectsAvailability,CanBeInvoiced,PrintPickingList,PrintInvoice,PrintOrderInfoInvoice,InvoiceFrequency,RequireFullDelivery,Logo,Sortorder,ExcludeTurnover,ChooseDocuments,SetDateOnExit,InvoiceFrequencyType, HideFromSearch, AffectsCreditLimit, OptionalInSearch) output inserted.OrderTemplateID Values (@Name,@AffectsAvailability,@CanBeInvoiced,@PrintPickingList,@PrintInvoice,@PrintOrderInfoInvoice,@InvoiceFrequency,@RequireFullDelivery,@Logo,@Sortorder,@ExcludeTurnover,@ChooseDocuments,@SetDateOnExit,@InvoiceFrequencyType, @HideFromSearch, @AffectsCreditLimit, @OptionalInSearch)"
                    ChangeProperty(mID, Convert.ToInt32(.ExecuteScalar()))
                    OnPropertyChange("ID")
                    OnIdChanged()
                Else
                    .Parameters.AddWithValue("OrderTemplateID", mID)
                    .CommandText = "Update OrderTemplates set Name=@Name, AffectsAvailability=@AffectsAvailability, CanBeInvoiced=@CanBeInvoiced, PrintPickingList=@PrintPickingList, PrintInvoice=@PrintInvoice, PrintOrderInfoInvoice=@PrintOrderInfoInvoice, InvoiceFrequency=@InvoiceFrequency, RequireFullDelivery=@RequireFullDelivery, Logo=@Logo, Sortorder=@Sortorder, ExcludeTurnover=@ExcludeTurnover, ChooseDocuments=@ChooseDocuments, SetDateOnExit=@SetDateOnExit, InvoiceFrequencyType=@InvoiceFrequencyType, HideFromSearch=@HideFromSearch, AffectsCreditLimit=@AffectsCreditLimit, OptionalInSearch=@OptionalInSearch where OrderTemplateID=@OrderTemplateID"
                    .ExecuteNonQuery()
                End If
            End With
            SqlCon.Close()
            ' Pending list changes are committed only for lists that were created; lists never
            ' accessed hold nothing to commit.
            If mOrderDocuments IsNot Nothing Then
                mOrderDocuments.AcceptChanges()
            End If
            If mAutoFields IsNot Nothing Then
                mAutoFields.AcceptChanges()
            End If
        Else
            Throw New WarningException("Ordretypen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the error list on each call from two rules: a blank name and an invalid document
    ''' list. Error is raised only when the joined text differs, and IsValid is set either way; for
    ''' example, clearing the name gives one message and IsValid False, and retyping it gives an
    ''' empty Error and IsValid True.
    ''' </summary>
    Protected Sub ValidateMe()
        Dim tmpErrorList As New List(Of String)
        ' mName must not be Nothing here; InitMe, ClearMe and FetchMe all store String.Empty
        ' rather than Nothing.
        If mName.Length <= 0 Then tmpErrorList.Add("Navn kan ikke være blankt")
        If mOrderDocuments IsNot Nothing AndAlso Not mOrderDocuments.IsValid Then tmpErrorList.Add("Feil på ordredokument lista")
        If tmpErrorList.Count > 0 Then
            Dim tmpString As String = Join(tmpErrorList.ToArray, vbCrLf)
            If mError <> tmpString Then
                mError = tmpString
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            ' VB compares Nothing as equal to an empty string, so the first validation of a fresh
            ' object raises no Error notification.
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

    ''' <summary>
    ''' Defaults for a new template: invoiceable, affecting availability, order info printed on the
    ''' invoice and sort order 99. Other fields keep their type defaults, so InvoiceFrequencyType
    ''' stays at the enum's zero value, unlike ClearMe, which sets Month.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlID = "OrderTemplateID"
        mName = String.Empty
        mCanBeInvoiced = True
        mAffectsAvailability = True
        mSortorder = 99
        mPrintOrderInfoInvoice = True
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets every scalar setting, including the logo and its fetch flag, and empties any lists
    ''' already created; mID is not touched here. The values match InitMe, with explicit values for
    ''' the fields InitMe leaves at their type defaults.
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
        If mOrderDocuments IsNot Nothing Then
            mOrderDocuments.Clear()
        End If
        If mAutoFields IsNot Nothing Then
            mAutoFields.Clear()
        End If
        mPrintInvoice = False
        mPrintPickingList = False
        ValidateMe()
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are not reported; all messages go through Error, so column lookups always
    ''' return an empty string.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads only the logo column for the current ID. A null column leaves mLogo as it was, and
    ''' mLogoFetched is set in both cases so the getter does not query again. The memory stream is
    ''' not disposed, because an image created from a stream needs that stream open for its
    ''' lifetime.
    ''' </summary>
    Protected Sub GetImage()
        Dim tmpByte As Byte()
        With SqlCon.CreateCommand
            .Parameters.AddWithValue("OrderTemplateId", mID)
            .CommandText = "Select Logo from OrderTemplates where OrderTemplateId=@OrderTemplateId"
            Dim tmpObject As Object
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            tmpObject = .ExecuteScalar
            If Not IsDBNull(tmpObject) Then
                tmpByte = CType(tmpObject, Byte())
                mLogo = Image.FromStream(New IO.MemoryStream(tmpByte), True)
            End If
            SqlCon.Close()
        End With
        mLogoFetched = True
    End Sub

    ''' <summary>
    ''' Shared handler for both lists: any list change marks the template changed so the next save
    ''' writes it.
    ''' </summary>
    Public Sub ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    ''' <summary>
    ''' Hooked only on OrderDocuments; reruns ValidateMe so the template's validity follows the
    ''' list's.
    ''' </summary>
    Public Sub ListIsValidChanged(sender As Object, e As Pellanor.IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Returns the name, so default text conversions of a template show its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function

End Class
