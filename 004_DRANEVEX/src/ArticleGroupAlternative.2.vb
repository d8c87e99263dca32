' Loads, inserts, updates and deletes one priced alternative of a MainGroup in the
' ArticleGroupAlternatives table, using the shared SqlCon connection through the ObjectBase
' overrides. The link to the group is held either as the mParent object or as the mParentID read
' from the row, and ArticleGroup builds the object lazily from the id. ValidateMe rebuilds mError
' and the valid flag after init, clear, load and every text change, and SaveMe refuses to write
' while the object is invalid or has no saved group. A parent loads its children through fill, one
' row per call, from a reader that the calls share.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Alternative,PriceChange", "Alternative", "Varegr.alternativ", "Varegr.alternativer")> Public Class ArticleGroupAlternative
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IChild
    ''' <summary>
    ''' Group object given by the caller; when it is set, its ID overrides the stored id during
    ''' fetch and is what SaveMe checks.
    ''' </summary>
    Dim mParent As MainGroup
    ''' <summary>
    ''' Group id from the ArticleGroupID column, zero when that column is null.
    ''' </summary>
    Dim mParentID As Integer
    Dim mAlternative As String
    Dim mPriceChange As Decimal
    ''' <summary>
    ''' Validation text; empty means the object is valid.
    ''' </summary>
    Dim mError As String
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' A zero ID, or a filter that matches no row, falls back to Init for a blank object; a
        ' successful fetch skips Init.
        If ID = 0 OrElse Not Fetch("ArticleGroupAlternativeID=" & CStr(ID)) Then Init()
    End Sub
    Public Sub New(ByVal Parent As MainGroup)
        ' Parent is set before Init so that ValidateMe inside Init already counts the group as
        ' present.
        mParent = Parent
        Init()
    End Sub
    <ALTALIOAttribute(PropertyType.ptString, "", 100, "Alternativ")> Public Property Alternative As String
        Get
            Return mAlternative
        End Get
        Set(ByVal value As String)
            ' Revalidates and notifies only when ChangeProperty reports that the text actually
            ' changed.
            If ChangeProperty(mAlternative, value) Then
                ValidateMe()
                OnPropertyChange("Alternative")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.ptString, "", 100, "Prisendring")> Public Property PriceChange As Decimal
        Get
            Return mPriceChange
        End Get
        Set(ByVal value As Decimal)
            ' No revalidation here, because validity depends only on the text and the group.
            If ChangeProperty(mPriceChange, value) Then OnPropertyChange("PriceChange")

        End Set
    End Property
    <ALTALIOAttribute(PropertyType.ptObjekt, "", 100, "Varegruppe")> Public ReadOnly Property ArticleGroup As MainGroup
        Get
            ' Builds the group from mParentID on first access and caches it, so later changes to
            ' mParentID are not reflected.
            If mParent Is Nothing Then
                mParent = New MainGroup(mParentID)
            End If
            Return mParent
        End Get
    End Property
    Protected Overrides Sub DeleteMe()
        ' Opens the shared connection only if it is closed; Finally closes it whether or not the
        ' delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ArticleGroupAlternativeID", mID)
        cmd.CommandText = "delete from ArticleGroupAlternatives where ArticleGroupAlternativeID=@ArticleGroupAlternativeID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' 547 is the SQL Server number for a constraint conflict, meaning other rows still
            ' reference this one; it becomes a WarningException naming the alternative and the
            ' table, and any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAlternative, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in, the filter text is appended as is and the reader opens with
        ' CloseConnection, so closing the reader also closes SqlCon; the ByRef reader is handed
        ' back so later calls continue on it.
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select ArticleGroupAlternativeID, Alternative, PriceChange, ArticleGroupID from ArticleGroupAlternatives"
            If Filter <> "" Then cmd.CommandText += " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Each call consumes one row; once no row is left the reader is closed and False is
        ' returned, which ends a fill loop.
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mAlternative = IsNull(SqlReader.Item(1), String.Empty)
            mPriceChange = IsNull(SqlReader.Item(2), 0)
            mParentID = IsNull(SqlReader.Item(3), 0)
            ' With CloseReader False the reader stays open for the next child row.
            If CloseReader Then SqlReader.Close()
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.lesObjekt)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            ' A parent whose ID differs from the stored one wins: stored 3 under parent 7 becomes
            ' 7 and is marked changed, so the next save moves the row to group 7.
            If Not mParent Is Nothing Then
                If mParent.ID <> mParentID Then
                    mParentID = mParent.ID
                    SetIsChanged(True)
                    SetObjectState(IObjectBase.ObjectStateEnum.Endret)
                End If
            End If
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub SaveMe()
        ' A parent that is unset or unsaved is rejected even when mParentID alone made the object
        ' valid.
        If IsValid Then
            If mParent Is Nothing Then
                Throw New WarningException("Alternativet er ikke knyttet til noe varegruppe!")
            ElseIf mParent.ID = 0 Then
                Throw New WarningException("Varegruppa har ingen ID")
            Else


                If SqlCon.State = ConnectionState.Closed Then
                    SqlCon.Open()
                End If
                Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                cmd.Parameters.AddWithValue("Alternative", mAlternative)
                cmd.Parameters.AddWithValue("PriceChange", mPriceChange)
                cmd.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mParent, mParentID))
                ' A zero mID means a new row; the OUTPUT clause makes ExecuteScalar return the new
                ' identity in the same round trip.
                If mID = 0 Then
                    cmd.CommandText = "Insert into ArticleGroupAlternatives (Alternative, PriceChange, ArticleGroupID) output inserted.ArticleGroupAlternativeID Values (@Alternative, @PriceChange, @ArticleGroupID)"
                    ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
                    OnIdChanged()
                Else
                    cmd.Parameters.AddWithValue("ArticleGroupAlternativeID", mID)
                    cmd.CommandText = "Update ArticleGroupAlternatives set Alternative=@Alternative, PriceChange=@PriceChange, ArticleGroupID=@ArticleGroupID where ArticleGroupAlternativeID=@ArticleGroupAlternativeID"
                    cmd.ExecuteNonQuery()
                End If
                SqlCon.Close()
            End If

        Else
            Throw New WarningException("Alternativet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        mSqlId = "ArticleGroupAlternativeID"
        mAlternative = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mAlternative = String.Empty
        mPriceChange = 0
        ValidateMe()
    End Sub
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Both checks append to mError, so blank text with no group yields both messages in one
        ' string.
        If mAlternative = String.Empty Then mError = "Må angi tekst"
        If mParent Is Nothing AndAlso mParentID = 0 Then mError &= "Hører ikke til noen varegruppe!"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty; only Error carries messages.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' The filter applies only when Reader is Nothing; with an open reader the next row is read
    ''' whatever its ArticleGroupID.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "ArticleGroupID=" & Parent.ID, False)
    End Function
End Class
