' Represents one row of WebArticleGroup3s and moves it to and from SQL Server. Constructors start
' blank or load a row through FetchMe. Setters record changes, and Name also revalidates. SaveMe
' inserts when the ID is 0 and reads the new key back, otherwise updates; it refuses invalid
' objects and then raises SharedSaved. ValidateMe keeps mError and the validity flag in step for
' the IDataErrorInfo members.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name,SortOrder", "Name", "WEBgruppe3", "WEBgrupper3")> _
Public Class WebArticleGroup3
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo, IComparable

#Region "Shared"
    ''' <summary>
    ''' Shared, so one subscription hears saves from every instance; subscribers stay referenced
    ''' until they remove their handler.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)
#End Region

#Region "Private variables"
    Private mDescription As String
    Private mName As String
    Private mSortOrder As Integer
    Private mError As String
#End Region

#Region "Costructors"
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0 skips the query, and a missing row falls back to Init, so the object starts blank
        ' either way.
        If ID = 0 OrElse FetchMe(Nothing, "WebArticleGroup3ID=" & ID, True) = False Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub
#End Region

    <ALTALIOAttribute(PELLANOR.PropertyType.TString, "", 100, "Webgr.3 navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get

        Set(ByVal Value As String)
            ' Name is the only validated property, so only its setter re-runs ValidateMe.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set

    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.TString, "", 100, "Beskrivelse")>
    Public Property Description() As String
        Get
            Return mDescription
        End Get

        Set(ByVal Value As String)
            If ChangeProperty(mDescription, Value) Then
                OnPropertyChange("Description")
            End If
        End Set

    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.TString, "", 70, "Sorter.")>
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get

        Set(ByVal Value As Integer)
            If ChangeProperty(mSortOrder, Value) Then
                OnPropertyChange("SortOrder")
            End If
        End Set

    End Property



#Region "Database handling"

    Protected Overrides Sub DeleteMe()

        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        Cmd.Parameters.AddWithValue("WebArticleGroup3ID", mID)

        Cmd.CommandText = "Delete from WebArticleGroup3s where WebArticleGroup3ID=@WebArticleGroup3ID"

        If SqlCon.State = Data.ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it becomes a WarningException naming
            ' this group and the table name GetTableNameFromError extracts from the message, while
            ' other SQL errors are rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(
                    String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName,
                        PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim Cmd As SqlClient.SqlCommand

        ' A reader passed in is reused, letting a caller walk several rows with one query;
        ' otherwise a new one is opened with CloseConnection, so closing it also closes SqlCon.
        If SqlReader Is Nothing Then
            Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebArticleGroup3ID, Name, Description, SortOrder from WebArticleGroup3s"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = Data.ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = Cmd.ExecuteReader(Data.CommandBehavior.CloseConnection)

        End If

        If SqlReader.Read = True Then
            Dim EventIdChanged As Boolean = False

            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                EventIdChanged = True
            End If

            mName = IsNull(SqlReader.Item(1), String.Empty)
            mDescription = IsNull(SqlReader.Item(2), String.Empty)
            ' Columns are read by position, so their order must match the select list; a NULL
            ' SortOrder would throw here.
            mSortOrder = SqlReader.GetInt32(3)


            ' With CloseReader False the reader stays open for the caller's next row; when no row
            ' is left, it is closed below regardless.
            If CloseReader Then
                SqlReader.Close()
            End If

            SetObjectState(IObjectBase.ObjectStateEnum.Saved)
            SetIsChanged(False)

            ValidateMe()

            ' OnIdChanged fires only when the loaded key differs from the one held, e.g. going
            ' from 0 to 12 on a first load.
            If EventIdChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub SaveMe()
        If Me.IsValid = True Then
            If SqlCon.State = Data.ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("Description", mDescription)
            Cmd.Parameters.AddWithValue("SortOrder", mSortOrder)

            If mID = 0 Then
                ' OUTPUT inserted returns the new identity from the same statement, so
                ' ExecuteScalar yields the key without a second query.
                Cmd.CommandText = "Insert into WebArticleGroup3s (Name, Description, SortOrder) output inserted.WebArticleGroup3ID Values (@Name, @Description, @SortOrder)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("WebArticleGroup3ID", mID)
                Cmd.CommandText = "Update WebArticleGroup3s set Name=@Name, Description=@Description, " & _
                    "SortOrder=@SortOrder where WebArticleGroup3ID=@WebArticleGroup3ID"
                Cmd.ExecuteNonQuery()
            End If

            SqlCon.Close()
        Else
            ' An invalid object never reaches the database; the warning carries mError, e.g. the
            ' blank-name message.
            Throw New WarningException("WEBgruppen er ikke gyldig" & vbCrLf & mError)
        End If

        ' Only a completed save gets here, since the invalid branch throws; exceptions from
        ' subscribers are swallowed so they cannot fail the save.
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub ValidateMe()
        ' mName must never be Nothing here, since Length would throw; InitMe and ClearMe both
        ' store String.Empty.
        mError = String.Empty
        'Include business logic to validate that all relevant properties contains valid values

        '1. check that the Name-property have a length greater than 0
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

#End Region

    Protected Overrides Sub InitMe()
        ' InitMe leaves mSortOrder alone, whereas ClearMe also resets it to 0.
        mSqlId = "WebArticleGroup3ID"
        mName = String.Empty
        mDescription = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mDescription = String.Empty
        mSortOrder = 0
        ValidateMe()
    End Sub

    Default ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are never reported; IDataErrorInfo consumers see only the
            ' whole-object text from Error.
            Return String.Empty
        End Get
    End Property

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by Name with culture-sensitive String.CompareTo; an argument of another type
        ' throws InvalidCastException, and Nothing throws NullReferenceException.
        Dim M As WebArticleGroup3 = CType(obj, WebArticleGroup3)
        Return mName.CompareTo(M.mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' A linked object's new ID counts as a change to this object, so both the changed flag and
        ' the object state are set.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub
End Class
