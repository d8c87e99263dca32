' Represents a print list, stored in the same PrintFields table as the fields but told apart by a
' null Section, with its own position and rule settings plus two child collections: PrintField
' items and nested PrintList items. Both collections are created on first access and subscribed
' to, so a change inside either marks the list itself as modified. FetchMe refills already-created
' child collections after reading the list row, SaveMe writes the list row before accepting
' changes in the children, and DeleteMe handles the children before removing the row. Saving needs
' a non-empty Field and a parent ID above zero.
Imports PELLANOR
Imports System.ComponentModel

Public Class PrintList
    Inherits ObjectBase
    Implements IChild
    Implements IDataErrorInfo
#Region "Properties"

    ''' <summary>
    ''' Child fields; Nothing until Fields is first read.
    ''' </summary>
    Private mFields As SmartList(Of PrintField)
    ''' <summary>
    ''' Nested lists, each loaded through PrintList.fill; Nothing until Lists is first read.
    ''' </summary>
    Private mLists As SmartList(Of PrintList)
    Private mList As ObjectBase
    Private mListID As Integer
    Private mField As String
    Private mLeft As Integer
    Private mTop As Integer
    Private mBottom As Integer
    Private mRight As Integer
    Private mRuleField1 As String
    Private mRuleField2 As String
    ''' <summary>
    ''' Held as the enum itself, while PrintField stores the operator as Integer; both are written
    ''' to the same RuleOperator column.
    ''' </summary>
    Private mRuleOperator As RuleOperator

    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Parent As ObjectBase)
        MyBase.Init()
        mListID = Parent.ID
        mList = Parent
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Felt")> _
    Public Property Field() As String
        Get
            Return mField
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Felt")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 50, "Venstre")> _
    Public Property Left() As Integer
        Get
            Return mLeft
        End Get
        Set(ByVal value As Integer)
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
            Return mRuleOperator
        End Get
        Set(ByVal value As RuleOperator)
            If ChangeProperty(mRuleOperator, value) Then
                OnPropertyChange("RuleOperator")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 100, "Felter")> _
    Public ReadOnly Property Fields() As SmartList(Of PrintField)
        Get
            ' The handler is attached once, when the collection is created, so every later
            ' ListChanged from it reaches ListChanged below.
            If mFields Is Nothing Then
                mFields = New SmartList(Of PrintField)(Me)
                AddHandler mFields.ListChanged, AddressOf ListChanged
            End If
            Return mFields
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 100, "Lister")> _
    Public ReadOnly Property Lists() As SmartList(Of PrintList)
        Get
            If mLists Is Nothing Then
                mLists = New SmartList(Of PrintList)(Me)
                AddHandler mLists.ListChanged, AddressOf ListChanged
            End If
            Return mLists
        End Get
    End Property

#End Region

#Region "Implement abstract members"
    ''' <summary>
    ''' Empties the child collections that already exist and resets the list's own settings, ending
    ''' invalid with the empty-field message.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        If mFields IsNot Nothing Then mFields.Clear()
        If mLists IsNot Nothing Then mLists.Clear()
        mField = String.Empty
        mLeft = 0
        mTop = 0
        mBottom = 0
        mRight = 0
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mRuleOperator = 0
        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim Command As SqlClient.SqlCommand

        ' Children are marked deleted and accepted before this row is removed; reading Lists and
        ' Fields here creates the collections if they were never accessed.
        Lists.MarkItemsDeleted()
        Lists.AcceptChanges()
        Fields.MarkItemsDeleted()
        Fields.AcceptChanges()
        Command = SqlCon.CreateCommand
        ' The key parameter is named PrintFieldID because lists and fields share one table and its
        ' key column.
        Command.Parameters.AddWithValue("PrintFieldID", mID)
        Command.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Command.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' Same 547 handling as for fields: a constraint conflict becomes a WarningException
            ' naming this list, and other errors are rethrown.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same reading scheme as PrintField.FetchMe, but the default query selects only rows with a
    ''' null section, that is lists, and reads just the first ten columns.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Command As SqlClient.SqlCommand
            Command = SqlCon.CreateCommand
            Command.CommandText = "Select PrintFieldID, PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator from PrintFields where section is null"
            If Filter <> "" Then Command.CommandText += " and " & Filter
            ' Hent inn rader og fyll ut
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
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
            ' Only child collections already created are refilled for this list; one never
            ' accessed stays Nothing until its getter creates it.
            If CloseReader Then SqlReader.Close()
            'Fer alle subliter samtidig som felter
            If Not mFields Is Nothing Then mFields.Fill(Me)
            If Not mLists Is Nothing Then mLists.Fill(Me)
            ' The list is marked unchanged only after its children are filled, then revalidated
            ' and announced as fully changed.
            SetObjectState(0)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            ' No row left: the reader is closed regardless of CloseReader and False ends the
            ' caller's loop.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same key column as PrintField; positions and rule operator keep their zero
    ''' defaults.
    ''' </summary>
    Protected Overrides Sub InitMe()
        Me.mSqlId = "PrintFieldID"
        mField = String.Empty
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mError = "Du må angi et felt"

        mIsValid = False
    End Sub

    Protected Overrides Sub SaveMe()
        If Not IsValid Then
            Throw New WarningException("PrintFeltet er ikke gyldig" & vbCrLf & mError)
        End If
        ' A list, including a nested one, must belong to a parent whose ID is above zero.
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
        ' No Section value is written here, unlike PrintField.SaveMe. A new row's generated key
        ' comes back through OUTPUT and is stored with ChangeProperty.
        If mID = 0 Then
            Command.CommandText = "Insert into PrintFields (PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator) output inserted.PrintFieldID values (@PrintListID, @Field, @Left, @Top, @Bottom, @Right, @RuleField1, @RuleField2, @RuleOperator)"
            ChangeProperty(mID, Convert.ToInt32(Command.ExecuteScalar))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Command.Parameters.AddWithValue("PrintFieldID", mID)
            Command.CommandText = "Update PrintFields set Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator where PrintFieldID=@PrintFieldID"
            Command.ExecuteNonQuery()
        End If
        ' Children are accepted only after this row is written, so a newly inserted list already
        ' holds its ID and has raised OnIdChanged before its children are processed.
        SqlCon.Close()
        'Kvitter ut alle sent i lista og fall tilbake til generell
        If Not mLists Is Nothing Then mLists.AcceptChanges()
        If Not mFields Is Nothing Then mFields.AcceptChanges() : Exit Sub
    End Sub

#End Region


    ''' <summary>
    ''' Any add, remove or item change in Fields or Lists propagates upward as a modification of
    ''' this list, so it reports itself as changed and needing save.
    ''' </summary>
    Private Sub ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' if a item in a list changed the parent is just set to isChanged
        SetObjectState(IObjectBase.ObjectStateEnum.Modified)
        SetIsChanged(True)
        OnPropertyChange("")
    End Sub
    ''' <summary>
    ''' Used when this list is a nested child: reads the next list row whose PrintListID is Parent's
    ''' ID, keeping the reader open for the following call.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "PrintListID=" & Parent.ID, False)
    End Function

    ''' <summary>
    ''' Same single rule as for fields: Field must not be empty, and the outcome sets IsValid and
    ''' Error.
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
