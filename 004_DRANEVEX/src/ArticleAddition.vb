' Represents one add-on of an article as a row in ArticleAdditions, holding its type, info text,
' sort order and a child list of add-on lines. Reads go through FetchMe, which the IChild fill
' reaches with an ArticleId filter. Writes go through SaveMe and DeleteMe, which handle the header
' row and hand the lines to their list. The lines list is created on first access, and its change
' and validity events flow back into this object's changed state and ValidateMe. An add-on whose
' created line list is empty or invalid therefore cannot be saved.
<PELLANOR.ALTALIOClass("SortOrder,AdditionType,Info,ArticleAdditionLines")>
Public Class ArticleAddition
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, PELLANOR.IChild

    ''' <summary>
    ''' Created lazily by ArticleAdditionLines; while it is Nothing, ValidateMe and FetchMe skip the
    ''' lines entirely.
    ''' </summary>
    Private mArticleAdditionLines As PELLANOR.SmartList(Of ArticleAdditionLine)
    ''' <summary>
    ''' Typed parent article; SaveMe passes it with mParentId to IsNullIDDB to pick the ArticleId
    ''' written.
    ''' </summary>
    Private mParent As Article
    Private mParentId As Integer
    ''' <summary>
    ''' Starts as Nothing; VB string comparison treats Nothing as equal to an empty string, so the
    ''' first passing ValidateMe raises no Error notification.
    ''' </summary>
    Private mError As String
    Private mAdditionType As AdditionTypeEnum
    Private mInfo As String
    Private mSortOrder As Integer

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Parent As PELLANOR.ObjectBase)
        mParent = CType(Parent, Article)
        MyBase.Init()
    End Sub


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Tilleggstype")>
    Public Property AdditionType() As AdditionTypeEnum
        Get
            Return mAdditionType
        End Get
        Set(ByVal value As AdditionTypeEnum)
            ' The change notification is raised only when ChangeProperty reports that the value
            ' was replaced; Info and SortOrder follow the same rule.
            If MyBase.ChangeProperty(mAdditionType, value) Then
                MyBase.OnPropertyChange("AdditionType")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 200, "Info")>
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mInfo, value) Then
                MyBase.OnPropertyChange("Info")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 70, "Sortering")>
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get
        Set(ByVal value As Integer)
            If MyBase.ChangeProperty(mSortOrder, value) Then
                MyBase.OnPropertyChange("SortOrder")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Children, "", 100, "Tilleggslinjer", False, True, True)>
    Public ReadOnly Property ArticleAdditionLines() As PELLANOR.SmartList(Of ArticleAdditionLine)
        Get
            If mArticleAdditionLines Is Nothing Then
                ' The list gets this object as owner, and the two handlers are attached here once,
                ' since this is the only place the list is created.
                mArticleAdditionLines = New PELLANOR.SmartList(Of ArticleAdditionLine)(Me)
                AddHandler mArticleAdditionLines.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mArticleAdditionLines.IsValidChanged, AddressOf ListIsValidChanged

            End If
            Return mArticleAdditionLines
        End Get
    End Property

    Protected Sub ListIsChanged(ByVal sender As Object, ByVal e As PELLANOR.IsChangedChangedEventArgs)
        ' Only a switch to changed marks the add-on; a list going back to unchanged leaves the
        ' add-on's own flag as it is.
        If e.NewState Then
            MyBase.SetIsChanged(True)
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.NewOrChanged)
        End If
    End Sub

    Protected Sub ListIsValidChanged(ByVal sender As Object, ByVal e As PELLANOR.IsValidChangedEventArgs)
        ' Re-running validation keeps IsValid in step with the lines, because ValidateMe reads the
        ' list's IsValid.
        ValidateMe()
    End Sub


    Protected Overrides Sub ClearMe()
        mParentId = 0
        mAdditionType = AdditionTypeEnum.Normal
        mInfo = String.Empty
        mSortOrder = 0
        ' A list that was never created stays Nothing here, so it is still created on a later
        ' first access.
        If Not mArticleAdditionLines Is Nothing Then mArticleAdditionLines.Clear()

        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Try
            ' The line deletes and the header delete share this SqlManager, and Commit is reached
            ' only when both succeed; any exception skips it. Lines go first so no line row is
            ' left pointing at a removed add-on.
            Using sqlsavecon As New PELLANOR.SqlManager(True)
                'Delete all articleadditionentries
                ArticleAdditionLines.DeleteAllOrNoneFromDb()

                Using Sqlcom As SqlClient.SqlCommand = sqlsavecon.CreateCommand("delete from ArticleAdditions where ArticleAdditionId=@ArticleAdditionId")
                    Sqlcom.Parameters.AddWithValue("ArticleAdditionId", mID)
                    Sqlcom.ExecuteNonQuery()
                End Using

                sqlsavecon.Commit()
            End Using
        Catch SQLex As SqlClient.SqlException
            If SQLex.Number = 547 Then
                'Constraint violation.. Some table has a foreign key to this row.
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(SQLex.Message)))
            Else
                ' Any other SQL error is rethrown unchanged, keeping its stack trace.
                Throw
            End If
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        Dim Sqlcom As SqlClient.SqlCommand

        ' With no reader passed in, this builds and runs its own query; a passed reader is used as
        ' is and advanced by one row.
        If SqlReader Is Nothing Then
            Sqlcom = Me.SqlCon.CreateCommand
            Sqlcom.CommandText = "Select ArticleAdditionId, ArticleId, AdditionType, Info, SortOrder from ArticleAdditions"
            ' Rows are ordered by sortorder unless the filter carries its own order by, e.g.
            ' "ArticleId=42" becomes "... where ArticleId=42 order by sortorder".
            If filter <> "" Then
                Sqlcom.CommandText &= " where " & filter
                If Not filter.ToLower.Contains("order by") Then
                    Sqlcom.CommandText &= " order by sortorder"
                End If
            Else
                Sqlcom.CommandText &= " order by sortorder"
            End If

            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = Sqlcom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        With SqlReader
            If .Read Then
                MyBase.mID = .Item(0)
                mParentId = If(.IsDBNull(1), 0, .GetInt32(1))
                ' Null columns fall back to the same defaults ClearMe uses, so missing data looks
                ' the same in a loaded and a cleared object.
                mAdditionType = If(.IsDBNull(2), AdditionTypeEnum.Normal, .GetInt32(2))
                mInfo = If(.IsDBNull(3), String.Empty, .GetString(3))
                mSortOrder = If(.IsDBNull(4), 0, .GetInt32(4))

                ' With closeReader False the reader stays open for the caller to read the next
                ' row.
                If closeReader Then
                    .Close()
                End If

                ' Lines are refilled only when the list already exists; otherwise it stays Nothing
                ' until ArticleAdditionLines creates it.
                If Not mArticleAdditionLines Is Nothing Then
                    'Fill the article additions
                    mArticleAdditionLines.Fill(Me)
                End If

                ' State is reset to unchanged before validation and notifications, so listeners
                ' see a freshly loaded object; the empty property name signals that every property
                ' may have changed.
                MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Unchanged)
                MyBase.SetIsChanged(False)
                ValidateMe()
                MyBase.OnIdChanged()
                MyBase.OnPropertyChange(String.Empty)

                Return True
            Else
                ' No row found: the reader is closed whatever closeReader says, and False tells
                ' the caller nothing was loaded.
                .Close()
                Return False
            End If
        End With

    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column the base class uses for this table.
        MyBase.mSqlId = "ArticleAdditionId"
        mInfo = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        Dim Sqlcom As SqlClient.SqlCommand

        ' An invalid add-on is never written; the warning carries the current validation text.
        If IsValid Then
            Sqlcom = SqlCon.CreateCommand

            Sqlcom.Parameters.AddWithValue("ArticleId", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentId))
            Sqlcom.Parameters.AddWithValue("AdditionType", mAdditionType)
            Sqlcom.Parameters.AddWithValue("Info", mInfo)
            Sqlcom.Parameters.AddWithValue("SortOrder", mSortOrder)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' An id of 0 means the row does not exist yet: the insert returns the new key through
            ' output inserted, which is stored in mID and announced through OnIdChanged.
            If mID = 0 Then
                Sqlcom.CommandText = "Insert into ArticleAdditions (ArticleId, AdditionType, Info, SortOrder) output inserted.ArticleAdditionId values (@ArticleId, @AdditionType, @Info, @SortOrder)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(Sqlcom.ExecuteScalar))
                MyBase.OnIdChanged()
            Else
                Sqlcom.Parameters.AddWithValue("ArticleAdditionId", mID)
                Sqlcom.CommandText = "Update ArticleAdditions set ArticleId=@ArticleId, AdditionType=@AdditionType, Info=@Info, SortOrder=@SortOrder where ArticleAdditionId=@ArticleAdditionId"
                Sqlcom.ExecuteNonQuery()
            End If

            SqlCon.Close()

            ' Runs only after this row has its id, so the lines handled here can see the add-on's
            ' key.
            If mArticleAdditionLines IsNot Nothing Then
                mArticleAdditionLines.AcceptChanges()
            End If
        Else
            Throw New System.ComponentModel.WarningException("Varetillegget er ikke gyldig: " & mError)
        End If
    End Sub
    Public Overrides Sub MakeCopy()
        ' Reading the property creates the list if needed; every line is copied before the base
        ' copies this object.
        For Each additionLine In ArticleAdditionLines
            additionLine.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub
    Protected Sub ValidateMe()
        Dim newError As String = String.Empty

        ' Example: a created list with 0 lines gives the no-lines message; 3 lines with one
        ' invalid gives the lines-with-errors message; a list never created gives no error.
        If Not mArticleAdditionLines Is Nothing Then
            If mArticleAdditionLines.Count = 0 Then
                newError = "Tillegget inneholder ingen linjer"
            ElseIf Not mArticleAdditionLines.IsValid Then
                newError = "Tillegget har linjer med feil i"
            End If
        End If

        If newError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If

        ' Error is announced only when its text actually changes.
        If Not mError = newError Then
            mError = newError
            MyBase.OnPropertyChange("Error")
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; all validation text goes through Error.
            Return String.Empty
        End Get
    End Property

    Public Overloads Function fill(ByRef Sqlreader As System.Data.SqlClient.SqlDataReader, ByVal parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Builds the filter from the parent's id, e.g. parent ID 42 gives "ArticleId=42", which
        ' FetchMe then orders by sortorder.
        Return Fill(Sqlreader, "ArticleId=" & parent.ID)
    End Function

    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum AdditionTypeEnum
        Normal
        Required
        MultiSelect
    End Enum
End Class
