' Represents a print list, which is a PrintFields row marked by a null Section. It holds a
' positioned field with an optional rule, plus two lazily created child collections of fields and
' nested lists. Any change in either child collection marks the list dirty. FetchMe loads the row
' and refreshes child collections that already exist. SaveMe writes the row and then calls
' AcceptChanges on the children, and DeleteMe handles the children before removing the row itself.
' Validity depends only on Field being non-empty.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel

Public Class PrintList
    Inherits ObjectBase
    Implements IChild, IDataErrorInfo

    ''' <summary>
    ''' Created on first access through Fields; until then it stays Nothing, which FetchMe, SaveMe
    ''' and ClearMe check for.
    ''' </summary>
    Private mFields As SmartList(Of PrintField)
    ''' <summary>
    ''' Nested lists, also created lazily, by the Lists property.
    ''' </summary>
    Private mLists As SmartList(Of PrintList)
    ''' <summary>
    ''' Owning object from the parent constructor, passed with mListID to ISNullID at save time;
    ''' Nothing when the parameterless constructor is used.
    ''' </summary>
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
    ''' Held as the enum itself, unlike PrintField, which stores an Integer.
    ''' </summary>
    Private mRuleOperator As RuleOperator
    Private mError As String

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Copies the parent's current ID and keeps the parent object for resolving the parent ID in
    ''' SaveMe.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        Init()
        mListID = Parent.ID
        mList = Parent
    End Sub

    <ALTALIO(PropertyType.StringL, "", 100, "Felt")>
    Public Property Field As String
        Get
            Return mField
        End Get
        Set(value As String)
            ' Only Field is validated, so only its setter revalidates before notifying.
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Felt")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.StringL, "", 50, "Venstre")>
    Public Property Left As Integer
        Get
            Return mLeft
        End Get
        Set(value As Integer)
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
            Return mRuleOperator
        End Get
        Set(value As RuleOperator)
            If ChangeProperty(mRuleOperator, value) Then OnPropertyChange("RuleOperator")
        End Set
    End Property

    <ALTALIO(PropertyType.ChildList, "", 100, "Felter")>
    Public ReadOnly Property Fields() As SmartList(Of PrintField)
        Get
            ' The handler is attached only when the collection is first built, so it is attached
            ' once; any later change in the collection marks this list dirty.
            If mFields Is Nothing Then
                mFields = New SmartList(Of PrintField)(Me)
                AddHandler mFields.ListChanged, AddressOf ListChanged
            End If
            Return mFields
        End Get
    End Property

    <ALTALIO(PropertyType.ChildList, "", 100, "Lister")>
    Public ReadOnly Property Lists() As SmartList(Of PrintList)
        Get
            ' Same lazy pattern as Fields, sharing the same ListChanged handler.
            If mLists Is Nothing Then
                mLists = New SmartList(Of PrintList)(Me)
                AddHandler mLists.ListChanged, AddressOf ListChanged
            End If
            Return mLists
        End Get
    End Property

    ''' <summary>
    ''' Child collections are cleared only if they exist, so clearing does not create them. The
    ''' row's own values are then reset and the object marked invalid.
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
        mRuleOperator = PELLANOR.RuleOperator.None
        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        ' Uses the properties rather than the fields, so the collections are created if they don't
        ' exist yet. Children are marked deleted and AcceptChanges is called on them before this
        ' row's own delete runs.
        Lists.MarkItemsDeleted()
        Lists.AcceptChanges()
        Fields.MarkItemsDeleted()
        Fields.AcceptChanges()

        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("PrintFieldID", mID)
        ' A list is a PrintFields row, so it is deleted by its PrintFieldID just like a field.
        Cmd.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlException
            ' Constraint conflict 547 becomes a warning naming this list's Field and the table
            ' parsed from the message; other errors are rethrown.
            If Ex.Number = 547 Then Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(Ex.Message)))
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same reader protocol as PrintField: a Nothing reader triggers a filtered query that is
    ''' returned through ByRef; otherwise the supplied reader is advanced by one row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            ' A null Section selects list rows only, so lists and fields do not load into each
            ' other's collections.
            Cmd.CommandText = "Select PrintFieldID, PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator from PrintFields where section is null"
            If Filter <> "" Then Cmd.CommandText &= " and " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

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
            mRuleOperator = CType(SqlReader(9), RuleOperator)

            ' The reader stays open when CloseReader is False, so fill's caller can keep reading
            ' siblings.
            If CloseReader Then SqlReader.Close()

            ' Child collections are refreshed for this row only if they were already created; ones
            ' never accessed stay Nothing.
            If mFields IsNot Nothing Then mFields.Fill(Me)
            If mLists IsNot Nothing Then mLists.Fill(Me)
            ' Marked clean only after the children are filled, so any ListChanged raised while
            ' filling does not leave the list dirty.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Lists share the PrintFieldID key column with fields.
        mSqlId = "PrintFieldID"
        mField = String.Empty
        mRuleField1 = String.Empty
        mRuleField2 = String.Empty
        mError = "Du må angi et felt"
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Saves this row first, then calls AcceptChanges on the child collections, so children are
    ''' handled after this list has its ID.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' The parent ID must be positive; otherwise a warning is thrown and nothing is
            ' written.
            If ISNullID(mList, mListID) > 0 Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim Cmd As SqlCommand = SqlCon.CreateCommand

                Cmd.Parameters.AddWithValue("PrintListID", ISNullID(mList, mListID))
                Cmd.Parameters.AddWithValue("Field", mField)
                Cmd.Parameters.AddWithValue("Left", mLeft)
                Cmd.Parameters.AddWithValue("Top", mTop)
                Cmd.Parameters.AddWithValue("Bottom", mBottom)
                Cmd.Parameters.AddWithValue("Right", mRight)
                Cmd.Parameters.AddWithValue("RuleField1", mRuleField1)
                Cmd.Parameters.AddWithValue("RuleField2", mRuleField2)
                Cmd.Parameters.AddWithValue("RuleOperator", mRuleOperator)

                ' A new row gets its PrintFieldID back from OUTPUT inserted.
                If mID = 0 Then
                    Cmd.CommandText = "Insert into PrintFields (PrintListID, Field, fLeft, fTop, fBottom, fRight, RuleField1, RuleField2, RuleOperator) " & _
                                      "output inserted.PrintFieldID values " & _
                                      "(@PrintListID, @Field, @Left, @Top, @Bottom, @Right, @RuleField1, @RuleField2, @RuleOperator)"
                    ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                    OnPropertyChange("ID")
                    OnIdChanged()
                Else
                    ' PrintListID is not part of the update, so saving never moves an existing
                    ' list to another parent.
                    Cmd.Parameters.AddWithValue("PrintFieldID", mID)
                    Cmd.CommandText = "Update PrintFields set Field=@Field, fLeft=@Left, fTop=@Top, fBottom=@Bottom, fRight=@Right, RuleField1=@RuleField1, RuleField2=@RuleField2,RuleOperator=@RuleOperator where PrintFieldID=@PrintFieldID"
                    Cmd.ExecuteNonQuery()
                End If

                SqlCon.Close()
                ' Runs after this row is written and mID is set; only collections that already
                ' exist are touched.
                If mLists IsNot Nothing Then mLists.AcceptChanges()
                If mFields IsNot Nothing Then mFields.AcceptChanges()
            Else
                Throw New WarningException("PrintFeltet hører ikke til noen printliste")
            End If
        Else
            Throw New WarningException("PrintFeltet er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Shared by both child collections: any change inside them marks this list dirty and changed,
    ''' and raises a property notification.
    ''' </summary>
    Private Sub ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub

#Region "Util"

    ''' <summary>
    ''' Entry point for loading a parent's lists. It filters on the parent's ID and leaves the
    ''' reader open for the next sibling.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "PrintListID=" & CStr(Parent.ID), False)
    End Function

    ''' <summary>
    ''' An empty or Nothing Field makes the list invalid with the message; any other value clears
    ''' it.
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
    ''' Exposes the validation message as the object-level binding error.
    ''' </summary>
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors: every column name returns an empty string.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

End Class
