' Represents one row of ValidCustomerArticleGroup2s, pairing a customer ID with an article group 2
' ID, and maps it to SQL Server through the ObjectBase hooks. FetchMe loads a row into the fields,
' SaveMe inserts or updates depending on whether an ID is known, and DeleteMe removes the row by
' ID. Property setters, ClearMe, InitMe and FetchMe re-run ValidateMe, which feeds both SetIsValid
' and the IDataErrorInfo Error text. SaveMe refuses to write while that state is invalid.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID", "ID")>
Public Class ValidCustomerArticleGroup2
    Inherits ObjectBase

    Implements IDataErrorInfo

    Private mCustomerID As Integer
    Private mArticleGroup2ID As Integer

#Region "Properties"

    <ALTALIOAttribute(PropertyType.String, "", 100, "Kunde ID")>
    Public Property CustomerID() As Integer
        Get
            Return mCustomerID
        End Get
        Set(ByVal value As Integer)
            ' Validation and the change notification run only when ChangeProperty reports a
            ' change, so assigning the same ID again leaves the error text untouched.
            If ChangeProperty(mCustomerID, value) Then
                ValidateMe()
                OnPropertyChange("CustomerID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Varegruppe2 ID")>
    Public Property ArticleGroup2ID() As Integer
        Get
            Return mArticleGroup2ID
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mArticleGroup2ID, value) Then
                ValidateMe()
                OnPropertyChange("ArticleGroup2ID")
            End If
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Standard overrides"

    ''' <summary>
    ''' Both IDs start at 0, which ValidateMe treats as blank, so a new object is invalid until both
    ''' are set.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Nothing on an Integer field is 0, the same value ValidateMe reports as missing, so a
        ' cleared object cannot be saved until both IDs are assigned again.
        mCustomerID = Nothing
        mArticleGroup2ID = Nothing
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlCommand
        cmd = SqlCon.CreateCommand()
        cmd.Parameters.AddWithValue("ValidCustomerArticleGroup2ID", mID)
        cmd.CommandText = "Delete from ValidCustomerArticleGroup2s where ValidCustomerArticleGroup2ID=@ValidCustomerArticleGroup2ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch SqlEx As SqlException
            ' The constraint conflict becomes a WarningException whose message has an empty first
            ' placeholder and, in the second, the referencing table parsed from the server's error
            ' text.
            If SqlEx.Number = 547 Then
                ' SQL Error 547 is foreign key violation. We are trying to delete a record with a foreign key reference
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, Database.GetTableNameFromError(SqlEx.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection is closed whether the delete succeeded or threw.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Either opens its own reader over the rows matching Filter, or continues a reader the caller
    ''' passed in; ByRef hands a newly opened reader back so the caller can pass it again to load
    ''' the next row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand
            cmd = SqlCon.CreateCommand()
            cmd.CommandText = "Select ValidCustomerArticleGroup2ID, CustomerID, ArticleGroup2ID from ValidCustomerArticleGroup2s"
            ' Filter is raw where-clause text, for example CustomerID=5; an empty filter selects
            ' every row.
            If Filter <> "" Then cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader further
            ' down also closes SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            ' NULL columns come back as 0, which ValidateMe then reports as a blank field.
            mCustomerID = IsNull(SqlReader(1), 0)
            mArticleGroup2ID = IsNull(SqlReader(2), 0)
            ' When CloseReader is False the reader stays open so the next call reads the following
            ' row.
            If CloseReader Then
                SqlReader.Close()
            End If
            ' The loaded values are marked unchanged and fetched before listeners are notified;
            ' the empty property name stands for all properties rather than naming each one.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left the reader is closed regardless of CloseReader, and the object
            ' keeps its previous values.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ValidCustomerArticleGroup2ID"
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim cmd As SqlCommand
            cmd = SqlCon.CreateCommand()
            cmd.Parameters.AddWithValue("CustomerID", mCustomerID)
            cmd.Parameters.AddWithValue("ArticleGroup2ID", mArticleGroup2ID)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' An mID of 0 means the row was never saved, so it is inserted; any other value
            ' updates the row with that ID.
            If mID = 0 Then
                cmd.CommandText = "Insert into ValidCustomerArticleGroup2s (CustomerID, ArticleGroup2ID) values (@CustomerID, @ArticleGroup2ID)"
                cmd.ExecuteNonQuery()
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ValidCustomerArticleGroup2ID", mID)
                cmd.CommandText = "Update ValidCustomerArticleGroup2s set CustomerID=@CustomerID, ArticleGroup2ID=@ArticleGroup2ID where ValidCustomerArticleGroup2ID=@ValidCustomerArticleGroup2ID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()

        Else
            ' An invalid object is never written; the warning lists the ValidateMe messages after
            ' a Norwegian header line.
            Throw New ComponentModel.WarningException("Gyldig varegruppe er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

#End Region

#Region "Standard functions"

    Private mError As String

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Private Sub ValidateMe()
        mError = String.Empty
        ' An Integer compared with Nothing is compared with 0, so a customer ID of 0 counts as
        ' missing.
        If mCustomerID = Nothing Then
            mError = "Kundenr kan ikke være blankt"
        End If
        If mArticleGroup2ID = Nothing Then
            mError &= "Varegruppe2 kan ikke være blank"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; every message goes through Error.
            Return String.Empty
        End Get
    End Property

#End Region

#End Region

End Class
