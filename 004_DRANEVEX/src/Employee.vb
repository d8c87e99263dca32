' Represents an employee row in the Employees table and plugs into ObjectBase's lifecycle through
' the InitMe, ClearMe, FetchMe, SaveMe and DeleteMe overrides. Constructors either load a row by
' ID or start blank. Property setters pass through ChangeProperty and raise a change notification
' only when a value actually changes. ValidateMe keeps mError and the inherited IsValid flag in
' step, and SaveMe refuses to write while the object is invalid. The linked Department is resolved
' lazily from a cache, and its IdChanged event marks this employee as changed. Two helper queries
' read the orders table for this employee's ID.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient
Imports PELLANOR.JSEnum
Imports PELLANOR.ObjectBase

<ALTALIOClass("Name,Phone","Name")> Public Class Employee
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

#Region "Variables"

#End Region

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, falls back to Init and gives a blank employee.
    ''' mSqlId is set first because a successful fetch skips Init, and InitMe is where the key
    ''' column name is otherwise set.
    ''' </summary>
    Public Sub New(ID As Integer)
        mSqlId = "EmployeeID"
        If ID = 0 OrElse Not FetchMe(CType(Nothing, SqlDataReader), "EmployeeID=" & ID, True) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Going through the Name property rather than mName runs ChangeProperty and ValidateMe, so a
    ''' non-empty name leaves the new object valid.
    ''' </summary>
    Public Sub New(Name As String)
        Init()
        Me.Name = Name
    End Sub

  ''' <summary>
  ''' Copies the backing fields one by one. mDepartment is not copied, so the copy resolves its own
  ''' Department on first access and attaches its own IdChanged handler.
  ''' </summary>
  Public Sub New(original As Employee)
    mSqlId = "EmployeeID"
    mID = original.mID
    mName = original.mName
    mCanChangePrice = original.mCanChangePrice
    mCanChangeDiscount = original.mCanChangeDiscount
    mActive = original.mActive
    mDepartmentID = original.mDepartmentID
    mPassword = original.mPassword
    mField1OrderForm = original.mField1OrderForm
    mField2OrderForm = original.mField2OrderForm
    mPhone = original.mPhone
    mEmail = original.mEmail
    mLoginCode = original.mLoginCode
    mDenyDelete = original.mDenyDelete
    mDenyReturn = original.mDenyReturn
    mSocialSecurityNumber = original.mSocialSecurityNumber
    mEmploymentStatus = original.mEmploymentStatus
    mFullName = original.mFullName
    mDenyOpen = original.mDenyOpen
  End Sub

#End Region

#Region "Properties"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Medarbeidernavn")>
    Public Property Name() As String
        Get
          Return mName
        End Get
        Set(ByVal Value As String)
            ' Name is the only setter that revalidates, because ValidateMe checks nothing but the
            ' name.
            If ChangeProperty(Of String)(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Kan endre pris")>
    Public Property CanChangePrice() As Boolean
        Get
            Return mCanChangePrice
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(Of Boolean)(mCanChangePrice, Value) Then
                OnPropertyChange("CanChangePrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Kan gi rabatt")>
    Public Property CanChangeDiscount() As Boolean
        Get
            Return mCanChangeDiscount
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(Of Boolean)(mCanChangeDiscount, Value) Then
                OnPropertyChange("CanChangeDiscount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 50, "Aktiv i kasse/dagsoppgj.")>
    Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(Of Boolean)(mActive, Value) Then
                OnPropertyChange("Active")
            End If
        End Set
    End Property

#Region "Linked"
    Dim mDepartment As Department

    <ALTALIOAttribute(PropertyType.Linked, "", 100, "Avdeling")>
    Public ReadOnly Property Department() As Department
        Get
            ' The department is created on first read only. Afterwards FetchMe and ClearMe change
            ' this same instance rather than replace it, so the IdChanged handler stays attached.
            ' The handler marks the employee as changed whenever the linked department's ID
            ' changes.
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetID(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged,AddressOf LinkedIdChanged
            End If
            Return mDepartment
        End Get
    End Property
#End Region

    <ALTALIOAttribute(PropertyType.Text, "{password}", 100, "Passord")>
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mPassword, Value) Then
                OnPropertyChange("Password")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Felt1 i ordrereg")>
    Public Property Field1OrderForm() As String
        Get
            Return mField1OrderForm
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mField1OrderForm, Value) Then
                OnPropertyChange("Field1OrderForm")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Felt2 i ordrereg")>
    Public Property Field2OrderForm() As String
        Get
            Return mField2OrderForm
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mField2OrderForm, Value) Then
                OnPropertyChange("Field2OrderForm")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 80, "E-post")>
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mEmail, Value) Then
                OnPropertyChange("Email")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 80, "Telefon")>
    Public Property Phone() As String
        Get
            Return mPhone
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mPhone, Value) Then
                OnPropertyChange("Phone")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 80, "Strekkode")>
    Public ReadOnly Property BarCode() As String
        Get
            ' Unsaved employees (ID 0) get an empty barcode. Otherwise the licence number and the
            ' ID are joined as text before encrypting, e.g. licence "123" and ID 45 encrypt
            ' "12345".
            If mID>0 Then
                Return Encrypting.Encrypt(Setup.SharedLicenceNo & mID,"ENCRYPTION_KEY_PLACEHOLDER")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 80, "Loginkode")>
    Public Property LoginCode() As String
        Get
            Return mLoginCode
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mLoginCode, Value) Then
                OnPropertyChange("LoginCode")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 80, "Sletting")>
    Public Property DenyDelete() As DenyDeleteEnum
        Get
            Return mDenyDelete
        End Get
        Set(ByVal Value As DenyDeleteEnum)
            If ChangeProperty(Of DenyDeleteEnum)(mDenyDelete, Value) Then
                OnPropertyChange("DenyDelete")
            End If
        End Set
    End Property

	<ALTALIOAttribute(PropertyType.Text, "", 80, "Nekt retur")>
	Public Property DenyReturn() As Boolean
		Get
			Return mDenyReturn
		End Get
		Set(ByVal Value As Boolean)
			If ChangeProperty(Of Boolean)(mDenyReturn, Value) Then
				OnPropertyChange("DenyReturn")
			End If
		End Set
    End Property
    <ALTALIOAttribute(PropertyType.Text, "", 80, "Nekt åpning andres ordre")>
    Public Property DenyOpen() As Boolean
        Get
            Return mDenyOpen
        End Get
        Set(ByVal Value As Boolean)
            If ChangeProperty(Of Boolean)(mDenyOpen, Value) Then
                OnPropertyChange("DenyOpen")
            End If
        End Set
    End Property

	<ALTALIOAttribute(PropertyType.Text, "", 80, "Personnr")>
	Public Property SocialSecurityNumber() As String
		Get
			Return mSocialSecurityNumber
		End Get
		Set(ByVal Value As String)
			If ChangeProperty(Of String)(mSocialSecurityNumber, Value) Then
				OnPropertyChange("SocialSecurityNumber")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 80, "Ansattstatus")>
	Public Property EmploymentStatus() As EmploymentStatusEnum
		Get
			Return mEmploymentStatus
		End Get
		Set(ByVal Value As EmploymentStatusEnum)
			If ChangeProperty(Of EmploymentStatusEnum)(mEmploymentStatus, Value) Then
				OnPropertyChange("EmploymentStatus")
			End If
		End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Fullt navn")>
    Public Property FullName() As String
        Get
            Return mFullName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(Of String)(mFullName, Value) Then
                OnPropertyChange("FullName")
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns True when any order row with ordertype 0 exists for this employee. An unsaved
    ''' employee returns False without querying.
    ''' </summary>
    Public Function HasParkedOrders() As Boolean
        If mID = 0 Then Return False
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlCommand("select case when exists (select * from orders where EmployeeID=" & mID & " and ordertype=0) then 1 else 0 end",cn)
                cn.Open()
                Return CBool(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gives the earliest invoicedate among ordertype 1 orders. min() yields NULL when there are
    ''' none, and IsNull maps that to Nothing, so an employee without such orders returns Nothing.
    ''' An unsaved employee also returns Nothing.
    ''' </summary>
    Public Function FirstOrder() As Date?
        If mID = 0 Then Return Nothing
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cm As New SqlCommand("select min(invoicedate) from orders where EmployeeID=" & mID & " and ordertype=1",cn)
                cn.Open()
                Return IsNull(cm.ExecuteScalar(),Nothing)
            End Using
        End Using
    End Function

  ''' <summary>
  ''' Falls back to Name when FullName is Nothing, empty or only whitespace.
  ''' </summary>
  Public Function GetFullNameOrName() As String
    If String.IsNullOrWhiteSpace(mFullName) Then
      Return mName
    Else
      Return mFullName
    End If
  End Function
#End Region

#Region "Private Properties and Methods"
''' <summary>
''' Department key as stored in the row; 0 after ClearMe. It is used to resolve the Department on
''' first access.
''' </summary>
Private mDepartmentID As Integer
Private mPassword As String
Private mField1OrderForm As String
Private mField2OrderForm As String
Private mPhone As String
Private mEmail As String
Private mLoginCode As String
Private mDenyDelete As DenyDeleteEnum
Private mDenyReturn As Boolean
	Private mDenyOpen As Boolean
Private mSocialSecurityNumber As String
Private mEmploymentStatus As EmploymentStatusEnum
Private mFullName As String

	''' <summary>
	''' Last validation message; empty while the object is valid.
	''' </summary>
	Private mError As String
	Private mName As String
    Private mCanChangePrice As Boolean
    Private mCanChangeDiscount As Boolean
    Private mActive As Boolean

    ''' <summary>
    ''' String fields start empty rather than Nothing so that ValidateMe's mName.Length check does
    ''' not fail. Because the name is empty, a freshly initialised employee ends up invalid until a
    ''' name is set.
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
		mEmail = string.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Unlike InitMe, this also resets the flags and enums to their defaults. An already resolved
    ''' department is cleared rather than dropped, so its event wiring survives.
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
		mSocialSecurityNumber = string.Empty
		mField1OrderForm = string.Empty
		mField2OrderForm = string.Empty
		mPhone = string.Empty
		mEmail = string.Empty
        mDepartmentID = 0
        If mDepartment IsNot Nothing Then
            mDepartment.Clear()
        End If
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Deletes by parameterised EmployeeID, and the Finally block closes the shared connection
    ''' whether or not the command succeeds.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim SqlDelete As SqlCommand = SqlCon.CreateCommand
        SqlDelete.Parameters.AddWithValue("EmployeeID", mID)
        SqlDelete.CommandText = "delete from Employees where EmployeeID=@EmployeeID"
        Try
            SqlDelete.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' naming the employee and the referencing table, and every other SqlException is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, _
                                           Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With a Nothing reader, this opens its own query and reads the first row. With a reader
    ''' passed in, it just reads that reader's next row, so a caller can walk a result set by
    ''' passing CloseReader False. The ordinals 0–17 below must match the column order of the select
    ''' list. Returns False and closes the reader when no row remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlFetch As SqlCommand = SqlCon.CreateCommand
			SqlFetch.CommandText = "Select EmployeeID, Name, CanChangePrice, CanChangeDiscount, Active, DepartmentID, Password, Field1OrderForm, Field2OrderForm, Phone, Email, LoginCode, DenyDelete, DenyReturn, SocialSecurityNumber, EmploymentStatus, FullName, DenyOpen from Employees"
            If Not Filter = "" Then
                SqlFetch.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon, so no separate
            ' SqlCon.Close is needed on this path.
            SqlReader = SqlFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If

	    If SqlReader.Read Then
		    mID = SqlReader(0)
		    mName = IsNull(SqlReader(1),String.Empty)
		    mCanChangePrice = IsNull(SqlReader(2),False)
		    mCanChangeDiscount = IsNull(SqlReader(3),False)
		    mActive = IsNull(SqlReader(4),False)
		    mDepartmentID = IsNull(SqlReader(5),0)
		    mPassword = IsNull(SqlReader(6),String.Empty)
		    mField1OrderForm = IsNull(SqlReader(7),String.Empty)
		    mField2OrderForm = IsNull(SqlReader(8),String.Empty)
		    mPhone = IsNull(SqlReader(9),String.Empty)
		    mEmail = IsNull(SqlReader(10),String.Empty)
		    mLoginCode = IsNull(SqlReader(11),String.Empty)
		    mDenyDelete = IsNull(SqlReader(12),DenyDeleteEnum.Allowed)
		    mDenyReturn = IsNull(SqlReader(13),False)
		    mSocialSecurityNumber = IsNull(SqlReader(14),String.Empty)
		    mEmploymentStatus = IsNull(SqlReader(15),EmploymentStatusEnum.Active)
		    mFullName = IsNull(SqlReader(16), String.Empty)
            ' DenyOpen is read as an Int32 and converted, so any nonzero value becomes True.
            ' Unlike the other columns, it has no IsNull fallback.
            mDenyOpen = SqlReader.GetInt32(17)
		    If CloseReader Then SqlReader.Close()
            ' Points an already resolved department at the newly loaded key instead of discarding
            ' it.
            If mDepartment IsNot Nothing Then
                mDepartment.ID = mDepartmentID
            End If
		    ' A fresh load is marked Loaded and unchanged before notifying. The empty property
		    ' name tells listeners that every property may have changed.
		    SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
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
    ''' Throws a WarningException carrying mError when invalid, so nothing is written for a nameless
    ''' employee.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim SqlSave As SqlCommand = SqlCon.CreateCommand
            ' Size caps the length of the string value sent for that parameter.
            SqlSave.Parameters.AddWithValue("Name", mName).Size = 50
            SqlSave.Parameters.AddWithValue("CanChangePrice", mCanChangePrice)
            SqlSave.Parameters.AddWithValue("CanChangeDiscount", mCanChangeDiscount)
            SqlSave.Parameters.AddWithValue("Active", mActive)
            SqlSave.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            SqlSave.Parameters.AddWithValue("Password", mPassword).Size = 50
            SqlSave.Parameters.AddWithValue("Field1OrderForm", mField1OrderForm).Size = 100
            SqlSave.Parameters.AddWithValue("Field2OrderForm", mField2OrderForm).Size = 100
            SqlSave.Parameters.AddWithValue("Phone", mPhone).Size = 30
            SqlSave.Parameters.AddWithValue("Email", mEmail).Size = 100
            SqlSave.Parameters.AddWithValue("LoginCode", mLoginCode).Size = 300
            SqlSave.Parameters.AddWithValue("DenyDelete", mDenyDelete)
            SqlSave.Parameters.AddWithValue("DenyReturn", mDenyReturn)
            SqlSave.Parameters.AddWithValue("SocialSecurityNumber", mSocialSecurityNumber)
            SqlSave.Parameters.AddWithValue("EmploymentStatus", mEmploymentStatus)
            SqlSave.Parameters.AddWithValue("FullName", mFullName)
            SqlSave.Parameters.AddWithValue("DenyOpen", mDenyOpen)
            ' ID 0 means not yet stored. The insert returns the new key through "output
            ' inserted.EmployeeID", which ExecuteScalar reads into mID before OnIdChanged
            ' announces it.
            If mID = 0 Then
                SqlSave.CommandText = "Insert into Employees (Name, CanChangePrice, CanChangeDiscount, Active, DepartmentID, Password, Field1OrderForm, Field2OrderForm, Phone, Email, LoginCode, DenyDelete, DenyReturn, SocialSecurityNumber, EmploymentStatus, FullName, DenyOpen) output inserted.EmployeeID Values (@Name, @CanChangePrice, @CanChangeDiscount, @Active, @DepartmentID, @Password, @Field1OrderForm, @Field2OrderForm, @Phone, @Email, @LoginCode, @DenyDelete, @DenyReturn, @SocialSecurityNumber, @EmploymentStatus, @FullName, @DenyOpen)"
                ChangeProperty(mID, Convert.ToInt32(SqlSave.ExecuteScalar))
                OnIdChanged()
            Else
                ' The key parameter is only needed by the update's where clause, so it is added in
                ' this branch only.
                SqlSave.Parameters.AddWithValue("EmployeeID", mID)
                SqlSave.CommandText = "Update Employees set Name=@Name, CanChangePrice=@CanChangePrice, CanChangeDiscount=@CanChangeDiscount, Active=@Active, DepartmentID=@DepartmentID, Password=@Password, Field1OrderForm=@Field1OrderForm, Field2OrderForm=@Field2OrderForm, Phone=@Phone, Email=@Email, LoginCode=@LoginCode, DenyDelete=@DenyDelete, DenyReturn=@DenyReturn, SocialSecurityNumber=@SocialSecurityNumber, EmploymentStatus=@EmploymentStatus, FullName=@FullName, DenyOpen=@DenyOpen where EmployeeID=@EmployeeID"
                SqlSave.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Medarbeider er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub


#End Region

#Region "IDataErrorInfo Interface"
    ''' <summary>
    ''' The only rule is a non-empty Name. For example, Name "" sets the message "Navn kan ikke være
    ''' blankt" and IsValid False, while "Ola" clears mError and sets IsValid True.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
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
    ''' Per-column errors are always empty. The name error is reported only through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
	End Property
#End Region

#Region "IComparable Interface"
	''' <summary>
	''' Returns the short Name, which is also the sort key used by CompareTo.
	''' </summary>
	Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Orders employees by Name using String.CompareTo. obj must be an Employee, because anything
    ''' else fails the cast.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return mName.CompareTo(CType(obj,Employee).mName)
    End Function
#End Region

	''' <summary>
	''' Handles IdChanged from the linked Department. It flags this employee as changed and
	''' LoadedChanged so the new department is saved, then raises an all-properties notification so
	''' bound views refresh.
	''' </summary>
	Protected Sub LinkedIdChanged(sender As Object,e As IdChangedEventArgs)
		SetIsChanged(True)
		SetObjectState(IObjectBase.ObjectStateEnum.LoadedChanged)
		OnPropertyChange(String.Empty)
    End Sub

End Class
