' Keeps posting templates and their lines as objects backed by the PostingTemplates and
' PostingTemplateLines tables, reading, inserting, updating and deleting rows through SqlCon with
' parameterised commands. Both classes follow the same ObjectBase pattern: a setter checks the
' result of ChangeProperty, and when it is True it raises OnPropertyChange and, for fields with a
' rule, reruns ValidateMe. ValidateMe rebuilds mError and sets IsValid. A template owns a lazily
' created SmartList of lines and copies that list's changed and valid events onto itself. A
' template must be saved before its lines, because a line refuses to save until its parent key is
' above zero, and the template's SaveMe accepts line changes only after its own row is written.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name", "Name")> Public Class PostingTemplate
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "PROP"
    Private mName As String

    <ALTALIOAttribute(PropertyType.oString, , 150, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Notification and revalidation happen only when ChangeProperty returns True; Name
            ' feeds the blank-name rule in ValidateMe.
            If MyBase.ChangeProperty(mName, value) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    Private mVatAccount As Integer

    <ALTALIOAttribute(PropertyType.oString, , 90, "Pliktig konto")> _
    Public Property VatAccount() As Integer
        Get
            Return mVatAccount
        End Get
        Set(ByVal value As Integer)
            ' VatAccount and FreeAccount are checked together in ValidateMe, so changing either
            ' one revalidates the pair.
            If MyBase.ChangeProperty(mVatAccount, value) Then
                MyBase.OnPropertyChange("VatAccount")
                ValidateMe()
            End If
        End Set
    End Property

    Private mFreeAccount As Integer

    <ALTALIOAttribute(PropertyType.oString, , 80, "Fri konto")> _
    Public Property FreeAccount() As Integer
        Get
            Return mFreeAccount
        End Get
        Set(ByVal value As Integer)
            If MyBase.ChangeProperty(mFreeAccount, value) Then
                MyBase.OnPropertyChange("FreeAccount")
                ValidateMe()
            End If
        End Set
    End Property

    Private mFreeVatCode As String

    <ALTALIOAttribute(PropertyType.oString, , 90, "Fri mva kode")> _
    Public Property FreeVatCode() As String
        Get
            Return mFreeVatCode
        End Get
        Set(ByVal value As String)
            ' FreeVatCode has no rule in ValidateMe, so this setter does not revalidate.
            If MyBase.ChangeProperty(mFreeVatCode, value) Then
                MyBase.OnPropertyChange("FreeVatCode")
            End If
        End Set
    End Property

    Private mPostingTemplateLines As SmartList(Of PostingTemplateLine)

    <ALTALIOAttribute(PropertyType.oList, , 100, "Posterings linjer")> _
    Public ReadOnly Property PostingTemplateLines() As SmartList(Of PostingTemplateLine)
        Get
            ' The list is created on first access with this template as owner, and both handlers
            ' are attached only here, so they are wired once per list; SaveMe and ClearMe test the
            ' field rather than this property, so they do not create an empty list.
            If mPostingTemplateLines Is Nothing Then
                mPostingTemplateLines = New SmartList(Of PostingTemplateLine)(Me)
                AddHandler mPostingTemplateLines.IsChangedChanged, AddressOf PostingTemplateLinesIsChanged
                AddHandler mPostingTemplateLines.IsValidChanged, AddressOf PostingTemplateLinesIsValid
            End If
            Return mPostingTemplateLines
        End Get
    End Property

#End Region

    Public Sub New()

        MyBase.Init()

    End Sub

    Public Sub New(ByVal ID As Integer)

        ' A zero ID skips the database; otherwise FetchMe runs its own query for that key, and
        ' when no row matches (say ID 42 with no such row) the object falls back to Init like the
        ' parameterless constructor.
        If ID = 0 OrElse Not Me.FetchMe(Nothing, "PostingTemplateID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Protected Overrides Sub DeleteMe()

        ' The lines are marked deleted and their changes accepted before the template row delete
        ' is sent, so the child rows are handled first.
        PostingTemplateLines.MarkItemsDeleted()
        PostingTemplateLines.AcceptChanges()

        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("ID", mID)
        cmd.CommandText = "delete from PostingTemplates where PostingTemplateID=@ID"

        ' The connection is opened only when it is closed, and the Finally block closes it whether
        ' the delete succeeds or throws.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch sqle As SqlClient.SqlException
            ' This error becomes a WarningException naming the template and the table that
            ' GetTableNameFromError takes from the message; any other SQL error is rethrown
            ' unchanged.
            If sqle.Number = 547 Then 'FK Constraint
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(sqle.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads at most one row per call into this object and returns whether a row was found.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            cmd.CommandText = "Select PostingTemplateID, VatAccount, FreeAccount, Name, FreeVatCode from PostingTemplates"

            ' Filter is appended as a raw where clause; with no reader passed in, the reader opens
            ' with CloseConnection, so closing it also closes SqlCon.
            If Filter <> String.Empty Then
                cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Fields are assigned directly, bypassing the setters, then the object is marked unchanged
        ' before validating, so a load does not look like an edit; the reader is closed here only
        ' when CloseReader is True.
        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            Me.mVatAccount = IsNull(SqlReader(1), 0)
            Me.mFreeAccount = IsNull(SqlReader(2), 0)
            Me.mName = IsNull(SqlReader(3), String.Empty)
            Me.mFreeVatCode = IsNull(SqlReader(4), String.Empty)

            If CloseReader Then SqlReader.Close()

            SetObjectState(IObjectBase.ObjectStateEnum.oUnchanged)
            SetIsChanged(False)
            Me.ValidateMe()

            OnIdChanged()
            ' One notice with an empty name is raised after all fields are loaded, instead of one
            ' per property.
            OnPropertyChange(String.Empty)

            Return True
        Else
            ' A missing row always closes the reader and returns False, leaving the fields as they
            ' were.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()

        ' An invalid template throws before the connection is touched, with the messages from
        ' mError appended on new lines.
        If Not IsValid Then
            Throw New WarningException("Posteringsmalen er ikke gyldig" & vbCrLf & mError)
        End If

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("VatAccount", mVatAccount)
        cmd.Parameters.AddWithValue("FreeAccount", mFreeAccount)
        cmd.Parameters.AddWithValue("Name", mName)
        cmd.Parameters.AddWithValue("FreeVatCode", mFreeVatCode)

        ' A zero ID means the row is new: the insert and Scope_Identity run as one batch, and the
        ' returned key becomes mID through ChangeProperty and is announced by OnIdChanged.
        If mID = 0 Then
            cmd.CommandText = "Insert into PostingTemplates (VatAccount, FreeAccount, Name, FreeVatCode) Values (@VatAccount, @FreeAccount, @Name, @FreeVatCode);Select Scope_Identity()"

            ChangeProperty(mID, cmd.ExecuteScalar)
            OnIdChanged()
        Else
            cmd.Parameters.AddWithValue("PostingTemplateID", mID)
            cmd.CommandText = "Update PostingTemplates set VatAccount=@VatAccount, FreeAccount=@FreeAccount, Name=@Name, FreeVatCode=@FreeVatCode where PostingTemplateID=@PostingTemplateID"
            cmd.ExecuteNonQuery()
        End If

        ' Line changes are accepted only after the template row exists, so a new template already
        ' has its key when its lines check their parent.
        If mPostingTemplateLines IsNot Nothing Then mPostingTemplateLines.AcceptChanges()

        SqlCon.Close()
        
    End Sub

    Protected Overrides Sub InitMe()

        ' Name and VAT code start as empty strings rather than Nothing, so the blank-name rule
        ' applies at once and a new template starts out invalid.
        mSqlId = "PostingTemplateID"
        Me.mName = String.Empty
        Me.mFreeVatCode = String.Empty

        Me.ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()

        ' Resets each editable value to blank and empties an existing line list, then revalidates,
        ' which leaves the template invalid because the name is empty.
        Me.mName = String.Empty
        Me.mFreeAccount = 0
        Me.mFreeVatCode = String.Empty
        If mPostingTemplateLines IsNot Nothing Then mPostingTemplateLines.Clear()
        Me.mVatAccount = 0

        ValidateMe()

        OnPropertyChange(String.Empty)
    End Sub

#Region "ERROR / VALIDATING"

    Private mError As String

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are never reported; every message is collected in Error instead.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            'Used ValidateMe()
            Return String.Empty
        End Get
    End Property

    Protected Sub ValidateMe()

        ' Rebuilds mError from scratch, joining messages with vbCrLf. Example: Name "Salg" with
        ' VatAccount 0 and FreeAccount 0 gives an mError that starts with a line break followed by
        ' the account message, so IsValid becomes False; with FreeAccount 3000 mError stays empty
        ' and IsValid becomes True.
        mError = String.Empty

        If mName = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If

        If mVatAccount = 0 AndAlso mFreeAccount = 0 Then
            mError &= vbCrLf & "Både pliktig og fri konto kan ikke være tomme"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#End Region

    Protected Sub PostingTemplateLinesIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)

        ' Any change in the line list sets the template's IsChanged to the list's new state and
        ' marks it dirty, so editing a line shows up as a change to the template.
        SetIsChanged(e.NewState)
        SetObjectState(IObjectBase.ObjectStateEnum.oDirty)
    End Sub

    Protected Sub PostingTemplateLinesIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)

        ' The list's validity is copied onto the template; the next ValidateMe on the template
        ' sets IsValid again from its own fields only.
        SetIsValid(e.NewState)
    End Sub
End Class

''' <summary>
''' One posting rule of a template: a debit account, a credit account, a factor and an AmountField
''' string, stored in PostingTemplateLines under the template's key.
''' </summary>
<ALTALIOClassAttribute("Debit,Credit,AmountField", "Debit")> Public Class PostingTemplateLine
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

#Region "PROP"
    ''' <summary>
    ''' mParent is set only by the parent constructor and mParentID only by FetchMe; SaveMe passes
    ''' both to ISNullID and IsNullIDDB to get the template key.
    ''' </summary>
    Private mParent As PostingTemplate
    Private mParentID As Integer
    Private mPostingTemplateID As Integer
    Private mAmountField As String

    <ALTALIOAttribute(PropertyType.oString, , 100, "Beløp")> _
    Public Property AmountField() As String
        Get
            Return mAmountField
        End Get
        Set(ByVal value As String)
            ' AmountField has no rule in ValidateMe, so it is not revalidated.
            If MyBase.ChangeProperty(mAmountField, value) Then
                MyBase.OnPropertyChange("AmountField")
            End If
        End Set
    End Property

    Private mDebit As Integer

    <ALTALIOAttribute(PropertyType.oString, , 100, "Debet")> _
    Public Property Debit() As Integer
        Get
            Return mDebit
        End Get
        Set(ByVal value As Integer)
            If MyBase.ChangeProperty(mDebit, value) Then
                MyBase.OnPropertyChange("Debit")
                ValidateMe()
            End If
        End Set
    End Property

    Private mCredit As Integer

    <ALTALIOAttribute(PropertyType.oString, , 100, "Kredit")> _
    Public Property Credit() As Integer
        Get
            Return mCredit
        End Get
        Set(ByVal value As Integer)
            If MyBase.ChangeProperty(mCredit, value) Then
                MyBase.OnPropertyChange("Credit")
                ValidateMe()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Factor is 1 after InitMe, after ClearMe and when the column is null; a value of zero makes
    ''' the line invalid.
    ''' </summary>
    Private mFactor As Decimal

    <ALTALIOAttribute(PropertyType.oString, "n", 100, "Faktor")> _
    Public Property Factor() As Decimal
        Get
            Return mFactor
        End Get
        Set(ByVal value As Decimal)
            If MyBase.ChangeProperty(mFactor, value) Then
                MyBase.OnPropertyChange("Factor")
                ValidateMe()
            End If
        End Set
    End Property

#End Region

    Public Sub New()

        MyBase.Init()

    End Sub

    Public Sub New(ByVal ID As Integer)

        If ID = 0 OrElse Not Me.FetchMe(Nothing, "PostingTemplateLineID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Parent As PostingTemplate)

        ' The owning template is stored before Init so that SaveMe can take the parent key from
        ' it.
        Me.mParent = Parent
        MyBase.Init()
    End Sub

    Protected Overrides Sub DeleteMe()

        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("ID", mID)
        cmd.CommandText = "delete from PostingTemplateLines where PostingTemplateLineID=@ID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch sqle As SqlClient.SqlException
            If sqle.Number = 547 Then 'FK Constraint
                ' The line is named in the message by its accounts, so Debit 3000 and Credit 1920
                ' appear as "3000-1920".
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDebit & "-" & mCredit, Database.GetTableNameFromError(sqle.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            cmd.CommandText = "Select PostingTemplateLineID, PostingTemplateID, AmountField, Debit, Credit, Factor from PostingTemplateLines"

            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            Me.mParentID = IsNull(SqlReader(1), 0)
            Me.mAmountField = IsNull(SqlReader(2), String.Empty)
            Me.mDebit = IsNull(SqlReader(3), 0)
            Me.mCredit = IsNull(SqlReader(4), 0)
            ' Missing values fall back to 0 or an empty string, except Factor, whose fallback is
            ' 1.
            Me.mFactor = IsNull(SqlReader(5), 1)

            If CloseReader Then SqlReader.Close()

            SetObjectState(IObjectBase.ObjectStateEnum.oUnchanged)
            SetIsChanged(False)
            Me.ValidateMe()

            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()

        If Not IsValid Then
            Throw New WarningException("Posteringsmal linjen er ikke gyldig" & vbCrLf & mError)
        End If

        ' A line whose parent key resolves to zero or less is rejected before any SQL runs, so the
        ' template has to be saved first.
        If ISNullID(mParent, mParentID) <= 0 Then
            Throw New WarningException("Posteringsmalen er ikke lagret")
        End If

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        cmd.Parameters.AddWithValue("PostingTemplateID", IsNullIDDB(mParent, mParentID))
        cmd.Parameters.AddWithValue("AmountField", mAmountField)
        cmd.Parameters.AddWithValue("Debit", mDebit)
        cmd.Parameters.AddWithValue("Credit", mCredit)
        cmd.Parameters.AddWithValue("Factor", mFactor)

        ' For a new line the insert runs alone, then a second query on the same command reads the
        ' generated key, which ChangeProperty stores and OnIdChanged announces; an existing line
        ' rewrites every column, including its template key.
        If mID = 0 Then
            cmd.CommandText = "Insert into PostingTemplateLines (PostingTemplateID, AmountField, Debit, Credit, Factor) Values (@PostingTemplateID,@AmountField,@Debit,@Credit,@Factor)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Select @@IDENTITY from PostingTemplateLines"
            ChangeProperty(mID, cmd.ExecuteScalar)
            OnIdChanged()
        Else
            cmd.Parameters.AddWithValue("PostingTemplateLineID", mID)
            cmd.CommandText = "Update PostingTemplateLines set PostingTemplateID=@PostingTemplateID, AmountField=@AmountField, Debit=@Debit, Credit=@Credit, Factor=@Factor where PostingTemplateLineID=@PostingTemplateLineID"
            cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

    Protected Overrides Sub InitMe()

        mSqlId = "PostingTemplateLineID"
        Me.mAmountField = String.Empty
        Me.mFactor = 1

        Me.ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()

        Me.mAmountField = String.Empty
        Me.mDebit = 0
        Me.mCredit = 0
        Me.mFactor = 1

        ValidateMe()

        OnPropertyChange(String.Empty)
    End Sub

#Region "ERROR / VALIDATING"

    Private mError As String

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            'Used ValidateMe()
            Return String.Empty
        End Get
    End Property

    Private Sub ValidateMe()

        mError = String.Empty

        ' Negative accounts count as missing. Example: Debit 3000, Credit 0 and Factor 1 give an
        ' mError made of a line break plus the credit message; a Factor of 0 on top would add the
        ' zero-factor message.
        If mDebit <= 0 Then
            mError = "Du må angi Debet konto"
        End If

        If mCredit <= 0 Then
            mError &= vbCrLf & "Du må angi Kredit konto"
        End If

        If mFactor = 0 Then
            mError &= vbCrLf & "Faktor på 0 vil ikke gi noen føring"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#End Region

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Reader is passed by reference: if it is Nothing, FetchMe opens a reader for the parent's
        ' lines (for a parent ID of 7, "where PostingTemplateID=7") and hands it back; if a reader
        ' is passed in, the filter is ignored. CloseReader False keeps it open so each later call
        ' reads the next row, until a call finds none, closes it and returns False.
        Return FetchMe(Reader, "PostingTemplateID=" & Parent.ID, False)
    End Function
End Class
