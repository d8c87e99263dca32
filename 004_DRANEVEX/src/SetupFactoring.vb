' Keeps the shop's invoice-factoring settings as one object mirrored from the SetupFactoring
' table. Creating an instance blanks every string field and then loads the first row, if the table
' has one. Save writes the fields back, inserting when no row was loaded and updating otherwise.
' The loaded row's id in mId is the only link between loading and saving, so Save relies on a
' prior load by the constructor or Refresh on the same instance.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports PELLANOR

Public Class SetupFactoring

    ''' <summary>
    ''' Zero means no row was read, which makes Save insert instead of update.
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
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property
    Public Property Address() As String
        Get
            Return mAddress
        End Get
        Set(ByVal Value As String)
            mAddress = Value
        End Set
    End Property
    Public Property City() As String
        Get
            Return mCity
        End Get
        Set(ByVal Value As String)
            mCity = Value
        End Set
    End Property
    Public Property InvoiceText() As String
        Get
            Return mInvoiceText
        End Get
        Set(ByVal Value As String)
            mInvoiceText = Value
        End Set
    End Property
    Public Property BankAccount() As String
        Get
            Return mBankAccount
        End Get
        Set(ByVal Value As String)
            mBankAccount = Value
        End Set
    End Property
    Public Property KIDLayout() As String
        Get
            Return mKIDLayout
        End Get
        Set(ByVal value As String)
            ' Any character other than a digit, K or F is rejected with a WarningException and the
            ' old layout is kept: "00000KKF" is accepted and "1234A" is not. An empty string
            ' passes, and Nothing makes Regex.IsMatch throw.
            Dim regex As Regex = New Regex("[^0-9KF]")
            If regex.IsMatch(value) Then
                Throw New WarningException("KID er ikke gyldig (Kun 0-9, K og F er lovlige tegn)")
            End If
            mKIDLayout = value
        End Set
    End Property
    Public Property ClientNo() As String
        Get
            Return mClientNo
        End Get
        Set(ByVal Value As String)
            mClientNo = Value
        End Set
    End Property
    Public Property CustomerNo() As Integer
        Get
            Return mCustomerNo
        End Get
        Set(ByVal Value As Integer)
            mCustomerNo = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal Value As String)
            mEmail = Value
        End Set
    End Property
    Public Property AddInvoiceText() As Boolean
        Get
            Return mAddInvoiceText
        End Get
        Set(ByVal Value As Boolean)
            mAddInvoiceText = Value
        End Set
    End Property
    Public Property FactoringLayout() As FactoringLayoutEnum
        Get
            Return mFactoringLayout
        End Get
        Set(ByVal Value As FactoringLayoutEnum)
            mFactoringLayout = Value
        End Set
    End Property
    Public Sub New()
        ' make sure that no uninitialized
	' property values remain in the object
	InitMe()
	' retrieve the object data
	Refresh()
    End Sub
    Protected Sub InitMe()
        ' Only the string fields need this; CustomerNo, AddInvoiceText and FactoringLayout already
        ' default to 0, False and the enum's zero value.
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
    ''' Returns the fallback Value when the database field is DBNull, and otherwise the field
    ''' unchanged.
    ''' </summary>
    Protected Function IsNull(ByVal Field As Object, ByVal Value As Object) As Object
	If IsDBNull(Field) Then
	    Return Value
	Else
	    Return Field
	End If
    End Function
    Public Sub Refresh()
        ' connect to the server and open the connection
	' the connectionstring comes from the PELLANOR classes
	Dim sqlConnection As SqlConnection = New SqlConnection(Database.CurrentDatabase)
	sqlConnection.Open()
	' create the command and fill it with data from the object
	Dim sqlCommand As SqlCommand = sqlConnection.CreateCommand
	' Columns are read by position, so this select list and the indexes below must stay in the
	' same order.
	sqlCommand.CommandText = "select SetupFactoringID, Name, Address, City, InvoiceText, BankAccount, KIDLayout, ClientNo, CustomerNo, Email, AddInvoiceText, FactoringLayout, Username, Password from SetupFactoring"
	Dim sqlDataReader As SqlDataReader = sqlCommand.ExecuteReader
	' With no rows, the fields keep their blank defaults and mId stays 0. Only the first row is
	' read. Every column must be non-null, since GetString, GetInt32 and GetBoolean throw on
	' DBNull.
	If sqlDataReader.HasRows Then
	    sqlDataReader.Read()
	    mId = CInt(sqlDataReader(0))
	    mName = sqlDataReader.GetString(1)
	    mAddress = sqlDataReader.GetString(2)
	    mCity = sqlDataReader.GetString(3)
	    mInvoiceText = sqlDataReader.GetString(4)
	    mBankAccount = sqlDataReader.GetString(5)
	    ' Values loaded here bypass the KIDLayout setter, so a stored layout is not checked
	    ' against its character rule.
	    mKIDLayout = sqlDataReader.GetString(6)
	    mClientNo = sqlDataReader.GetString(7)
        mCustomerNo = sqlDataReader.GetInt32(8)
	    mEmail = sqlDataReader.GetString(9)
	    mAddInvoiceText = sqlDataReader.GetBoolean(10)
	    mFactoringLayout = CType(sqlDataReader.GetInt32(11), FactoringLayoutEnum)
        ' Username and Password are set through their properties, replacing the empty initial
        ' values given before the constructor body ran.
        Username = sqlDataReader.GetString(12)
        Password = sqlDataReader.GetString(13)
    End If
	sqlDataReader.Close()
	sqlConnection.Close()
    End Sub
    Public Sub Save()
         ' connect to the server and open the connection
	    ' the connectionstring comes from the PELLANOR classes
	    Dim sqlConnection As SqlConnection = New SqlConnection(Database.CurrentDatabase)
	    sqlConnection.Open()
	    ' create the command and fill it with data from the object
	    Dim sqlCommand As SqlCommand = sqlConnection.CreateCommand
	    ' Parameters are added before the statement is chosen. The insert and the update use the
	    ' same names, so one set serves both.
	    sqlCommand.Parameters.AddWithValue("Name", mName)
	    sqlCommand.Parameters.AddWithValue("Address", mAddress)
	    sqlCommand.Parameters.AddWithValue("City", mCity)
	    sqlCommand.Parameters.AddWithValue("InvoiceText", mInvoiceText)
	    sqlCommand.Parameters.AddWithValue("BankAccount", mBankAccount)
	    sqlCommand.Parameters.AddWithValue("KIDLayout", mKIDLayout)
	    sqlCommand.Parameters.AddWithValue("ClientNo", mClientNo)
	    sqlCommand.Parameters.AddWithValue("CustomerNo", mCustomerNo)
	    sqlCommand.Parameters.AddWithValue("Email", mEmail)
	    sqlCommand.Parameters.AddWithValue("AddInvoiceText", mAddInvoiceText)
	    ' AddWithValue takes the parameter type from the enum's underlying integer type.
	    sqlCommand.Parameters.AddWithValue("FactoringLayout", mFactoringLayout)
        sqlCommand.Parameters.AddWithValue("Username", Username)
        sqlCommand.Parameters.AddWithValue("Password", Password)
        ' The choice rests only on mId as left by the last Refresh.
        If (mId = 0) Then
	    sqlCommand.CommandText = "Insert into SetupFactoring (Name, Address, City, InvoiceText, BankAccount, KIDLayout, ClientNo, CustomerNo, Email, AddInvoiceText, FactoringLayout, Username, Password) values (@Name, @Address, @City, @InvoiceText, @BankAccount, @KIDLayout, @ClientNo, @CustomerNo, @Email, @AddInvoiceText, @FactoringLayout, @Username, @Password)"
	Else
	    sqlCommand.CommandText = "update SetupFactoring set Name=@Name, Address=@Address, City=@City, InvoiceText=@InvoiceText, BankAccount=@BankAccount, KIDLayout=@KIDLayout, ClientNo=@ClientNo, CustomerNo=@CustomerNo, Email=@Email, AddInvoiceText=@AddInvoiceText, FactoringLayout=@FactoringLayout, Username=@Username, Password=@Password"
	End If
        sqlCommand.ExecuteNonQuery()
	sqlConnection.Close()
    End Sub
    ''' <summary>
    ''' These start as empty strings rather than Nothing. Refresh and Save read and write them along
    ''' with the private fields.
    ''' </summary>
    Public Property Username As String = String.Empty
    Public Property Password As String = String.Empty

End Class
