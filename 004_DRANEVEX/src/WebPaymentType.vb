' Maps one row of the WebPaymentTypes table, holding a name and an account number, to an editable
' object. FetchMe fills the fields from a data reader, SaveMe inserts or updates the row, and
' DeleteMe removes it. ValidateMe runs after loading and whenever the name changes, and it sets
' the validity flag that SaveMe checks before it writes anything. Its message is exposed through
' IDataErrorInfo.Error.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient

<ALTALIOClass("ID,Name,Account", "Name", "Webbetalingstype", "Webbetalingstyper")>
Public Class WebPaymentType
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo


#Region "Private Variables"

    Private mName As String
    Private mAccount As Integer

    ''' <summary>
    ''' Holds the message from the last ValidateMe run. It is empty when the object is valid.
    ''' </summary>
    Private mError As String

#End Region

#Region "Initialization"

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves the object in the same empty state as the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "WebPaymentTypeID=" & ID, True) Then
            Init()
        End If
    End Sub

#End Region

#Region "Items by Code"

    <ALTALIO(PropertyType.Normal, "", 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Validation runs only when ChangeProperty reports an actual change. Setting the name
            ' to the same value therefore neither revalidates nor raises a notification.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIO(PropertyType.Normal, "", 70, "Konto")>
    Public Property Account() As Integer
        Get
            Return mAccount
        End Get
        Set(ByVal value As Integer)
            ' The account is not validated, so 0 is accepted and saved as is.
            If ChangeProperty(mAccount, value) Then
                OnPropertyChange("Account")
            End If
        End Set
    End Property


#End Region

#Region "Object over-rides"

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mAccount = 0
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("WebPaymentTypeId", mID)
        Cmd.CommandText = "Delete from WebPaymentTypes where WebPaymentTypeId=@WebPaymentTypeId"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException When ex.Number = 547
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Either runs its own select, with Filter added as a where clause, or reads the next row from
    ''' a reader the caller passes in. It returns False and closes the reader when there is no row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select WebPaymentTypeId, Name, Account from WebPaymentTypes"
            If Filter <> "" Then
                Cmd.CommandText += " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the shared connection to the reader, so closing the reader also
            ' closes the connection.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            ' A null account column becomes 0.
            mAccount = IsNull(SqlReader(2), 0)
            If CloseReader Then
                SqlReader.Close()
            End If
            ' The state is reset to Normal and unchanged before the notifications are raised, so
            ' listeners see a freshly loaded, clean object.
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' mSqlId names the key column, and mName starts as empty, which makes a new object invalid
    ''' until a name is set.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "WebPaymentTypeId"
        mName = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("Account", mAccount)
            ' An ID of 0 means the row is new. The output clause returns the generated key in the
            ' same statement, and ExecuteScalar stores that key as the new ID.
            If mID = 0 Then
                Cmd.CommandText = "Insert into WebPaymentTypes (Name, Account) output inserted.WebPaymentTypeId values (@Name, @Account)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnIdChanged()
                OnPropertyChange("ID")
            Else
                Cmd.Parameters.AddWithValue("WebPaymentTypeId", mID)
                Cmd.CommandText = "Update WebPaymentTypes set Name=@name, Account=@Account where WebPaymentTypeId=@WebPaymentTypeId"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' Nothing is written to the database when validation has failed.
            Throw New WarningException("Det er en feil med med ID " & mID)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The empty name is the only rule checked, so the account never makes the object invalid.
        If mName = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub
#End Region

#Region "ToString"
    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

#Region "IDataErrorInfo Members"

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column lookups always return empty, so errors are reported only at object level through
    ''' Error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

End Class
