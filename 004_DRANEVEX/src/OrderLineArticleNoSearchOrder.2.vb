' Stores one search-field choice per row in the OrderLineArticleNoSearchOrders table, following
' the load, save and delete pattern of ObjectBase. Init must run before any database call, because
' InitMe supplies the key column name that the Id constructor and DeleteMe build their SQL from.
' FetchMe either opens its own reader or advances one passed in by the caller, so one reader can
' fill several objects in turn. SaveMe picks insert or update from whether mID is still 0.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,SearchField", "ID", "Varenr søkerekkefølge", "Varenr søkerekkefølger")> _
Public Class OrderLineArticleNoSearchOrder
    Inherits ObjectBase

    Private mSearchField As OrderLineArticleSearchOrderEnum
    Private mError As String

    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' Ids of 0 or below skip the fetch and leave the object cleared. A positive Id is loaded
    ''' through Fetch, filtering on the key column that Init has just set.
    ''' </summary>
    Public Sub New(ByVal Id As Integer)
        Init()
        If Id > 0 Then
            Fetch(mSqlId & "=" & Id)
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Normal, , 150, "Søkefelt")> _
    Public Property SearchField() As OrderLineArticleSearchOrderEnum
        Get
            Return mSearchField
        End Get
        Set(ByVal value As OrderLineArticleSearchOrderEnum)
            If ChangeProperty(mSearchField, value) Then
                OnPropertyChange("SearchField")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A cleared object defaults to ArticleNo. A row whose SearchField is NULL loads as NotSet
    ''' instead, so the two states stay distinct.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mSearchField = OrderLineArticleSearchOrderEnum.ArticleNo
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand
        SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue(mSqlId, mID)
        SqlCmd.CommandText = "delete from OrderLineArticleNoSearchOrders where " & mSqlId & "=@" & mSqlId
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            SqlCmd.ExecuteNonQuery()
        Catch e As SqlClient.SqlException
            ' SQL Server error 547 is a constraint violation, here a row elsewhere still
            ' referencing this one. It is turned into a WarningException that names the
            ' referencing table, and other SQL errors are rethrown unchanged.
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The filter is appended to the query verbatim, so callers must pass a valid SQL condition.
    ''' CloseConnection means closing the reader also closes SqlCon. With closeReader False the
    ''' reader stays open for the caller's next FetchMe on another object, and a read that finds no
    ''' row closes it in either case.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select OrderLineArticleNoSearchOrderId, SearchField from OrderLineArticleNoSearchOrders"
            If filter <> "" Then
                SqlCmd.CommandText &= " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            If SqlReader.IsDBNull(1) Then
                mSearchField = OrderLineArticleSearchOrderEnum.NotSet
            Else
                mSearchField = SqlReader.GetInt32(1)
            End If
            If closeReader Then
                SqlReader.Close()
            End If
            ' The object is marked unchanged and Normal before the notifications run, so listeners
            ' see it as freshly loaded. The empty property name signals that every property may
            ' have changed.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function


    Protected Overrides Sub InitMe()
        mSqlId = "OrderLineArticleNoSearchOrderId"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("SearchField", mSearchField)
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' On insert, the OUTPUT clause returns the identity assigned by the database, and
            ' ExecuteScalar reads it into mID. From then on the object counts as stored and later
            ' saves update that row.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into OrderLineArticleNoSearchOrders (SearchField) output inserted.OrderLineArticleNoSearchOrderId Values (@SearchField)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("OrderLineArticleNoSearchOrderId", mID)
                SqlCmd.CommandText = "Update OrderLineArticleNoSearchOrders set SearchField=@SearchField where OrderLineArticleNoSearchOrderId=@OrderLineArticleNoSearchOrderId"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException(GetClassName() & " er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
End Class
