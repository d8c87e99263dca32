' Represents one card type row in the ITUCards table as a bindable object on the ObjectBase
' framework. Constructors either initialise an empty object or load a row by ITUCardID or BBSID
' through FetchMe. Setters record a change, raise notifications and, for Name, BBSID and Account,
' validate again. SaveMe inserts when the id is 0 and updates otherwise, while DeleteMe turns a
' SQL Server constraint error into a warning. Errors surface through IDataErrorInfo.Error, and
' sorting compares names.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("BBSID,Name", "BBSID")>
Public Class ITUCard
	Inherits ObjectBase
	Implements IDataErrorInfo
	Implements IComparable


#Region "IComparable"

	''' <summary>
	''' Sorts by name using String.CompareTo, which compares by culture. Passing an object that is
	''' not an ITUCard throws InvalidCastException. Passing Nothing fails when its mName is read.
	''' </summary>
	Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
		Return Me.mName.CompareTo(CType(obj, ITUCard).mName)
	End Function

#End Region

#Region "Overrides"

	Public Overrides Function ToString() As String
		Return mName
	End Function

#End Region

#Region "Members"

	Private mSpecifyNameOnCashJournal As Boolean
	Private mName As String
	Private mDescription As String
	Private mBBSID As Integer
	Private mAccount As Integer
	Private mShowOnCashSpesification As Boolean
	Private mError As String

#End Region

#Region "Constructor"

	Public Sub New()
		MyBase.Init()
	End Sub

	''' <summary>
	''' An ID of 0, or an ID with no matching row, leaves a freshly initialised object.
	''' </summary>
	Public Sub New(ID As Integer)
		If ID = 0 OrElse Not FetchMe(Nothing, "ITUCardID=" & ID, True) Then
			MyBase.Init()
		End If
	End Sub

	''' <summary>
	''' When BBSID is True, the ID is matched against the BBSID column, so New(12, True) filters on
	''' "BBSID=12". Otherwise it behaves like New(ID).
	''' </summary>
	Public Sub New(ID As Integer, BBSID As Boolean)
		If BBSID Then
			If ID = 0 OrElse Not FetchMe(Nothing, "BBSID=" & ID, True) Then
				MyBase.Init()
			End If
		Else
			If ID = 0 OrElse Not FetchMe(Nothing, "ITUCardID=" & ID, True) Then
				MyBase.Init()
			End If
		End If
	End Sub


#End Region

#Region "Properties"

	Public Property Name As String
		Get
			Return mName
		End Get
		Set(value As String)
			' Notification and validation run only when ChangeProperty reports that the value
			' actually changed.
			If ChangeProperty(mName, value) Then
				Me.OnPropertyChange("Name")
				ValidateMe()
			End If
		End Set
	End Property

	Public Property Description As String
		Get
			Return mDescription
		End Get
		Set(value As String)
			If ChangeProperty(mDescription, value) Then
				Me.OnPropertyChange("Description")
			End If
		End Set
	End Property

	Public Property BBSID As Integer
		Get
			Return mBBSID
		End Get
		Set(value As Integer)
			If ChangeProperty(mBBSID, value) Then
				Me.OnPropertyChange("BBSID")
				ValidateMe()
			End If
		End Set
	End Property

	Public Property Account As Integer
		Get
			Return mAccount
		End Get
		Set(value As Integer)
			If ChangeProperty(mAccount, value) Then
				Me.OnPropertyChange("Account")
				ValidateMe()
			End If
		End Set
	End Property

	Public Property ShowOnCashSpesification As Boolean
		Get
			Return mShowOnCashSpesification
		End Get
		Set(value As Boolean)
			If ChangeProperty(mShowOnCashSpesification, value) Then
				Me.OnPropertyChange("ShowOnCashSpesification")
			End If
		End Set
	End Property

	Public Property SpecifyNameOnCashJournal As Boolean
		Get
			Return mSpecifyNameOnCashJournal
		End Get
		Set(value As Boolean)
			If ChangeProperty(mSpecifyNameOnCashJournal, value) Then
				Me.OnPropertyChange("SpecifyNameOnCashJournal")
			End If
		End Set
	End Property

#End Region

#Region "Private"

	''' <summary>
	''' The Finally block closes the connection whether the delete succeeds or throws.
	''' </summary>
	Protected Overrides Sub DeleteMe()
		If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
		Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
		Sql.Parameters.AddWithValue("ITUCardID", mID)
		Sql.CommandText = "delete from ITUCards where ITUCardID=@ITUCardID"
		Try
			Sql.ExecuteNonQuery()
		Catch sqlEx As SqlClient.SqlException
			' 547 is SQL Server's constraint-conflict error. Here it means another table still
			' references this card type, and it is rethrown as a WarningException naming the card
			' and that table.
			If sqlEx.Number = 547 Then
				Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(sqlEx.Message)))
			Else
				Throw
			End If
		Finally
			SqlCon.Close()
		End Try
	End Sub

	''' <summary>
	''' With no reader supplied, the method builds a SELECT, appending Filter as a raw WHERE clause,
	''' and opens a reader that closes the connection when it closes. With a reader supplied, it
	''' only reads the next row, so a caller can fill several objects from one reader by passing
	''' CloseReader False.
	''' </summary>
	Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
			Sql.CommandText = "Select ITUCardID, Name, BBSID, Account, Description, ShowOnCashSpesification, SpecifyNameOnCashJournal from ITUCards"
			If Filter <> "" Then Sql.CommandText &= " where " & Filter
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			SqlReader = Sql.ExecuteReader(CommandBehavior.CloseConnection)
		End If
		' Column order must match the SELECT list. Each nullable column falls back to the default
		' given to IsNull.
		If SqlReader.Read Then
			mID = SqlReader(0)
            mName = IsNull(SqlReader(1), String.Empty)
            mBBSID = IsNull(SqlReader(2), 0)
            mAccount = IsNull(SqlReader(3), 0)
			mDescription = IsNull(SqlReader(4), String.Empty)
            mShowOnCashSpesification = IsNull(SqlReader(5), False)
            mSpecifyNameOnCashJournal = IsNull(SqlReader(6), False)
            If CloseReader Then SqlReader.Close()
			' Loading marks the object Loaded and unchanged, then validates it and raises a
			' property change with an empty name so bound views refresh every property.
			SetObjectState(IObjectBase.ObjectStateEnum.Loaded)
			SetIsChanged(False)
			ValidateMe()
			OnIdChanged()
			OnPropertyChange(String.Empty)
			Return True
		Else
			' When no row is found the reader is closed regardless of CloseReader, and False tells
			' the constructors to initialise instead.
			SqlReader.Close()
			Return False
		End If
	End Function

	Protected Overrides Sub SaveMe()
		If Me.IsValid Then
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
			Sql.Parameters.AddWithValue("Name", mName)
			Sql.Parameters.AddWithValue("BBSID", mBBSID)
			Sql.Parameters.AddWithValue("Account", mAccount)
			Sql.Parameters.AddWithValue("Description", mDescription)
			Sql.Parameters.AddWithValue("ShowOnCashSpesification", mShowOnCashSpesification)
            Sql.Parameters.AddWithValue("SpecifyNameOnCashJournal", mSpecifyNameOnCashJournal)
            ' An id of 0 means a new row. The INSERT's OUTPUT clause returns the generated
            ' ITUCardID, which becomes mID, and OnIdChanged is raised.
            If mID = 0 Then
                Sql.CommandText = "Insert into ITUCards (Name, BBSID, Account, Description, ShowOnCashSpesification, SpecifyNameOnCashJournal) output inserted.ITUCardID Values (@Name, @BBSID, @Account, @Description, @ShowOnCashSpesification, @SpecifyNameOnCashJournal)"
				ChangeProperty(mID, Convert.ToInt32(Sql.ExecuteScalar))
                OnIdChanged()
            Else
                Sql.Parameters.AddWithValue("ITUCardID", mID)
                Sql.CommandText = "Update ITUCards set Name=@Name, BBSID=@BBSID, Account=@Account, Description=@Description, ShowOnCashSpesification=@ShowOnCashSpesification, SpecifyNameOnCashJournal=@SpecifyNameOnCashJournal where ITUCardID=@ITUCardID"
                Sql.ExecuteNonQuery()
            End If
			SqlCon.Close()
		Else
			' Saving an invalid object throws instead of writing, and the accumulated validation
			' text is appended.
			Throw New WarningException("Korttypen er ikke gyldig" & vbCrLf & mError)
		End If
	End Sub

	''' <summary>
	''' Both checks can fail together, and their texts are concatenated into mError. An empty name
	''' with BBSID 0 therefore yields both messages and IsValid False.
	''' </summary>
	Protected Sub ValidateMe()
		mError = String.Empty
		If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mBBSID = 0 Then mError &= "BBSID kan ikke være blank"
        If mError = String.Empty Then
			SetIsValid(True)
		Else
			SetIsValid(False)
		End If
	End Sub

#End Region

#Region "Protected"

	Protected Overrides Sub InitMe()
		mSqlId = "ITUCardsID"
		' Strings start empty rather than Nothing, so ValidateMe can read mName.Length without
		' failing.
		mName = String.Empty
		mDescription = String.Empty
        ValidateMe()
    End Sub

	Protected Overrides Sub ClearMe()
		mName = String.Empty
		mBBSID = 0
		mDescription = String.Empty
		mSpecifyNameOnCashJournal = False
        mAccount = 0
        ValidateMe()
	End Sub

#End Region

#Region "IDataErrorInfo"

	Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
		Get
			Return mError
		End Get
	End Property

	''' <summary>
	''' Always returns an empty string for every column, so per-field errors are never reported and
	''' only Error carries them.
	''' </summary>
	Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
		Get
			Return String.Empty
		End Get
	End Property

#End Region

End Class
