' Stores one denomination and count pair that belongs to a SelviFen record, in the
' SelviFenCashCounts table, through the ObjectBase overrides. InitMe names the id column, FetchMe
' loads a row from a new or supplied reader, SaveMe inserts or updates, and DeleteMe removes the
' row. The parent link is held either as an object reference or as a bare id, and saving passes
' both to IsNullIDDB. The fill method lets a caller step one shared reader through all counts of a
' parent, one row per call.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Denomination,Count", "Demonination")>
Public Class SelviFenCashCount
    Inherits ObjectBase
    Implements IChild

    ''' <summary>
    ''' Only the Parent constructor sets the reference, and only FetchMe sets the id, so either can
    ''' be the sole parent link.
    ''' </summary>
    Private mParent As SelviFen
    Private mParentID As Integer
    Private mCount As Integer
    Private mDenomination As Decimal
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Parent is declared as ObjectBase but stored as SelviFen, so passing any other kind of
    ''' object fails at run time with a cast error.
    ''' </summary>
    Public Sub New(Parent As ObjectBase)
        Me.mParent = Parent
        MyBase.Init()
    End Sub

    <ALTALIOAttribute(translate:=100, Text:="Antall")>
    Public Property Count As Integer
        Get
            Return mCount
        End Get
        Set(value As Integer)
            If ChangeProperty(mCount, value) Then
                OnPropertyChange("Count")
            End If
        End Set
    End Property

    <ALTALIOAttribute(translate:=70, Text:="Valør", Format:="n")>
    Public Property Denomination As Decimal
        Get
            Return mDenomination
        End Get
        Set(value As Decimal)
            If ChangeProperty(mDenomination, value) Then
                OnPropertyChange("Denomination")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the amounts are reset. The parent reference and parent id keep their values.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCount = 0
        mDenomination = Nothing
    End Sub

    ''' <summary>
    ''' Opens the shared connection if it is closed, and the Finally block closes it again whether
    ''' or not the delete succeeds.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("SelviFenCashCountID", mID)
        cmd.CommandText = "Delete from SelviFenCashCounts where SelviFenCashCountID=@SelviFenCashCountID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException naming
            ' this denomination and the table that still refers to the row, and any other SQL
            ' error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Denomination, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader given, it builds a SELECT, appends Filter as raw WHERE text and opens a
    ''' reader that closes the connection with it. Each call reads one row, and null columns become
    ''' 0. CloseReader False leaves the reader open for the next call. When no row is left, the
    ''' reader is always closed and False is returned.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select SelviFenCashCountID, SelviFenID, Denomination, [Count] from SelviFenCashCounts"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            ' State 0 is ConnectionState.Closed.
            If SqlCon.State = 0 Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mParentID = IsNull(SqlReader(1), 0)
            mDenomination = IsNull(SqlReader(2), 0)
            mCount = IsNull(SqlReader(3), 0)
            If CloseReader Then SqlReader.Close()

            ' The fresh load is marked Found and unchanged, and a single notification with an
            ' empty name is raised in place of one per property.
            SetObjectState(IObjectBase.ObjectStateEnum.Found)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "SelviFenCashCountID"
    End Sub

    ''' <summary>
    ''' Throws a WarningException carrying mError when IsValid is false; otherwise an id of 0 means
    ''' the row is new.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
            cmd.Parameters.AddWithValue("Denomination", mDenomination)
            cmd.Parameters.AddWithValue("Count", mCount)

            If SqlCon.State = 0 Then SqlCon.Open()
            If mID = 0 Then
                cmd.CommandText = "Insert into SelviFenCashCounts (SelviFenID, Denomination, Count) output inserted.SelviFenCashCountID values (@SelviFenID, @Denomination, @Count)"
                ' The OUTPUT clause makes ExecuteScalar return the new identity. Raising
                ' OnIdChanged lets listeners learn the id.
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("SelviFenCashCountID", mID)
                cmd.CommandText = "Update SelviFenCashCounts set SelviFenID=@SelviFenID, Denomination=@Denomination, [Count]=@Count where SelviFenCashCountID=@SelviFenCashCountID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Myntantallet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' Needs a parent and shares its reader by reference. For a parent with ID 12, the first call
    ''' with Nothing opens a reader on "SelviFenID=12". Later calls return True for each further
    ''' row, and the final call returns False and closes the reader.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As IObjectBase) As Boolean
        If Parent Is Nothing Then Throw New Exception("Oppgjør ikke angitt")
        Return FetchMe(Reader, "SelviFenID=" & Parent.ID, False)
    End Function

    ''' <summary>
    ''' Either a parent reference or a non-zero parent id makes the count valid. Without one, mError
    ''' holds the message that SaveMe throws.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mParent Is Nothing AndAlso mParentID = 0 Then
            mError &= "Må tilhøre et oppgjør"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

End Class
