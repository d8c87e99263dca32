' Represents one employee row of the Employees table, loaded, saved and deleted through SqlClient
' commands on the shared SqlCon connection. FetchMe fills every field from a reader, either one
' the caller passes or one it opens with a filter, then marks the object clean and valid-checked.
' SaveMe inserts when mID is 0 and updates otherwise, but only when ValidateMe has left IsValid
' set; DeleteMe turns a foreign-key conflict into a WarningException. Setters go through
' ChangeProperty and notify only on a real change. The Department is built lazily, and a change of
' its ID marks the employee dirty.
Imports PELLANOR
Imports System.ComponentModel
Imports PELLANOR.Encrypting
Imports System.Data.SqlClient

<ALTALIOClass("Name,Phone", "Name")>
Public Class Employee
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    Private mFullName As String
    Private mSocialSecurityNumber As String
    Private mEmploymentStatus As EmploymentStatusEnum
    Private mEmail As String
    Private mPhone As String
    Private mPassword As String
    ''' <summary>
    ''' mDepartmentID is the key as stored in the row; mDepartment is built from it only on first
    ''' access to Department, and FetchMe retargets an existing one instead of replacing it.
    ''' </summary>
    Private mDepartmentID As Integer
    Private mDepartment As Department
    Private mName As String
    Private mLoginCode As String
    Private mCanChangePrice As Boolean
    Private mCanChangeDiscount As Boolean
    Private mActive As Boolean
    Private mField1OrderForm As String
    Private mField2OrderForm As String
    Private mDenyDelete As DenyDeleteEnum
    Private mDenyReturn As Boolean
    Private mDenyOpen As Boolean

    ''' <summary>
    ''' Starts a blank, unsaved employee through the base Init.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' mSqlId is set first because a successful fetch bypasses MyBase.Init; an ID of 0 or an ID
    ''' with no matching row leaves a blank new record instead of failing.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        mSqlId = "EmployeeID"
        ' The filter becomes a where clause such as "EmployeeID=5"; passing Nothing as reader
        ' makes FetchMe run its own query, and True closes that reader afterwards.
        If ID = 0 OrElse Not FetchMe(Nothing, "EmployeeID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Assigned after Init so the setter runs, notifying listeners and revalidating with the
        ' given name.
        Me.Name = Name
    End Sub
    ''' <summary>
    ''' Copies each stored field from another employee without calling Init; mDepartment is not
    ''' copied, so the copy builds its own Department from mDepartmentID on first access.
    ''' </summary>
    Public Sub New(ByVal original As Employee)
        mSqlId = "EmployeeID"
        Me.mID = original.mID
        Me.mName = original.mName
        Me.mCanChangePrice = original.mCanChangePrice
        Me.mCanChangeDiscount = original.mCanChangeDiscount
        Me.mActive = original.mActive
        Me.mDepartmentID = original.mDepartmentID
        Me.mPassword = original.mPassword
        Me.mField1OrderForm = original.mField1OrderForm
        Me.mField2OrderForm = original.mField2OrderForm
        Me.mPhone = original.mPhone
        Me.mEmail = original.mEmail
        Me.mLoginCode = original.mLoginCode
        Me.mDenyDelete = original.mDenyDelete
        Me.mDenyReturn = original.mDenyReturn
        Me.mSocialSecurityNumber = original.mSocialSecurityNumber
        Me.mEmploymentStatus = original.mEmploymentStatus
        Me.mFullName = original.mFullName
        Me.mDenyOpen = original.mDenyOpen
    End Sub

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Medarbeidernavn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Name is the only field ValidateMe checks, so only this setter revalidates after a
            ' change.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Kan endre pris")>
    Public Property CanChangePrice As Boolean
        Get
            Return mCanChangePrice
        End Get
        Set(value As Boolean)
            If ChangeProperty(mCanChangePrice, value) Then
                OnPropertyChange("CanChangePrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Kan gi rabatt")>
    Public Property CanChangeDiscount As Boolean
        Get
            Return mCanChangeDiscount
        End Get
        Set(value As Boolean)
            If ChangeProperty(mCanChangeDiscount, value) Then
                OnPropertyChange("CanChangeDiscount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 50, "Aktiv i kasse/dagsoppgj.")>
    Public Property Active As Boolean
        Get
            Return mActive
        End Get
        Set(value As Boolean)
            If ChangeProperty(mActive, value) Then
                OnPropertyChange("Active")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Avdeling")>
    Public ReadOnly Property Department As Department
        Get
            ' The handler is attached only when the Department is created, so it is never added
            ' twice; FetchMe and ClearMe reuse this same instance.
            If mDepartment Is Nothing Then
                mDepartment = New Department(mDepartmentID)
                AddHandler mDepartment.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Passord")>
    Public Property Password As String
        Get
            Return mPassword
        End Get
        Set(value As String)
            If ChangeProperty(mPassword, value) Then
                OnPropertyChange("Password")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Felt1 i ordrereg")>
    Public Property Field1OrderForm As String
        Get
            Return mField1OrderForm
        End Get
        Set(value As String)
            If ChangeProperty(mField1OrderForm, value) Then
                OnPropertyChange("Field1OrderForm")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Felt2 i ordrereg")>
    Public Property Field2OrderForm As String
        Get
            Return mField2OrderForm
        End Get
        Set(value As String)
            If ChangeProperty(mField2OrderForm, value) Then
                OnPropertyChange("Field2OrderForm")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "E-post")>
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set(value As String)
            If ChangeProperty(mEmail, value) Then
                OnPropertyChange("Email")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Telefon")>
    Public Property Phone As String
        Get
            Return mPhone
        End Get
        Set(value As String)
            If ChangeProperty(mPhone, value) Then
                OnPropertyChange("Phone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Strekkode")>
    Public ReadOnly Property BarCode As String
        Get
            ' Only saved employees get a code; the input is SharedLicenceNo followed by the ID, so
            ' ID 42 appends "42" to the licence number before encrypting. Unsaved employees get an
            ' empty string.
            If mID > 0 Then
                Return PELLANOR.Encrypting.Encrypt(Setup.SharedLicenceNo & mID, "h6GFH")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Loginkode")>
    Public Property LoginCode As String
        Get
            Return mLoginCode
        End Get
        Set(value As String)
            If ChangeProperty(mLoginCode, value) Then
                OnPropertyChange("LoginCode")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Sletting")>
    Public Property DenyDelete As DenyDeleteEnum
        Get
            Return mDenyDelete
        End Get
        Set(value As DenyDeleteEnum)
            If ChangeProperty(mDenyDelete, value) Then
                OnPropertyChange("DenyDelete")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Nekt retur")>
    Public Property DenyReturn As Boolean
        Get
            Return mDenyReturn
        End Get
        Set(value As Boolean)
            If ChangeProperty(mDenyReturn, value) Then
                OnPropertyChange("DenyReturn")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Nekt åpning andres ordre")>
    Public Property DenyOpen As Boolean
        Get
            Return mDenyOpen
        End Get
        Set(value As Boolean)
            If ChangeProperty(mDenyOpen, value) Then
                OnPropertyChange("DenyOpen")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Personnr")>
    Public Property SocialSecurityNumber As String
        Get
            Return mSocialSecurityNumber
        End Get
        Set(value As String)
            If ChangeProperty(mSocialSecurityNumber, value) Then
                OnPropertyChange("SocialSecurityNumber")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 80, "Ansattstatus")>
    Public Property EmploymentStatus As EmploymentStatusEnum
        Get
            Return mEmploymentStatus
        End Get
        Set(value As EmploymentStatusEnum)
            If ChangeProperty(mEmploymentStatus, value) Then
                OnPropertyChange("EmploymentStatus")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Simple, "", 100, "Fullt navn")>
    Public Property FullName As String
        Get
            Return mFullName
        End Get
        Set(value As String)
            If ChangeProperty(mFullName, value) Then
                OnPropertyChange("FullName")
            End If
        End Set
    End Property

    Public Function HasParkedOrders() As Boolean
        ' An unsaved employee cannot own orders, so no query is run.
        If mID = 0 Then
            Return False
        End If
        ' The query yields 1 when any orders row for this employee has ordertype 0 and 0
        ' otherwise; that Integer is converted to Boolean on return.
        Using Connection As New SqlConnection(Database.CurrentDatabase), Command As New SqlCommand("select case when exists (select * from orders where EmployeeID=" & mID & " and ordertype=0) then 1 else 0 end", Connection)
            Connection.Open()
            Return Command.ExecuteScalar
        End Using
    End Function

    Public Function FirstOrder() As Date?
        If mID = 0 Then
            Return Nothing
        End If
        ' min over no matching rows gives SQL NULL, which comes back as Nothing instead of a date.
        Using Connection As New SqlConnection(Database.CurrentDatabase), Command As New SqlCommand("select min(invoicedate) from orders where EmployeeID=" & mID & " and ordertype=1", Connection)
            Connection.Open()
            Return IsNull(Command.ExecuteScalar, Nothing)
        End Using
    End Function

    Public Function GetFullNameOrName() As String
        ' A full name that is empty or only whitespace counts as missing, so FullName "  " with
        ' Name "A" returns "A".
        If String.IsNullOrWhiteSpace(mFullName) Then
            Return mName
        Else
            Return mFullName
        End If
    End Function

    ''' <summary>
    ''' Strings are set to empty rather than left as Nothing, so ValidateMe's mName.Length check is
    ''' safe; with an empty name the new employee starts invalid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "EmployeeID"
        mName = String.Empty
        mPassword = String.Empty
        mField1OrderForm = String.Empty
        mField2OrderForm = String.Empty
        mLoginCode = String.Empty
        mPhone = String.Empty
        mFullName = String.Empty
        mSocialSecurityNumber = String.Empty
        mEmail = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Every field returns to the same defaults FetchMe uses for NULL columns, and EmploymentStatus
    ''' returns to Active.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mLoginCode = String.Empty
        mCanChangePrice = False
        mCanChangeDiscount = False
        mDenyDelete = DenyDeleteEnum.Allowed
        mFullName = String.Empty
        mDenyOpen = False
        mDenyReturn = False
        mEmploymentStatus = EmploymentStatusEnum.Active
        mActive = False
        mPassword = String.Empty
        mSocialSecurityNumber = String.Empty
        mField1OrderForm = String.Empty
        mField2OrderForm = String.Empty
        mPhone = String.Empty
        mEmail = String.Empty
        mDepartmentID = 0
        If mDepartment IsNot Nothing Then
            ' The Department is cleared in place, not dropped, so its IdChanged handler stays
            ' attached.
            mDepartment.Clear()
        End If
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The shared connection is opened only if closed; the Finally block closes it whether the
        ' delete succeeds or throws.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Command As SqlCommand = SqlCon.CreateCommand
        Command.Parameters.AddWithValue("EmployeeID", mID)
        Command.CommandText = "delete from Employees where EmployeeID=@EmployeeID"
        Try
            Command.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict, here shown with the employee name and
            ' the table named in the error; any other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        ' With a caller's reader, this only advances it one row, so a list can be filled by
        ' calling FetchMe repeatedly on the same reader; otherwise it runs its own select.
        If SqlReader Is Nothing Then
            Dim Command As SqlCommand = SqlCon.CreateCommand
            Command.CommandText = "Select EmployeeID, Name, CanChangePrice, CanChangeDiscount, Active, DepartmentID, Password, Field1OrderForm, Field2OrderForm, Phone, Email, LoginCode, DenyDelete, DenyReturn, SocialSecurityNumber, EmploymentStatus, FullName, DenyOpen from Employees"
            ' The filter is appended as raw SQL; an empty filter selects every row and only the
            ' first one read is used.
            If Filter <> "" Then Command.CommandText += " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Command.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' The Item indexes 0 to 17 follow the column order of the select, so adding or reordering
        ' a column means shifting every index below.
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            mName = IsNull(SqlReader.Item(1), String.Empty)
            mCanChangePrice = IsNull(SqlReader.Item(2), False)
            mCanChangeDiscount = IsNull(SqlReader.Item(3), False)
            mActive = IsNull(SqlReader.Item(4), False)
            mDepartmentID = IsNull(SqlReader.Item(5), 0)
            mPassword = IsNull(SqlReader.Item(6), String.Empty)
            mField1OrderForm = IsNull(SqlReader.Item(7), String.Empty)
            mField2OrderForm = IsNull(SqlReader.Item(8), String.Empty)
            mPhone = IsNull(SqlReader.Item(9), String.Empty)
            mEmail = IsNull(SqlReader.Item(10), String.Empty)
            mLoginCode = IsNull(SqlReader.Item(11), String.Empty)
            mDenyDelete = IsNull(SqlReader.Item(12), DenyDeleteEnum.Allowed)
            mDenyReturn = IsNull(SqlReader.Item(13), False)
            mSocialSecurityNumber = IsNull(SqlReader.Item(14), String.Empty)
            mEmploymentStatus = IsNull(SqlReader.Item(15), EmploymentStatusEnum.Active)
            mFullName = IsNull(SqlReader.Item(16), String.Empty)
            mDenyOpen = SqlReader.GetInt32(17)
            ' With CloseReader False the reader stays open for the caller's next row; when no row
            ' is read, the reader is closed regardless of the flag.
            If CloseReader Then SqlReader.Close()
            ' Retargeting happens before the clean state is set, so if it raises IdChanged, the
            ' dirty marking from LinkedIdChanged is overwritten by the next two lines.
            If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name is sent once for the whole reload instead of one notification
            ' per field.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        ' Nothing is written for an invalid employee; the WarningException carries the text
        ' ValidateMe stored in mError.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Command As SqlCommand = SqlCon.CreateCommand
            ' The string parameters get fixed sizes; the other parameters take their SQL type from
            ' the value through AddWithValue.
            Command.Parameters.AddWithValue("Name", mName).Size = 50
            Command.Parameters.AddWithValue("CanChangePrice", mCanChangePrice)
            Command.Parameters.AddWithValue("CanChangeDiscount", mCanChangeDiscount)
            Command.Parameters.AddWithValue("Active", mActive)
            ' Both the loaded Department, which may be Nothing, and the raw key are passed, so the
            ' value works whether or not Department was ever accessed.
            Command.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            Command.Parameters.AddWithValue("Password", mPassword).Size = 50
            Command.Parameters.AddWithValue("Field1OrderForm", mField1OrderForm).Size = 100
            Command.Parameters.AddWithValue("Field2OrderForm", mField2OrderForm).Size = 100
            Command.Parameters.AddWithValue("Phone", mPhone).Size = 30
            Command.Parameters.AddWithValue("Email", mEmail).Size = 100
            Command.Parameters.AddWithValue("LoginCode", mLoginCode).Size = 300
            Command.Parameters.AddWithValue("DenyDelete", mDenyDelete)
            Command.Parameters.AddWithValue("DenyReturn", mDenyReturn)
            Command.Parameters.AddWithValue("SocialSecurityNumber", mSocialSecurityNumber)
            Command.Parameters.AddWithValue("EmploymentStatus", mEmploymentStatus)
            Command.Parameters.AddWithValue("FullName", mFullName)
            Command.Parameters.AddWithValue("DenyOpen", mDenyOpen)
            ' mID 0 marks a record never saved; the insert's output clause returns the generated
            ' EmployeeID, which becomes mID before OnIdChanged, so BarCode and the order queries
            ' start working.
            If mID = 0 Then
                Command.CommandText = "Insert into Employees (Name, CanChangePrice, CanChangeDiscount, Active, DepartmentID, Password, Field1OrderForm, Field2OrderForm, Phone, Email, LoginCode, DenyDelete, DenyReturn, SocialSecurityNumber, EmploymentStatus, FullName, DenyOpen) output inserted.EmployeeID Values (@Name, @CanChangePrice, @CanChangeDiscount, @Active, @DepartmentID, @Password, @Field1OrderForm, @Field2OrderForm, @Phone, @Email, @LoginCode, @DenyDelete, @DenyReturn, @SocialSecurityNumber, @EmploymentStatus, @FullName, @DenyOpen)"
                ChangeProperty(mID, Convert.ToInt32(Command.ExecuteScalar))
                OnIdChanged()
            Else
                ' EmployeeID is added only on the update path, since the insert lets the database
                ' assign it.
                Command.Parameters.AddWithValue("EmployeeID", mID)
                Command.CommandText = "Update Employees set Name=@Name, CanChangePrice=@CanChangePrice, CanChangeDiscount=@CanChangeDiscount, Active=@Active, DepartmentID=@DepartmentID, Password=@Password, Field1OrderForm=@Field1OrderForm, Field2OrderForm=@Field2OrderForm, Phone=@Phone, Email=@Email, LoginCode=@LoginCode, DenyDelete=@DenyDelete, DenyReturn=@DenyReturn, SocialSecurityNumber=@SocialSecurityNumber, EmploymentStatus=@EmploymentStatus, FullName=@FullName, DenyOpen=@DenyOpen where EmployeeID=@EmployeeID"
                Command.ExecuteNonQuery()
            End If
            ' The connection is closed only after a successful command.
            SqlCon.Close()
        Else
            Throw New WarningException("Medarbeider er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Private mError As String
    ''' <summary>
    ''' The only rule is a non-empty Name; an empty mError and IsValid True always go together. It
    ''' relies on mName not being Nothing, which InitMe, ClearMe and FetchMe ensure.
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

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty, so binding UIs see only the object-level message in
    ''' Error.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Orders employees by Name using String.CompareTo; an argument that is not an Employee makes
    ''' CType throw InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return Me.mName.CompareTo(CType(obj, Employee).mName)
    End Function

    ''' <summary>
    ''' Raised by the linked Department when its ID changes; it flags this employee as changed and
    ''' dirty so the new DepartmentID is saved, and notifies all properties.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        OnPropertyChange(String.Empty)
    End Sub

End Class
