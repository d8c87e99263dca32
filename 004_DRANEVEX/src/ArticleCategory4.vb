' Maps one row of the ArticleCategories4 table, with key ArticleCategory4ID and column Name, to an
' editable object built on ObjectBase. The constructors either start a blank record or load one by
' ID through FetchMe. The Name setter and every load or reset rerun ValidateMe, which keeps mError
' and the base IsValid flag in step. SaveMe inserts when mID is 0 and updates otherwise, then
' raises SharedSaved, while DeleteMe removes the row. The database methods open SQLCon only when
' it is closed.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("Name", "Name", "Varekategori4", "Varekategorier4")> Public Class ArticleCategory4
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or one with no matching row, falls back to MyBase.Init so the object starts
        ' as a blank record; a found row is loaded by FetchMe, which closes the reader and, with
        ' it, the connection.
        If ID = 0 OrElse Not FetchMe(CType(Nothing, SqlClient.SqlDataReader), "ArticleCategory4ID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Assigned through the property rather than the field, so the setter's change notice and
        ' validation run.
        Me.Name = Name
    End Sub

#End Region

#Region " Properties "
    Private mName As String
    <DRANEVEXAttribute(PropertyType.Normal, "", 100, "Varekat.4", 33, "Varekat. 4")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' The notice and revalidation happen only when ChangeProperty returns True.
            If ChangeProperty(mName, value) Then
                Me.OnPropertyChange("Name")
                Me.ValidateMe()
            End If
        End Set
    End Property

#End Region

#Region " Public Methods "


#End Region

    Protected Overrides Sub DeleteMe()

        Dim cmd As SqlClient.SqlCommand = MyBase.SQLCon.CreateCommand
        cmd.Parameters.AddWithValue("ArticleCategory4ID", mID)
        cmd.CommandText = "Delete from ArticleCategories4 where ArticleCategory4ID=@ArticleCategory4ID"
        If MyBase.SQLCon.State = ConnectionState.Closed Then MyBase.SQLCon.Open()
        Try
            cmd.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            ' Server error 547 is rewrapped as a WarningException whose text names this category
            ' and the table taken from the server message; any other SqlException is rethrown
            ' unchanged, and Finally closes the connection on both paths.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw

        Finally
            MyBase.SQLCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' With SqlReader Nothing it runs its own query, appending Filter verbatim as the WHERE
    ''' condition; a caller may instead pass an open reader and, with CloseReader False, keep it to
    ''' read further rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = MyBase.SQLCon.CreateCommand
            cmd.CommandText = "Select ArticleCategory4ID, Name from ArticleCategories4"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SQLCon.State = ConnectionState.Closed Then MyBase.SQLCon.Open()

            ' CommandBehavior.CloseConnection makes closing the reader also close SQLCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        Dim IDChanged As Boolean

        If SqlReader.Read Then
            ' Columns are read by position, so the select order ID, Name must stay; IDChanged is
            ' set only when the ID differs, e.g. loading row 7 into a blank object whose mID is 0.
            If mID <> SqlReader.GetInt32(0) Then mID = SqlReader.GetInt32(0) : IDChanged = True
            ' A database null becomes an empty name, which ValidateMe then marks invalid.
            mName = CStr(ObjectBase.IsNull(SqlReader.Item(1), String.Empty))
            If CloseReader Then SqlReader.Close()

            ' State is reset before validation and notices so a fresh load does not count as an
            ' edit; the empty property name passed below by the usual binding convention means all
            ' properties.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.DataUnchanged)
            MyBase.SetIsChanged(False)
            ValidateMe()
            If IDChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row: the reader is closed even if the caller asked to keep it, and False lets the
            ' ID constructor fall back to a blank record.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub SaveMe()

        If IsValid Then
            If MyBase.SQLCon.State = ConnectionState.Closed Then MyBase.SQLCon.Open()
            Dim cmd As SqlClient.SqlCommand = MyBase.SQLCon.CreateCommand
            ' Size 50 caps the text sent for this parameter at 50 characters.
            cmd.Parameters.AddWithValue("Name", mName).Size = 50
            If mID = 0 Then
                ' OUTPUT inserted.ArticleCategory4ID returns the new identity as the scalar, which
                ' becomes mID, so the next save of this object takes the update branch.
                cmd.CommandText = "Insert into ArticleCategories4 (Name) output inserted.ArticleCategory4ID Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))

                OnPropertyChange("ID")
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ArticleCategory4ID", mID)
                cmd.CommandText = "Update ArticleCategories4 set Name=@Name where ArticleCategory4ID=@ArticleCategory4ID"
                cmd.ExecuteNonQuery()
            End If
            MyBase.SQLCon.Close()

        Else
            ' An invalid object is never written; the message is a fixed heading, a line break and
            ' mError, and the throw also skips the event below.
            Throw New WarningException("varekategorien er ikke gyldig" & Chr(13) & Chr(10) & mError)

        End If

        ' SharedSaved is shared, so listeners hear saves of every instance, with the instance as
        ' sender; handler exceptions are swallowed so a failing listener cannot turn a completed
        ' save into an error.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds mError from scratch; the only rule is a non-empty name, and IsValid is True exactly
    ''' when mError stays empty.
    ''' </summary>
    Protected Sub ValidateMe()

        mError = String.Empty

        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If


        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If

    End Sub

    Protected Overrides Sub InitMe()
        ' Key column name kept in the base field mSqlID.
        mSqlID = "ArticleCategory4ID"

        mName = String.Empty

        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Resets only the name; mID stays as it was.
        mName = String.Empty
        ValidateMe()
    End Sub


#Region " IDataErrorInfo "

    Private mError As String
    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so no per-field error is shown and the message
    ''' lives only in Error.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Orders by Name with String.CompareTo; obj must be an ArticleCategory4, since the cast
        ' throws for any other type.
        Return mName.CompareTo(CType(obj, ArticleCategory4).mName)
    End Function

#End Region
    Public Overrides Function ToString() As String
        ' Text display of the object is its name.
        Return mName
    End Function

    ''' <summary>
    ''' Marks the object edited, with state DataChanged, when a linked object's ID changes.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(IObjectBase.ObjectStateEnum.DataChanged)
    End Sub

End Class
