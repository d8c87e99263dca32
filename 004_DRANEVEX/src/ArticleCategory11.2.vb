#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

#End Region

<ALTALIOClass("Name", "Name", "Varekategori11", "Varekategorier11")>
Public Class ArticleCategory11
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable


#Region " Members "
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mName As String

    Private mError As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        If ID <> 0 Then
            If FetchMe(Nothing, "ArticleCategory11ID=" & ID, True) = False Then
                ' An unknown ID gives a blank, invalid object instead of an exception.
                MyBase.Init()
            End If
        Else
            MyBase.Init()
        End If
    End Sub


    Public Sub New(ByVal Name As String)
        ' Init runs first so mName is an empty string, not Nothing, before the setter compares and
        ' validates it.
        MyBase.Init()
        Me.Name = Name
    End Sub

#End Region

#Region " Properties "
    <DRANEVEXAttribute(PropertyType.String, "", 100, "Varekat.11", 40, "Varekat. 11")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Validation and the change notice only run when the value actually differs.
            If MyBase.ChangeProperty(mName, Value) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property 'Name

#End Region

#Region " Methods "

    Protected Overrides Sub DeleteMe()
        'Do not call MyBase.DeleteMe or MyBase.BeforeDeleteMe from here

        Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ArticleCategory11ID", mID)
        cmd.CommandText = "Delete from ArticleCategories11 where ArticleCategory11ID=@ArticleCategory11ID"

        If MyBase.SqlCon.State = ConnectionState.Closed Then
            MyBase.SqlCon.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch e As SqlException
            ' SQL Server error 547 is a constraint conflict. Here it means another table still
            ' refers to this category, so it becomes a readable warning that names that table. Any
            ' other SQL error is rethrown unchanged.
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection is closed whether the delete succeeds or fails.
            MyBase.SqlCon.Close()
        End Try
        'Do not call MyBase.DeleteMe or MyBase.BeforeDeleteMe from here
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        'Do not call MyBase.FetchMe or MyBase.BeforeFetchMe from here

        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand
            cmd = MyBase.SqlCon.CreateCommand
            cmd.CommandText = "Select ArticleCategory11ID, Name from ArticleCategories11"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then
                MyBase.SqlCon.Open()
            End If
            ' CommandBehavior.CloseConnection means closing the reader also closes the connection
            ' opened here.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        Dim fIsChanged As Boolean
        ' Only one row is read per call. A caller passing its own reader with CloseReader False
        ' can call again for the next row. When no row is left, the reader is always closed and
        ' the object keeps its current values.
        If SqlReader.Read = True Then
            ' OnIdChanged is raised only when the row holds a different ID from the one the object
            ' already had.
            If mID = SqlReader.GetInt32(0) Then
                'OK
            Else
                mID = SqlReader.GetInt32(0)
                fIsChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            If CloseReader = True Then
                SqlReader.Close()
            End If

            ' The state is reset to clean before validating and notifying, so listeners never see
            ' freshly fetched values as unsaved edits.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            MyBase.SetIsChanged(False)
            ValidateMe()
            If fIsChanged Then
                MyBase.OnIdChanged()
            End If
            MyBase.OnPropertyChange(String.Empty) 'Fetching the object changes all properties
            Return True   'Object Found
        Else
            SqlReader.Close()
            Return False   'No Object Found
        End If

        'Do not call MyBase.FetchMe from here
    End Function

    Protected Overrides Sub SaveMe()  'Called after BeforeSaveMe and only if object is valid
        'Do not call MyBase.SaveMe or MyBase.BeforeSaveMe from here

        If IsValid Then
            Dim cmd As SqlCommand
            If MyBase.SqlCon.State = ConnectionState.Closed Then
                MyBase.SqlCon.Open()
            End If
            cmd = MyBase.SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName).Size = 50
            If mID = 0 Then
                ' A zero ID means the row does not exist yet. The output clause returns the new
                ' identity from the same statement, so no second query is needed.
                cmd.CommandText = "Insert into ArticleCategories11 (Name) output inserted.ArticleCategory11ID Values (@Name)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                MyBase.OnPropertyChange("ID")
                ' Raised only after mID holds the stored key, so listeners see the real ID.
                MyBase.OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ArticleCategory11ID", mID)
                cmd.CommandText = "Update ArticleCategories11 set Name=@Name where ArticleCategory11ID=@ArticleCategory11ID"
                cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If

        ' The row is already written at this point, so an exception from a handler is kept from
        ' making the save look failed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try

        'Do not call MyBase.SaveMe or MyBase.BeforeSaveMe from here
    End Sub

    Protected Sub ValidateMe()
        'Íf you need to validate your object use this method instead of overriding BeforeSave
        '    Do not call MyBase.ValidateMe or MyBase.BeforeValidateMe from here
        'Create ErrorText and set IsValid accordingly (MyBase.SetIsValid)

        mError = String.Empty
        ' Only an empty name fails. A name of three spaces has Length 3 and passes.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If

        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If

        '    Do not call MyBase.ValidateMe or MyBase.BeforeValidateMe from here
    End Sub

    Protected Overrides Sub InitMe()
        'Called from constructor after all members are initiated and before puplic properties gets set
        '    Do not call MyBase.InitMe from here

        mSqlId = "ArticleCategory11ID"
        mName = String.Empty
        ' A new object starts invalid until it is given a name.
        ValidateMe()

        '    Do not call MyBase.InitMe from here
    End Sub

    Protected Overrides Sub ClearMe()
        '    Do not call MyBase.ClearMe from here

        mName = String.Empty
        ValidateMe()

        '    Do not call MyBase.ClearMe from here
    End Sub
#End Region

#Region " IDataErrorInfo "

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; the single message is only available through
            ' Error.
            Return String.Empty
        End Get
    End Property

#End Region

#Region " IComparable "

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' obj must be an ArticleCategory11, or the cast fails. Names are ordered with
        ' culture-sensitive string comparison.
        Return mName.CompareTo(DirectCast(obj, ArticleCategory11).mName)
    End Function

#End Region

#Region " Overrides "

    Public Overrides Function ToString() As String
        Return mName
    End Function

#End Region

#Region " Private "

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        'Do not call base object
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Modified)
    End Sub

#End Region

End Class
