' Maps one posting group to three account numbers and stores the mapping in the
' BookingAccountMappings table through the ObjectBase lifecycle overrides. FetchMe reads from a
' left join that starts at PostingGroups, so a posting group without a mapping still loads, with
' mID and all accounts at 0. SaveMe then updates the row by posting group or inserts one if none
' exists. GetAccountMapping finds the mapping for an order line's article posting group and passes
' the three accounts and the line's VAT percentage to that group's GetVatLevel.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("PostingGroup,Account1,Account2,FreeAccount", "PostingGroup", "Kontostyring", "Kontostyringer")> _
Public Class BookingAccountMapping
	Inherits ObjectBase

	Public Sub New()
		Init()
	End Sub

    <ALTALIOAttribute(PropertyType.AltalioClass, "", 100, "Hovedgruppe", True)>
    Public ReadOnly Property PostingGroup As New PostingGroup

	''' <summary>
	''' Each account setter goes through ChangeProperty and calls OnPropertyChange only when
	''' ChangeProperty returns True.
	''' </summary>
	Dim mAccount1 As Integer
    <ALTALIOAttribute(PropertyType.VarChar, "0", 70, "Konto")>
	Public Property Account1 As Integer
		Get
			Return mAccount1
		End Get
		Set(ByVal Value As Integer)
			If ChangeProperty(mAccount1, Value) Then OnPropertyChange("Account1")
		End Set
	End Property

	Dim mAccount2 As Integer
	<ALTALIOAttribute(PropertyType.VarChar, "0", 70, "Konto alternativ sats")> _
	Public Property Account2 As Integer
		Get
			Return mAccount2
		End Get
		Set(ByVal Value As Integer)
			If ChangeProperty(mAccount2, Value) Then OnPropertyChange("Account2")
		End Set
	End Property

	Dim mFreeAccount As Integer
	<ALTALIOAttribute(PropertyType.VarChar, "0", 70, "Konto fritt salg")> _
	Public Property FreeAccount As Integer
		Get
			Return mFreeAccount
		End Get
		Set(ByVal Value As Integer)
			If ChangeProperty(mFreeAccount, Value) Then OnPropertyChange("FreeAccount")
		End Set
	End Property

	''' <summary>
	''' Resets to the same zero values that FetchMe uses for null columns.
	''' </summary>
	Protected Overrides Sub ClearMe()
		PostingGroup.Clear()
		mAccount1 = 0
		mAccount2 = 0
		mFreeAccount = 0
	End Sub

	Protected Overrides Sub DeleteMe()
		Throw New NotImplementedException
	End Sub

	Protected Overrides Sub InitMe()
	End Sub

	Protected Overrides Sub SaveMe()
		If IsValid Then
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

			' The posting group is the key for the insert and the fallback update, so a mapping
			' without one cannot be saved.
			If PostingGroup.ID = 0 Then Throw New WarningException("Kontostyringen er ikke koblet til en hovedgruppe")

			Dim sqlCmd As SqlCommand = SqlCon.CreateCommand
			sqlCmd.Parameters.AddWithValue("PostingGroupId", PostingGroup.ID)
			sqlCmd.Parameters.AddWithValue("Account1", mAccount1)
			sqlCmd.Parameters.AddWithValue("Account2", mAccount2)
			sqlCmd.Parameters.AddWithValue("FreeAccount", mFreeAccount)
			' A zero mID covers new objects and posting groups loaded without a mapping row.
			' Updating by PostingGroupId first and inserting only when no row changed avoids
			' adding a second row for a posting group that already has one.
			If mID = 0 Then
				sqlCmd.CommandText = "Update BookingAccountMappings set Account1=@Account1, Account2=@Account2, FreeAccount=@FreeAccount where PostingGroupId=@PostingGroupId"
				If sqlCmd.ExecuteNonQuery = 0 Then
					sqlCmd.CommandText = "Insert into BookingAccountMappings (PostingGroupId, Account1, Account2, FreeAccount) values (@PostingGroupId, @Account1, @Account2, @FreeAccount)"
					sqlCmd.ExecuteNonQuery()
				End If
			Else
				' An existing row is updated by its own id; this update leaves the stored
				' PostingGroupId unchanged.
				sqlCmd.Parameters.AddWithValue("BookingAccountMappingId", mID)
				sqlCmd.CommandText = "Update BookingAccountMappings set Account1=@Account1, Account2=@Account2, FreeAccount=@FreeAccount where BookingAccountMappingId=@BookingAccountMappingId"
				sqlCmd.ExecuteNonQuery()
			End If
			SqlCon.Close()
		Else
			Throw New WarningException("Kontostyringen er ikke gyldig")
		End If
	End Sub

	''' <summary>
	''' Opens its own reader when none is passed in; otherwise it reads the next row of the caller's
	''' reader, so one query can load several objects in turn.
	''' </summary>
	Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim sqlCommand As SqlCommand = SqlCon.CreateCommand
			sqlCommand.CommandText = "Select BookingAccountMappingId, PostingGroups.PostingGroupId, BookingAccountMappings.Account1, BookingAccountMappings.Account2, BookingAccountMappings.FreeAccount from PostingGroups left join BookingAccountMappings on PostingGroups.PostingGroupId=BookingAccountMappings.PostingGroupId"
			' The filter is raw SQL appended after where, so it must use the table names of the
			' join.
			If filter <> "" Then sqlCommand.CommandText &= " where " & filter
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			' CloseConnection makes closing the reader also close SqlCon.
			SqlReader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
		End If

		If SqlReader.Read Then
			' Null when the posting group has no mapping row yet.
			If SqlReader.IsDBNull(0) Then mID = 0 Else mID = SqlReader.GetInt32(0)
			If SqlReader.IsDBNull(1) Then PostingGroup.ID = 0 Else PostingGroup.ID = SqlReader.GetInt32(1)
			If SqlReader.IsDBNull(2) Then mAccount1 = 0 Else mAccount1 = SqlReader.GetInt32(2)
			If SqlReader.IsDBNull(3) Then mAccount2 = 0 Else mAccount2 = SqlReader.GetInt32(3)
			If SqlReader.IsDBNull(4) Then mFreeAccount = 0 Else mFreeAccount = SqlReader.GetInt32(4)

			If closeReader Then SqlReader.Close()
			SetObjectState(IObjectBase.ObjectStateEnum.IsNew)
			SetIsChanged(False)
			OnPropertyChange(String.Empty)
			Return True
		Else
			' The reader is closed once it has no more rows, whatever closeReader says.
			SqlReader.Close()
			Return False
		End If
	End Function

	''' <summary>
	''' Returns the account chosen for the first mapping whose posting group matches the line's
	''' article. If none matches, the loop ends without a Return, so the function yields 0, the
	''' Integer default.
	''' </summary>
	Public Shared Function GetAccountMapping(ByVal list As SmartList(Of BookingAccountMapping), ByVal ol As OrderLine) As Integer
		For Each map In list
			If map.PostingGroup.ID = ol.Article.PostingGroup.ID Then
				Return ol.Article.PostingGroup.GetVatLevel(ol.VatPercentage, map.FreeAccount, map.Account1, map.Account2)
			End If
		Next
	End Function

End Class
