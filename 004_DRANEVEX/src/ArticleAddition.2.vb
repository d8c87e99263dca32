' Stores one article addition (type, info text and sort order) as a row in ArticleAdditions,
' together with its child list of ArticleAdditionLines, under a parent article whose ID becomes
' ArticleId. The ObjectBase overrides here load, save, clear and delete that row. ValidateMe
' decides validity from the lines list, which is created lazily and reports its own change and
' validity events back to this object. Saving writes the row first and only then has the lines
' accept their changes. Deleting removes all lines and then the row inside one SqlManager that
' commits only after both succeed.
Imports PELLANOR

<ALTALIOClassAttribute("SortOrder,AdditionType,Info,ArticleAdditionLines")>
Partial Public Class ArticleAddition
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements PELLANOR.IChild


    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' The parent is stored before Init so that SaveMe can pass it, together with mParentId, to
    ''' IsNullIDDB for the ArticleId value.
    ''' </summary>
    Public Sub New(Parent As PELLANOR.ObjectBase)
        mParent = Parent
        MyBase.Init()
    End Sub

    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Tilleggstype")> _
    Public Property AdditionType As AdditionTypeEnum
        Get
            Return mAdditionType
        End Get
        Set(ByVal value As AdditionTypeEnum)
            ' OnPropertyChange is raised only when ChangeProperty reports a change, so setting the
            ' same value again triggers no notification.
            If Me.ChangeProperty(mAdditionType, value) Then
                OnPropertyChange("AdditionType")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 200, "Info")> _
    Public Property Info As String
        Get
            Return mInfo
        End Get
        Set(ByVal value As String)
            If Me.ChangeProperty(mInfo, value) Then
                OnPropertyChange("Info")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PELLANOR.PropertyType.String, "", 70, "Sortering")> _
    Public Property SortOrder As Integer
        Get
            Return mSortOrder
        End Get
        Set(ByVal value As Integer)
            If Me.ChangeProperty(mSortOrder, value) Then
                OnPropertyChange("SortOrder")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.List, "", 100, "Tilleggslinjer", False, True, True)>
    Public ReadOnly Property ArticleAdditionLines As SmartList(Of ArticleAdditionLine)
        Get
            ' The list and its two handlers are created together on first access, so they are
            ' attached once. Until this getter runs, mArticleAdditionLines stays Nothing and
            ' ValidateMe does not check any lines.
            If mArticleAdditionLines Is Nothing Then
                mArticleAdditionLines = New SmartList(Of ArticleAdditionLine)(Me)
                AddHandler mArticleAdditionLines.IsChangedChanged, AddressOf ListIsChanged
                AddHandler mArticleAdditionLines.IsValidChanged, AddressOf ListIsValidChanged
            End If
            Return mArticleAdditionLines
        End Get
    End Property

    Protected Sub ListIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' Only a change to "changed" is passed on. A list that goes back to unchanged does not
        ' reset the addition's own state.
        If e.NewState Then
            MyBase.SetIsChanged(True)
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        End If
    End Sub

    Protected Sub ListIsValidChanged(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' The lines list is cleared rather than replaced, so its event handlers stay attached to this
    ''' object.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mParentId = 0
        mAdditionType = ArticleAddition.AdditionTypeEnum.Normal
        mInfo = String.Empty
        mSortOrder = 0

        If Not mArticleAdditionLines Is Nothing Then
            mArticleAdditionLines.Clear()
        End If

        ValidateMe()

    End Sub

    Protected Overrides Sub DeleteMe()
        Try
            ' The lines are deleted first and inside the same SqlManager as the row delete, so
            ' nothing is committed unless both steps succeed.
            Using sqlman As New PELLANOR.SqlManager(True)
                ArticleAdditionLines.DeleteAllOrNoneFromDb()

                Using SqlComm As SqlClient.SqlCommand = sqlman.CreateCommand("delete from ArticleAdditions where ArticleAdditionId=@ArticleAdditionId")
                    SqlComm.Parameters.AddWithValue("ArticleAdditionId", mID)
                    SqlComm.ExecuteNonQuery()
                End Using

                sqlman.Commit()
            End Using
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' naming the table that still refers to this addition; every other SQL error is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try


    End Sub

    ''' <summary>
    ''' With no reader passed in, the method builds its own query and reader. Otherwise it reads the
    ''' next row of the caller's reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, closeReader As Boolean) As Boolean
        Dim SqlComm As SqlClient.SqlCommand

        If SqlReader Is Nothing Then
            SqlComm = SqlCon.CreateCommand
            SqlComm.CommandText = "Select ArticleAdditionId, ArticleId, AdditionType, Info, SortOrder from ArticleAdditions"
            ' The filter is appended as written. A default sort is added unless the filter already
            ' contains "order by". Example: "ArticleId=7" gives "... where ArticleId=7 order by
            ' sortorder".
            If Not filter = "" Then
                SqlComm.CommandText &= " where " & filter
                If Not filter.ToLower.Contains("order by") Then
                    SqlComm.CommandText &= " order by sortorder"
                End If
            Else
                SqlComm.CommandText &= " order by sortorder"
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' CloseConnection ties SqlCon's lifetime to the reader, so closing the reader also
            ' closes the connection.
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            mParentId = If(SqlReader.IsDBNull(1), 0, SqlReader.GetInt32(1))
            ' A null AdditionType maps to 0, which is Normal in AdditionTypeEnum.
            mAdditionType = If(SqlReader.IsDBNull(2), 0, SqlReader.GetInt32(2))
            mInfo = If(SqlReader.IsDBNull(3), String.Empty, SqlReader.GetString(3))
            mSortOrder = If(SqlReader.IsDBNull(4), 0, SqlReader.GetInt32(4))
            ' With closeReader False the reader stays open, so the caller can read the following
            ' rows into other objects.
            If closeReader Then SqlReader.Close()


            ' Lines are reloaded only if the list was already created. An unloaded list is filled
            ' later, on first access.
            If Not mArticleAdditionLines Is Nothing Then
                mArticleAdditionLines.Fill(Me)
            End If

            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Original)
            MyBase.SetIsChanged(False)

            ValidateMe()
            MyBase.OnIdChanged()

            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed even if closeReader is False.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' mSqlId names the key column of ArticleAdditions for the base class.
    ''' </summary>
    Protected Overrides Sub InitMe()
        Me.mSqlId = "ArticleAdditionId"
		mInfo=string.empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            Dim SqlComm As SqlClient.SqlCommand

            SqlComm = SqlCon.CreateCommand
            SqlComm.Parameters.AddWithValue("ArticleId", PELLANOR.ObjectBase.IsNullIDDB(mParent, mParentId))
            SqlComm.Parameters.AddWithValue("AdditionType", mAdditionType)
            SqlComm.Parameters.AddWithValue("Info", mInfo)
            SqlComm.Parameters.AddWithValue("SortOrder", mSortOrder)


            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' An mID of 0 marks a new record. "output inserted" returns the generated key in the
            ' same statement, and that key becomes mID before OnIdChanged runs.
            If mID = 0 Then
                SqlComm.CommandText = "Insert into ArticleAdditions (ArticleId, AdditionType, Info, SortOrder) output inserted.ArticleAdditionId values (@ArticleId, @AdditionType, @Info, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
                OnIdChanged()
            Else
                SqlComm.Parameters.AddWithValue("ArticleAdditionId", mID)
                SqlComm.CommandText = "Update ArticleAdditions set ArticleId=@ArticleId, AdditionType=@AdditionType, Info=@Info, SortOrder=@SortOrder where ArticleAdditionId=@ArticleAdditionId"
                SqlComm.ExecuteNonQuery()
            End If

            SqlCon.Close()


            ' Save children lists
			If not mArticleAdditionLines is nothing Then
				' The lines accept their changes only after the row has been written and mID is
				' set.
				mArticleAdditionLines.AcceptChanges()
			End If
        Else
            ' An invalid addition is never written. The WarningException carries the current
            ' mError text.
            Throw New System.ComponentModel.WarningException("Varetillegget er ikke gyldig: " & mError)
        End If
    End Sub

    ''' <summary>
    ''' Each line is copied before the base copies this object.
    ''' </summary>
    Public Overrides Sub MakeCopy()
        For Each child As ArticleAdditionLine In Me.ArticleAdditionLines
            child.MakeCopy()
        Next

        MyBase.MakeCopy()
    End Sub

    Protected Sub ValidateMe()
        Dim tempError As String = String.Empty

        ' An empty list and a list containing invalid lines both make the addition invalid. A list
        ' that has never been loaded adds no error.
        If Not Me.mArticleAdditionLines Is Nothing Then
            If Me.mArticleAdditionLines.Count = 0 Then
                tempError = "Tillegget inneholder ingen linjer"
            ElseIf Not Me.mArticleAdditionLines.IsValid Then
                tempError = "Tillegget har linjer med feil i"
            End If
        End If

        If Not tempError = String.Empty Then
            MyBase.SetIsValid(False)
        Else
            MyBase.SetIsValid(True)
        End If

        ' "Error" is raised only when the message text actually changes, so repeated validation
        ' does not flood bindings.
        If Not mError = tempError Then
            mError = tempError
            OnPropertyChange("Error")
        End If
    End Sub


    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' There is no per-column validation; all errors come through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function fill(ByRef Sqlreader As SqlClient.SqlDataReader, parent As PELLANOR.IObjectBase) As Boolean Implements IChild.fill
        ' The parent's ID becomes the filter text, for example ID 12 gives "ArticleId=12", so each
        ' call reads the next addition of that article.
        Return Fill(Sqlreader, "ArticleId=" & parent.ID)
    End Function

    <ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Enum AdditionTypeEnum
        Normal
        Required
        MultiSelect
    End Enum
End Class
