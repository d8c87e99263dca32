' Holds a named web payment type with an account number and stores it in the WebPaymentTypes
' table. The ID constructor loads one row through FetchMe and falls back to an empty object when
' the ID is 0 or no row matches. Name is the only checked field: ValidateMe records a message when
' it is blank, SaveMe refuses to write while the object is invalid, and the message is exposed
' through IDataErrorInfo.Error.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name,Account", "Name", "Webbetalingstype", "Webbetalingstyper")>
Public Class WebPaymentType
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mName As String
    Private mAccount As Int32

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Int32)
        ' ID 0 skips the query. A missing row falls through to Init, the same as the parameterless
        ' constructor.
        If ID = 0 OrElse Not FetchMe(DirectCast(Nothing, SqlClient.SqlDataReader), "WebPaymentTypeID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set
            ' Validity is recomputed only when the name actually changes. Account has no rule and
            ' skips validation.
            If MyBase.ChangeProperty(mName, Value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Konto")>
    Public Property Account() As Int32
        Get
            Return mAccount
        End Get
        Set
            If ChangeProperty(mAccount, Value) Then
                OnPropertyChange("Account")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ' Assigning Nothing to an Int32 sets it to 0.
        mAccount = Nothing
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim DelCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        DelCmd.Parameters.AddWithValue("WebPaymentTypeId", mID)
        DelCmd.CommandText = "Delete from WebPaymentTypes where WebPaymentTypeId=@WebPaymentTypeId"
        Try
            DelCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' A constraint conflict (error 547) becomes a warning naming the referencing table.
            ' The connection closes in Finally either way.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim FetchCmd As SqlClient.SqlCommand
        If SqlReader Is Nothing Then
            FetchCmd = SqlCon.CreateCommand
            FetchCmd.CommandText = "Select WebPaymentTypeId, Name, Account from WebPaymentTypes"
            If Filter <> "" Then
                FetchCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = FetchCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            ' The name is read directly with GetString, while Account goes through IsNull with a
            ' fallback of 0.
            mName = SqlReader.GetString(1)
            mAccount = IsNull(SqlReader.Item(2), 0)
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.AllreadyExits)
            SetIsChanged(False)
            ' Validity and the ID-changed notification are refreshed after loading, so listeners
            ' see the loaded row.
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "WebPaymentTypeId"
        mName = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SaveCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SaveCmd.Parameters.AddWithValue("Name", mName)
            SaveCmd.Parameters.AddWithValue("Account", mAccount)
            If mID = 0 Then
                SaveCmd.CommandText = "Insert into WebPaymentTypes (Name, Account) output inserted.WebPaymentTypeId values (@Name, @Account)"
                ' The OUTPUT clause returns the new identity, which ExecuteScalar reads and stores
                ' as the ID.
                ChangeProperty(mID, Convert.ToInt32(SaveCmd.ExecuteScalar))
                OnIdChanged()
                OnPropertyChange("ID")
            Else
                SaveCmd.Parameters.AddWithValue("WebPaymentTypeId", mID)
                SaveCmd.CommandText = "Update WebPaymentTypes set Name=@name, Account=@Account where WebPaymentTypeId=@WebPaymentTypeId"
                SaveCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' The message carries only the ID. The reason for the failure is in Error.
            Throw New WarningException("Det er en feil med med ID " & mID)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        If mName = String.Empty Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return mName
    End Function

#Region "Implements IDataErrorInfo"
    Private mError As String

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty. The blank-name message is reported only through Error,
    ''' for the whole object.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

End Class
