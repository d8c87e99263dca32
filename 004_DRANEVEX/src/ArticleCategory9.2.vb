Option Strict Off
Imports System.ComponentModel
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("Name", "Name", "Varekategori9", "Varekategorier9")> _
Public Class ArticleCategory9
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo, IComparable


    ''' <summary>
    ''' Shared means handlers hear saves from all ArticleCategory9 instances at once; Shadows hides
    ''' a base member of the same name.
    ''' </summary>
    Public Shared Shadows Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)


    Private mName As String
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        'ID struktur i database
        'Surrogate key (Auto nummer)
        If ID <> 0 Then
            ' When the row exists, the fetch replaces initialization and Init is skipped. New(3)
            ' with row 3 missing makes FetchMe return False, so Init then produces a blank,
            ' unsaved object.
            If Me.FetchMe(Nothing, "ArticleCategory9ID=" & ID, True) Then
                Exit Sub
            End If
        End If
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

    <DRANEVEXAttribute(PELLANOR.PropertyType.Normal, "", 100, "Varekat.9", 38, "Varekat. 9")> _
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal Value As String)
            ' Only an actual change raises PropertyChange and revalidates; assigning the current
            ' name again does nothing.
            If MyBase.ChangeProperty(mName, Value) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property



    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand

        SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ArticleCategory9ID", mID)
        SqlCmd.CommandText = "Delete from ArticleCategories9 where ArticleCategory9ID=@ArticleCategory9ID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server raises error 547 on a constraint conflict, as when other rows still
            ' reference this category. It is turned into a readable WarningException; all other
            ' SQL errors propagate unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim SqlCmd As SqlCommand
        Dim IdChanged As Boolean

        ' Without a reader, it builds its own query with an optional Filter and reads the first
        ' row. A caller-supplied reader is simply advanced one row.
        If SqlReader Is Nothing Then
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ArticleCategory9ID, Name from ArticleCategories9"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            ' With CloseReader False, the reader stays open so the caller can fetch further rows
            ' into other objects.
            If CloseReader Then
                SqlReader.Close()
            End If
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.StateClean)
            MyBase.SetIsChanged(False)
            ValidateMe()
            If IdChanged Then
                MyBase.OnIdChanged()
            End If
            MyBase.OnPropertyChange("")
            Return True
        Else
            ' No row is left: the reader is closed, and with CloseConnection this also closes
            ' SqlCon, so the object keeps its previous state.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        Dim SqlCmd As SqlCommand

        If Me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlCmd = SqlCon.CreateCommand
            ' Setting Size to 50 fixes the parameter length, and SqlParameter truncates longer
            ' names to 50 characters when sending them.
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ArticleCategories9 (Name) output inserted.ArticleCategory9ID Values (@Name)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                MyBase.OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ArticleCategory9ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories9 set Name=@Name where ArticleCategory9ID=@ArticleCategory9ID"
                ' An existing row is updated by its key; if no row has that key, nothing is
                ' changed and no error is raised.
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If
        Try
            ' Handler exceptions are swallowed, so a subscriber failure cannot surface from an
            ' already completed save.
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub


    Protected Sub ValidateMe()
        mError = String.Empty

        ' A name of length zero is the only failure case: "" yields the message and an invalid
        ' object, while "A" is valid.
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
        ' Stores the key column name and resets the name to empty; the following validation leaves
        ' a new object invalid.
        mSqlId = "ArticleCategory9ID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ValidateMe()
    End Sub
    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            [Error] = mError
        End Get
    End Property

    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Every column reports no error, so per-field validation shows nothing and only Error
            ' holds the message.
            Item = String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return mName.CompareTo(CType(obj, ArticleCategory9).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' Reacts to an ID change from a linked object by marking this one changed and dirty.
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.StateDirty)
    End Sub


End Class
