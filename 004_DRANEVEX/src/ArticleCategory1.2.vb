' Keeps one row of the ArticleCategories1 table, which holds only a name, as a business object
' built on ObjectBase with fetch, save, delete, init and clear hooks. InitMe and ClearMe both end
' in ValidateMe, so a new or cleared category stays invalid until it gets a name. Each save that
' passes validation raises the class-wide SharedSaved event. CompareTo orders categories by name
' for sorting.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClassAttribute("Name", "Name", "Varekategori1", "Varekategorier1")>
Public Class ArticleCategory1
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    ''' <summary>
    ''' Declared Shared, so one handler attached to the class hears saves from every instance; the
    ''' sender is the category that was saved.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region "Public Interface"

#Region "Properties"

    <DRANEVEXAttribute(PropertyType.Visible, "", 100, "Varekat.1", 30, "Varekat. 1")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property
    Private mName As String

#End Region

#Region "Create/Delete/Save"
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ID As Integer)
        MyBase.New()
        If ID = 0 OrElse (Not FetchMe(Nothing, "ArticleCategory1ID=" & ID, True)) Then
            Init()
        End If
    End Sub

    Public Sub New(Name As String)
        MyBase.New()
        Init()
        Me.Name = Name
    End Sub

#End Region

#End Region

#Region "Internals"

#Region "Database Subs"
    ''' <summary>
    ''' Uses the same delete pattern: a foreign key conflict (error 547) becomes a WarningException
    ''' naming the category and the referencing table, other SQL errors are rethrown, and the
    ''' connection always closes.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        Dim SqlComm As SqlCommand = SqlCon.CreateCommand
        SqlComm.Parameters.AddWithValue("ArticleCategory1ID", mID)
        SqlComm.CommandText = "Delete from ArticleCategories1 where ArticleCategory1ID=@ArticleCategory1ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlComm.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads ID and then Name. With no reader it queries the table itself, filtered when Filter is
    ''' not empty; with CloseReader set to False a caller can keep reading rows into further
    ''' instances.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlCommand = SqlCon.CreateCommand
            SqlComm.CommandText = "Select ArticleCategory1ID, Name from ArticleCategories1"
            If Filter <> "" Then SqlComm.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            Dim IdChanged As Boolean
            ' OnIdChanged is raised only when the ID really differs, so fetching the same row
            ' again does not announce a new identity.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = IsNull(SqlReader.Item(1), String.Empty)

            If CloseReader Then SqlReader.Close()

            SetObjectState(ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()

            If IdChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlComm As SqlCommand = SqlCon.CreateCommand
            ' Fixes the Name parameter length at 50.
            SqlComm.Parameters.AddWithValue("Name", mName).Size = 50
            If mID = 0 Then
                SqlComm.CommandText = "Insert into ArticleCategories1 (Name) output inserted.ArticleCategory1ID Values (@Name)"
                ' The new identity from OUTPUT inserted.ArticleCategory1ID becomes mID, which
                ' turns later saves into updates.
                ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlComm.Parameters.AddWithValue("ArticleCategory1ID", mID)
                SqlComm.CommandText = "Update ArticleCategories1 set Name=@Name where ArticleCategory1ID=@ArticleCategory1ID"
                SqlComm.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' An invalid category throws before any SQL runs, with the validation text appended,
            ' and SharedSaved is not raised.
            Throw New WarningException("varekategorien er ikke gyldig" & vbCrLf & mError)
        End If
        ' Reached after either an insert or an update. An exception thrown by a handler is caught
        ' and discarded, so it does not fail the save.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Validator Subs"
    ''' <summary>
    ''' Rebuilds the single error message from scratch on each call and sets validity from it.
    ''' Unlike the AcObject validator, it raises no Error notification.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleCategory1ID"
        mName = String.Empty
        ' Validating here makes a new, empty category invalid at once: New() leaves IsValid False
        ' with the blank-name message.
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ValidateMe()
    End Sub

#Region "IDataErrorInfo Implementation"
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Private mError As String

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Orders by name with String.CompareTo. The argument must be an ArticleCategory1, because
    ''' DirectCast throws InvalidCastException for any other type.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return mName.CompareTo(DirectCast(obj, ArticleCategory1).mName)
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return mName
    End Function
    ''' <summary>
    ''' When a linked object's ID changes, this object is marked changed and dirty so that it is
    ''' saved again.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(sender As Object, e As Global.PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Dirty)
    End Sub
#End Region
End Class
