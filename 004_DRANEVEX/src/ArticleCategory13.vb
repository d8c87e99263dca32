' Represents one category row in the ArticleCategories13 table, which it loads, inserts, updates
' and deletes over the SqlCon connection inherited from ObjectBase. ObjectBase drives the
' lifecycle through the overridden InitMe, FetchMe, SaveMe, DeleteMe and ClearMe. Each load, edit
' and reset ends in ValidateMe, which keeps mError and the valid flag matched to the name. Saving
' refuses an invalid object, and a successful save raises the class-wide SharedSaved event.
Imports PELLANOR
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
<ALTALIOClass("Name", "Name", "Varekategori13", "Varekategorier13")> _
Public Class ArticleCategory13
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Private mName As String

    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or an ID with no matching row, falls back to Init, so the caller gets a
        ' blank new object instead of an error.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory13ID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub


    <DRANEVEX(PropertyType.Text, "", 100, "Varekat.13", 42, "Varekat. 13")> _
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Notification and revalidation run only when ChangeProperty returns True.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property


    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand

        SqlCmd = SqlCon.CreateCommand()
        SqlCmd.Parameters.AddWithValue("ArticleCategory13ID", mID)
        SqlCmd.CommandText = "Delete from ArticleCategories13 where ArticleCategory13ID=@ArticleCategory13ID"

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint violation, here raised when another table still
            ' references this category. It becomes a localized warning that names the category and
            ' the referencing table taken from the error text.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))

            End If
            ' Any other SQL error is rethrown unchanged, and the Finally block still closes the
            ' connection.
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim SqlCmd As SqlCommand
        ' A reader passed in by the caller is read from its current row onward. This lets one open
        ' reader fill several objects in turn.
        If SqlReader Is Nothing Then
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ArticleCategory13ID, Name from ArticleCategories13"
            ' The filter is appended as a WHERE clause. An empty filter selects all rows, of which
            ' only the first is read.
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' also closes SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then
            Dim IDChanged As Boolean
            ' OnIdChanged fires only when the row loaded is a different record from the one
            ' already held.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            Else
                IDChanged = False
            End If
            ' A NULL name becomes an empty string, so ValidateMe can read Length and will mark the
            ' object invalid.
            mName = CType(IsNull(SqlReader(1), String.Empty), String)

            ' With CloseReader False, the reader stays open so the caller can read the next row
            ' into another object.
            If CloseReader Then
                SqlReader.Close()
            End If

            ' The state is reset before validating and notifying, so listeners see an unchanged,
            ' normal object. The empty property name then signals that every property may have
            ' changed.
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            ValidateMe()
            If IDChanged Then
                OnIdChanged()
            End If
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            'Return False betyder at objektet ikke findes og derfor ikke kan hentes
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        Dim SqlCmd As SqlCommand
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
            ' An mID of 0 marks an object that has never been saved. The OUTPUT clause returns the
            ' new identity in the same round trip as the insert.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ArticleCategories13 (Name) output inserted.ArticleCategory13ID Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ArticleCategory13ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories13 set Name=@Name where ArticleCategory13ID=@ArticleCategory13ID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()

        Else
            ' An invalid object never reaches the database. The exception carries the validation
            ' text from mError.
            Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
        End If
        ' Exceptions thrown by event handlers are swallowed, so they cannot reach the caller after
        ' the row is already stored.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        ' This is the only rule checked. For example, "" fails, while " " passes because its
        ' Length is 1.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory13ID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ValidateMe()
    End Sub

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are always empty; the whole-object message comes from Error.
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' The comparison is by name only. An argument that is not an ArticleCategory13 makes the
        ' cast throw.
        Return mName.CompareTo(CType(obj, ArticleCategory13).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' A change to a linked property's ID marks this object as changed, so that it will be
        ' saved again.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

End Class
