' Holds one variant of an article, a text plus a price change, stored as a row in
' ArticleAlternatives and linked to its article by ArticleID. An instance is either fetched by ID
' or reset through Init, and the parent constructor attaches an owning Article. fill reads rows
' for that parent from a reader shared across siblings, and FetchMe moves each row onto the
' parent's current ID. ValidateMe runs after loading, initialising, clearing and each text edit,
' keeping mError and the valid flag in step. SaveMe refuses to write while invalid or while the
' parent has no ID.
Imports System.Data.SqlClient
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("Alternative,PriceChange", "Alternative", "Varealternativ", "Varealternativer")>
Public Class ArticleAlternative
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, PELLANOR.IChild

#Region "Fields"
    ''' <summary>
    ''' Owning article when built through the parent constructor; FetchMe compares its ID with the
    ''' stored ArticleID and SaveMe requires it.
    ''' </summary>
    Private mParent As Article
    ''' <summary>
    ''' ArticleID as read from the row; ValidateMe accepts it as a parent link even when mParent is
    ''' not set.
    ''' </summary>
    Private mParentID As Integer

    Private mAlternative As String
    Private mPriceChange As Decimal
#End Region

    ''' <summary>
    ''' Validation messages joined by line breaks and exposed through Error; set back to empty when
    ''' every rule passes.
    ''' </summary>
    Private mError As String

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the database, and an ID with no matching row falls back to a blank
        ' object through Init.
        If ID = 0 OrElse Not Fetch("ArticleAlternativeID=" & ID) Then
            Init()
        End If
    End Sub
    Public Sub New(ByVal Parent As Article)
        ' The parent is assigned before Init, so it is already in place when the object is reset.
        mParent = Parent
        Init()
    End Sub
#End Region

#Region "Properties"
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Alternativ")>
    Public Property Alternative() As String
        Get
            Return mAlternative
        End Get
        Set(ByVal value As String)
            ' Only a real change re-validates and notifies, and the text is re-validated because
            ' ValidateMe requires it.
            If ChangeProperty(mAlternative, value) Then
                ValidateMe()
                OnPropertyChange("Alternative")
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "n", 100, "Prisendring")>
    Public Property PriceChange() As Decimal
        Get
            Return mPriceChange
        End Get
        Set(ByVal value As Decimal)
            ' PriceChange is not checked by ValidateMe, so no re-validation here.
            If ChangeProperty(mPriceChange, value) Then
                OnPropertyChange("PriceChange")
            End If
        End Set
    End Property

#End Region

#Region "Functions"
    Protected Overrides Sub DeleteMe()
        Try
            Using llSqlManager As New PELLANOR.SqlManager(False)
                Using lobjCommand As SqlCommand = llSqlManager.CreateCommand("delete from ArticleAlternatives where ArticleAlternativeID=@ArticleAlternativeID")
                    lobjCommand.Parameters.AddWithValue("ArticleAlternativeID", mID)
                    lobjCommand.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlException
            ' 547 is SQL Server's constraint-conflict error, raised when other rows still
            ' reference this alternative; it becomes a warning naming the alternative and the
            ' referencing table, and any other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAlternative, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' A reader passed in by fill is reused and stays open between rows. Only when none is
        ' given is a query built, with the filter appended as SQL text.
        If SqlReader Is Nothing Then
            Dim lobjCommand As SqlCommand = SqlCon.CreateCommand

            lobjCommand.CommandText = "Select ArticleAlternativeID, Alternative, PriceChange, ArticleID from ArticleAlternatives"
            If Filter <> "" Then
                lobjCommand.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties SqlCon to the reader, so closing the reader below also closes
            ' the connection.
            SqlReader = lobjCommand.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.Item(0)

            ' Null columns fall back to empty text, a price change of zero and a parent ID of
            ' zero.
            mAlternative = CStr(IsNull(SqlReader.Item(1), String.Empty))
            mPriceChange = CDec(IsNull(SqlReader.Item(2), 0))
            mParentID = CInt(IsNull(SqlReader.Item(3), 0))

            If CloseReader Then
                SqlReader.Close()
            End If

            MyBase.SetIsChanged(False)
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Fetched)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)

            ' Under a parent whose ID differs from the stored ArticleID, for example stored 7 and
            ' parent 12, the object takes 12 and marks itself changed and SavedNotFetched so the
            ' next save rewrites ArticleID.
            If mParent IsNot Nothing Then
                If mParent.ID <> mParentID Then
                    mParentID = mParent.ID
                    SetIsChanged(True)
                    SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.SavedNotFetched)
                End If
            End If
            Return True
        Else
            ' With no row left, the reader is closed even when the caller supplied it, and False
            ' makes the ID constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' The parent must exist and already have an ID, because that ID is written as
            ' ArticleID.
            If mParent Is Nothing Then
                Throw New ComponentModel.WarningException("Alternativet er ikke knyttet til noe vare!")
            ElseIf mParent.ID = 0 Then
                Throw New ComponentModel.WarningException("Varen som eier alternativet har ingen ID")
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim lobjCommand = SqlCon.CreateCommand
            lobjCommand.Parameters.AddWithValue("Alternative", mAlternative)
            lobjCommand.Parameters.AddWithValue("PriceChange", mPriceChange)
            lobjCommand.Parameters.AddWithValue("ArticleID", IsNullIDDB(mParent, mParentID))

            ' ID 0 means not yet stored; the insert returns the new identity through OUTPUT, which
            ' is assigned and then announced with OnIdChanged.
            If mID = 0 Then
                lobjCommand.CommandText = "Insert into ArticleAlternatives (Alternative, PriceChange, ArticleID) output inserted.ArticleAlternativeID Values (@Alternative, @PriceChange, @ArticleID)"
                ChangeProperty(mID, Convert.ToInt32(lobjCommand.ExecuteScalar))
                OnIdChanged()
            Else
                lobjCommand.Parameters.AddWithValue("ArticleAlternativeID", mID)
                lobjCommand.CommandText = "Update ArticleAlternatives set Alternative=@Alternative, PriceChange=@PriceChange, ArticleID=@ArticleID where ArticleAlternativeID=@ArticleAlternativeID"
                lobjCommand.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Det er noe galt med alternativet " & mAlternative)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        mSqlId = "ArticleAlternativeID"
        mAlternative = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mAlternative = String.Empty
        mPriceChange = 0
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Collects every failing rule and raises an Error change only when the joined text differs. It
    ''' then sets the valid flag that SaveMe checks.
    ''' </summary>
    Protected Sub ValidateMe()
        Dim llstError As List(Of String) = New List(Of String)
        If mAlternative = String.Empty Then
            llstError.Add("Må angi tekst")
        End If
        If mParent Is Nothing AndAlso mParentID = 0 Then
            llstError.Add("Hører ikke til noen artikkel!")
        End If
        If llstError.Count > 0 Then
            Dim lsError As String = Join(llstError.ToArray, vbCrLf)
            If lsError <> mError Then
                mError = lsError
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
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' No per-column messages are given; all of them come through Error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' The parent's ID filter is used only when Reader is Nothing; with a shared reader this
        ' simply consumes the next row without closing it.
        Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
    End Function

#End Region

End Class
