' Maps one row of the ArticleAlternatives table (a text label and a price change, owned by an
' article) to an object that can be loaded, validated, saved and deleted. FetchMe fills the fields
' from a reader. It either opens its own query or continues a reader that fill passes in while
' loading an article's children. After loading, it reconciles the stored ArticleID with the parent
' object. ValidateMe keeps the Error text and IsValid in step with the fields, and SaveMe refuses
' to write unless the object is valid and attached to a parent that already has an ID.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Alternative,PriceChange", "Alternative", "Varealternativ", "Varealternativer")>
Public Class ArticleAlternative
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild

    ''' <summary>
    ''' Within this class, mParent is assigned only by the Parent constructor, so only instances
    ''' built that way can pass SaveMe's parent checks; mParentID holds the ArticleID read from the
    ''' database.
    ''' </summary>
    Private mParent As Article
    Private mParentID As Int32
    Private mAlternative As String
    Private mPriceChange As Decimal
    Private mError As String

    Public Sub New()
        MyBase.new()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or a fetch that finds no row, leaves a blank, initialised object instead of a
    ''' half-filled one.
    ''' </summary>
    Public Sub New(ByVal ID As Int32)
        MyBase.new()
        If ID = 0 OrElse Not Fetch("ArticleAlternativeID=" & ID) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Parent As Article)
        MyBase.new()
        mParent = Parent
        Init()
    End Sub

    <ALTALIOAttribute(PropertyType.Str, "", 100, "Alternativ")>
    Public Property Alternative As String
        Get
            Return mAlternative
        End Get
        Set(ByVal value As String)
            ' Setting Alternative revalidates because empty text makes the object invalid;
            ' PriceChange has no validation rule, so its setter only raises the change
            ' notification.
            If ChangeProperty(mAlternative, value) Then
                ValidateMe()
                OnPropertyChange("Alternative")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Str, "n", 100, "Prisendring")>
    Public Property PriceChange As Decimal
        Get
            Return mPriceChange
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mPriceChange, value) Then
                OnPropertyChange("PriceChange")
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Try
            Using Mgr As New SqlManager(False)
                Using cmd = Mgr.CreateCommand("delete from ArticleAlternatives where ArticleAlternativeID=@ArticleAlternativeID")
                    cmd.Parameters.AddWithValue("ArticleAlternativeID", mID)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ' 547 is SQL Server's constraint-violation error, raised here when other rows still
            ' reference this alternative; it becomes a user warning naming the alternative and the
            ' referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAlternative, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' If SqlReader is Nothing, a query is built with Filter appended as the where clause;
    ''' otherwise the caller's open reader is advanced by one row and Filter is ignored.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select ArticleAlternativeID, Alternative, PriceChange, ArticleID from ArticleAlternatives"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties SqlCon to the reader, so closing the reader, here or by the
            ' caller, also closes the connection.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mAlternative = IsNull(SqlReader.Item(1), String.Empty)
            mPriceChange = IsNull(SqlReader.Item(2), 0)
            mParentID = IsNull(SqlReader.Item(3), 0)

            ' Passing False keeps the reader open so the next call can read the following child
            ' row.
            If CloseReader Then
                SqlReader.Close()
            End If

            ' Freshly loaded data counts as unchanged, and Initial state is set before validation
            ' and the change notifications so listeners see a clean object.
            SetIsChanged(False)
            SetObjectState(ObjectStateEnum.Initial)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)

            ' om data fra db er annerledes enn i parent
            If (Not mParent Is Nothing) AndAlso mParent.ID <> mParentID Then
                ' Adopts the parent's ID when the loaded ArticleID differs, and marks the object
                ' Modified so the next save moves the row: stored ArticleID 7 with a parent of ID
                ' 12 gives mParentID 12 and an UPDATE of ArticleID to 12.
                mParentID = mParent.ID
                SetIsChanged(True)
                SetObjectState(ObjectStateEnum.Modified)
            End If

            Return True
        Else
            ' No row closes the reader even when CloseReader is False, so a False result also ends
            ' a caller's fill loop.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then

            ' Validation accepts a stored mParentID alone, but saving also needs the parent object
            ' itself, and its ID must be non-zero so the foreign key is real.
            If mParent Is Nothing Then
                Throw New WarningException("Alternativet er ikke knyttet til noe vare!")
            End If
            If mParent.ID = 0 Then
                Throw New WarningException("Varen som eier alternativet har ingen ID")
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Alternative", mAlternative)
            cmd.Parameters.AddWithValue("PriceChange", mPriceChange)
            cmd.Parameters.AddWithValue("ArticleID", IsNullIdDB(mParent, mParentID))
            If mID = 0 Then
                cmd.CommandText = "Insert into ArticleAlternatives (Alternative, PriceChange, ArticleID) output inserted.ArticleAlternativeID Values (@Alternative, @PriceChange, @ArticleID)"
                ' The OUTPUT clause makes ExecuteScalar return the new identity, which becomes mID
                ' so that later saves take the update branch.
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ArticleAlternativeID", mID)
                cmd.CommandText = "Update ArticleAlternatives set Alternative=@Alternative, PriceChange=@PriceChange, ArticleID=@ArticleID where ArticleAlternativeID=@ArticleAlternativeID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er noe galt med alternativet " & mAlternative)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleAlternativeID"

        mAlternative = String.Empty

        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mAlternative = String.Empty
        ' Nothing assigned to a Decimal gives 0; mID and mParentID are kept.
        mPriceChange = Nothing


        ValidateMe()
    End Sub

    Protected Sub ValidateMe()
        Dim ErrList As New List(Of String)

        If mAlternative = String.Empty Then ErrList.Add("Må angi tekst")
        ' Either the parent object or a loaded ArticleID is enough for the object to count as
        ' valid.
        If mParent Is Nothing AndAlso mParentID = 0 Then ErrList.Add("Hører ikke til noen artikkel!")

        If ErrList.Count > 0 Then
            Dim NewError As String = Join(ErrList.ToArray, vbNewLine)
            ' Error is only re-announced when the joined text actually differs, so repeated
            ' validation with the same faults raises no extra notifications.
            If NewError <> mError Then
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

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get

            ' No per-column messages are given; every fault is reported through Error.
            Return String.Empty
        End Get
    End Property

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        ' The filter only takes effect when Reader is Nothing; with a shared reader, each call
        ' consumes one row and leaves the reader open.
        Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
    End Function

End Class
