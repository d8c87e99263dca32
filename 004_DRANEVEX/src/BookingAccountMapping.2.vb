' Stores, for each posting group, three integer account numbers in the BookingAccountMappings
' table. FetchMe reads them through a left join from PostingGroups, so every posting group returns
' a row even when it has no mapping yet. SaveMe writes the row back as an upsert.
' GetAccountMapping uses a loaded list of these mappings to choose an account for an order line.
' It matches the line's posting group, then lets that group pick between the free, normal and
' alternate-rate accounts.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

''' <summary>
''' Account mapping
''' </summary>
<ALTALIOClass("PostingGroup,Account1,Account2,FreeAccount", "PostingGroup", "Kontostyring", "Kontostyringer")>
Public Class BookingAccountMapping
    Inherits ObjectBase

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' The group object is created once and never replaced; FetchMe and ClearMe only change its ID
    ''' or clear it, so outside references to it stay valid.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.ObjectPointer, "", 100, "Hovedgruppe", True)> _
    Public ReadOnly Property PostingGroup() As New PostingGroup

    Private mAccount1 As Integer
    <ALTALIOAttribute(PropertyType.Integer, "0", 70, "Konto")> _
    Public Property Account1() As Integer
        Get
            Return mAccount1
        End Get
        Set(ByVal value As Integer)
            ' Change notification is raised only when ChangeProperty reports that the stored value
            ' actually changed.
            If ChangeProperty(mAccount1, value) Then
                OnPropertyChange("Account1")
            End If
        End Set
    End Property

    Private mAccount2 As Integer
    <ALTALIOAttribute(PropertyType.Integer, "0", 70, "Konto alternativ sats")> _
    Public Property Account2() As Integer
        Get
            Return mAccount2
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mAccount2, value) Then
                OnPropertyChange("Account2")
            End If
        End Set
    End Property

    Private mFreeAccount As Integer
    <ALTALIOAttribute(PropertyType.Integer, "0", 70, "Konto fritt salg")> _
    Public Property FreeAccount() As Integer
        Get
            Return mFreeAccount
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mFreeAccount, value) Then
                OnPropertyChange("FreeAccount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to the Integer fields stores 0, the same value FetchMe uses for a missing
    ''' mapping row.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        PostingGroup.Clear()
        mAccount1 = Nothing
        mAccount2 = Nothing
        mFreeAccount = Nothing
    End Sub

    Protected Overrides Sub DeleteMe()
        Throw New NotImplementedException
    End Sub

    Protected Overrides Sub InitMe()

    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' Both SQL paths below key on the posting group, so a mapping without one is rejected
            ' before any command runs.
            If PostingGroup.ID = Nothing Then
                Throw New WarningException("Kontostyringen er ikke koblet til en hovedgruppe")
            End If
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("PostingGroupId", PostingGroup.ID)
            SqlCmd.Parameters.AddWithValue("Account1", mAccount1)
            SqlCmd.Parameters.AddWithValue("Account2", mAccount2)
            SqlCmd.Parameters.AddWithValue("FreeAccount", mFreeAccount)
            ' With no mapping ID, the row may have come from the left join with no mapping yet.
            ' The code updates by PostingGroupId first. ExecuteNonQuery returns the affected row
            ' count, and a count of 0 equals Nothing, so the insert runs only when that group has
            ' no row. This keeps one row per group.
            If mID = Nothing Then
                SqlCmd.CommandText = "Update BookingAccountMappings set Account1=@Account1, Account2=@Account2, FreeAccount=@FreeAccount where PostingGroupId=@PostingGroupId"
                If SqlCmd.ExecuteNonQuery = Nothing Then
                    SqlCmd.CommandText = "Insert into BookingAccountMappings (PostingGroupId, Account1, Account2, FreeAccount) values (@PostingGroupId, @Account1, @Account2, @FreeAccount)"
                    SqlCmd.ExecuteNonQuery()
                End If
            Else
                SqlCmd.Parameters.AddWithValue("BookingAccountMappingId", mID)
                SqlCmd.CommandText = "Update BookingAccountMappings set Account1=@Account1, Account2=@Account2, FreeAccount=@FreeAccount where BookingAccountMappingId=@BookingAccountMappingId"
                SqlCmd.ExecuteNonQuery()
            End If


            SqlCon.Close()
        Else
            Throw New WarningException("Kontostyringen er ikke gyldig")
        End If
    End Sub

    ''' <summary>
    ''' With no reader passed in, this builds the query and opens a reader with CloseConnection, so
    ''' closing the reader also closes SqlCon. ByRef hands the reader back to the caller, who can
    ''' call again to read the next row. The filter is appended raw after WHERE. Because both tables
    ''' have PostingGroupId, a filter on it must name the table.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select BookingAccountMappingId, PostingGroups.PostingGroupId, BookingAccountMappings.Account1, BookingAccountMappings.Account2, BookingAccountMappings.FreeAccount from PostingGroups left join BookingAccountMappings on PostingGroups.PostingGroupId=BookingAccountMappings.PostingGroupId"

            If filter <> "" Then
                SqlCmd.CommandText += " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' A posting group without a mapping row gives a null mapping ID here, and 0 for all
            ' three accounts below.
            If SqlReader.IsDBNull(0) Then
                mID = Nothing
            Else
                mID = SqlReader.GetInt32(0)
            End If
            If SqlReader.IsDBNull(1) Then
                PostingGroup.ID = Nothing
            Else
                PostingGroup.ID = SqlReader.GetInt32(1)
            End If

            If SqlReader.IsDBNull(2) Then
                mAccount1 = 0
            Else
                mAccount1 = SqlReader.GetInt32(2)
            End If
            If SqlReader.IsDBNull(3) Then
                mAccount2 = 0
            Else
                mAccount2 = SqlReader.GetInt32(3)
            End If
            If SqlReader.IsDBNull(4) Then
                mFreeAccount = 0
            Else
                mFreeAccount = SqlReader.GetInt32(4)
            End If

            ' Passing closeReader False keeps the reader open so the next FetchMe call continues
            ' with the following row.
            If closeReader Then
                SqlReader.Close()
            End If
            ' Freshly loaded data counts as unchanged; the empty property name signals that every
            ' property may have changed.
            SetObjectState(IObjectBase.ObjectStateEnum.Ok)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed even if closeReader is False, and Nothing
            ' converts to a False return.
            SqlReader.Close()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Searches linearly and the first mapping with the line's posting group ID wins. If none
    ''' matches, the loop ends and the function returns the Integer default, 0.
    ''' </summary>
    Public Shared Function GetAccountMapping(ByVal list As SmartList(Of BookingAccountMapping), ByVal ol As OrderLine) As Integer
        For Each m As BookingAccountMapping In list
            If m.PostingGroup.ID = ol.Article.PostingGroup.ID Then
                Return ol.Article.PostingGroup.GetVatLevel(ol.VatPercentage, m.FreeAccount, m.Account1, m.Account2)
            End If
        Next
    End Function

End Class
