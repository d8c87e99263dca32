' Loads and stores factoring settings kept in the SetupFactoring table, which is treated as
' holding one row. The constructor first sets every string field to empty and then calls Refresh,
' so an empty table leaves empty strings and a zero id instead of Nothing. Refresh copies the
' first row into the fields and remembers its id, and Save writes the fields back, inserting when
' no id was read and updating otherwise. The properties pass values straight through, except
' KIDLayout, which rejects characters on assignment.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class SetupFactoring

    ''' <summary>
    ''' Zero means no row has been read; Save uses this to choose between insert and update.
    ''' </summary>
    Private mId As Integer
    Private mName As String
    Private mAddress As String
    Private mCity As String
    Private mInvoiceText As String
    Private mBankAccount As String
    Private mKIDLayout As String
    Private mClientNo As String
    Private mCustomerNo As Integer
    Private mEmail As String
    Private mAddInvoiceText As Boolean
    Private mFactoringLayout As FactoringLayoutEnum
    Public Sub New()
        InitMe()
        Refresh()
    End Sub
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property
    Public Property Address As String
        Get
            Return mAddress
        End Get
        Set(value As String)
            mAddress = value
        End Set
    End Property
    Public Property City As String
        Get
            Return mCity
        End Get
        Set(value As String)
            mCity = value
        End Set
    End Property
    Public Property InvoiceText As String
        Get
            Return mInvoiceText
        End Get
        Set(value As String)
            mInvoiceText = value
        End Set
    End Property
    Public Property BankAccount As String
        Get
            Return mBankAccount
        End Get
        Set(value As String)
            mBankAccount = value
        End Set
    End Property
    Public Property KIDLayout As String
        Get
            Return mKIDLayout
        End Get
        Set(value As String)
            ' The pattern matches any character that is not a digit, K or F, so "1234KF" is
            ' accepted, "12-34" throws, and an empty string passes; when it throws, the stored
            ' value stays unchanged.
            Dim irgxKID As New Regex("[^0-9KF]")
            If irgxKID.IsMatch(value) Then
                Throw New WarningException("KID er ikke gyldig (Kun 0-9, K og F er lovlige tegn)")
            End If
            mKIDLayout = value
        End Set
    End Property
    Public Property ClientNo As String
        Get
            Return mClientNo
        End Get
        Set(value As String)
            mClientNo = value
        End Set
    End Property
    Public Property CustomerNo As Integer
        Get
            Return mCustomerNo
        End Get
        Set(value As Integer)
            mCustomerNo = value
        End Set
    End Property
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set(value As String)
            mEmail = value
        End Set
    End Property
    Public Property AddInvoiceText As Boolean
        Get
            Return mAddInvoiceText
        End Get
        Set(value As Boolean)
            mAddInvoiceText = value
        End Set
    End Property
    Public Property FactoringLayout As FactoringLayoutEnum
        Get
            Return mFactoringLayout
        End Get
        Set(value As FactoringLayoutEnum)
            mFactoringLayout = value
        End Set
    End Property
    ''' <summary>
    ''' Only the string fields are reset; the integer, Boolean and enum fields keep their default
    ''' zero or False values.
    ''' </summary>
    Protected Sub InitMe()
        mName = String.Empty
        mAddress = String.Empty
        mCity = String.Empty
        mInvoiceText = String.Empty
        mBankAccount = String.Empty
        mKIDLayout = String.Empty
        mClientNo = String.Empty
        mEmail = String.Empty
    End Sub
    ''' <summary>
    ''' Returns Value when Field is DBNull.Value and Field otherwise, giving a fallback for nullable
    ''' columns.
    ''' </summary>
    Protected Function IsNull(Field As Object, Value As Object) As Object
        If IsDBNull(Field) Then Return Value Else Return Field
    End Function
    Public Sub Refresh()
        Dim sqlConn As New SqlConnection(Database.CurrentDatabase)
        sqlConn.Open()
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        sqlComm.CommandText = "select SetupFactoringID, Name, Address, City, InvoiceText, BankAccount, KIDLayout, ClientNo, CustomerNo, Email, AddInvoiceText, FactoringLayout, Username, Password from SetupFactoring"
        Dim sqlData As SqlDataReader = sqlComm.ExecuteReader
        ' Only the first row is read; with no rows, every field keeps its current value.
        If sqlData.HasRows Then
            sqlData.Read()
            mId = CInt(sqlData.Item(0))
            ' GetString, GetInt32 and GetBoolean throw on a NULL column, so every selected column
            ' must hold a value.
            mName = sqlData.GetString(1)
            mAddress = sqlData.GetString(2)
            mCity = sqlData.GetString(3)
            mInvoiceText = sqlData.GetString(4)
            mBankAccount = sqlData.GetString(5)
            mKIDLayout = sqlData.GetString(6)
            mClientNo = sqlData.GetString(7)
            mCustomerNo = sqlData.GetInt32(8)
            mEmail = sqlData.GetString(9)
            mAddInvoiceText = sqlData.GetBoolean(10)
            ' The integer column is converted implicitly to FactoringLayoutEnum, with no check
            ' that it matches a defined member.
            mFactoringLayout = sqlData.GetInt32(11)
            Username = sqlData.GetString(12)
            Password = sqlData.GetString(13)
        End If
        sqlData.Close()
        sqlConn.Close()
    End Sub
    ''' <summary>
    ''' These initializers run before the constructor body, so the Refresh call in New overwrites
    ''' them whenever a row exists.
    ''' </summary>
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty

    Public Sub Save()
        Dim sqlConn As New SqlConnection(Database.CurrentDatabase)
        sqlConn.Open()
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand()
        ' All thirteen parameters are bound before the command text is chosen, because the insert
        ' and the update use the same set.
        sqlComm.Parameters.AddWithValue("Name", mName)
        sqlComm.Parameters.AddWithValue("Address", mAddress)
        sqlComm.Parameters.AddWithValue("City", mCity)
        sqlComm.Parameters.AddWithValue("InvoiceText", mInvoiceText)
        sqlComm.Parameters.AddWithValue("BankAccount", mBankAccount)
        sqlComm.Parameters.AddWithValue("KIDLayout", mKIDLayout)
        sqlComm.Parameters.AddWithValue("ClientNo", mClientNo)
        sqlComm.Parameters.AddWithValue("CustomerNo", mCustomerNo)
        sqlComm.Parameters.AddWithValue("Email", mEmail)
        sqlComm.Parameters.AddWithValue("AddInvoiceText", mAddInvoiceText)
        sqlComm.Parameters.AddWithValue("FactoringLayout", mFactoringLayout)
        sqlComm.Parameters.AddWithValue("Username", Username)
        sqlComm.Parameters.AddWithValue("Password", Password)

        ' mId is not updated after the insert, so another Save on this instance takes the insert
        ' branch again unless Refresh runs in between.
        If mId = 0 Then
            sqlComm.CommandText = "Insert into SetupFactoring (Name, Address, City, InvoiceText, BankAccount, KIDLayout, ClientNo, CustomerNo, Email, AddInvoiceText, FactoringLayout, Username, Password) values (@Name, @Address, @City, @InvoiceText, @BankAccount, @KIDLayout, @ClientNo, @CustomerNo, @Email, @AddInvoiceText, @FactoringLayout, @Username, @Password)"
        Else
            ' The update has no WHERE clause, so it rewrites every row in the table with these
            ' values.
            sqlComm.CommandText = "update SetupFactoring set Name=@Name, Address=@Address, City=@City, InvoiceText=@InvoiceText, BankAccount=@BankAccount, KIDLayout=@KIDLayout, ClientNo=@ClientNo, CustomerNo=@CustomerNo, Email=@Email, AddInvoiceText=@AddInvoiceText, FactoringLayout=@FactoringLayout, Username=@Username, Password=@Password"
        End If
        sqlComm.ExecuteNonQuery()

        sqlConn.Close()
    End Sub

End Class
