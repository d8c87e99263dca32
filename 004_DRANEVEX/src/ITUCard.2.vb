' Maps one row of the ITUCards table to an editable object that can be loaded, saved and deleted
' through the inherited SQL connection. The constructors load a card by ITUCardID or by BBSID
' through FetchMe, and fall back to Init when the ID is zero or no row matches. Setters record
' changes and rerun ValidateMe, which keeps its messages in mError and exposes them through
' IDataErrorInfo.Error. SaveMe will not write while the card is invalid, and an insert returns the
' new key so the saved card carries its ITUCardID.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient

<ALTALIOClassAttribute("BBSID,Name", "BBSID")>
Public Class ITUCard
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable
    Private mSpecifyNameOnCashJournal As Boolean
    Private mName As String
    Private mDescription As String
    Private mBBSID As Integer
    Private mAccount As Integer
    Private mShowOnCashSpesification As Boolean
    ''' <summary>
    ''' Holds the messages from the last ValidateMe run and is empty when the card is valid; Error
    ''' returns it and SaveMe appends it to its exception text.
    ''' </summary>
    Private mError As String

    Public Sub New()
        Mybase.New()
        Me.Init()
    End Sub

    ''' <summary>
    ''' A nonzero ID counts as True here. When FetchMe finds the row the constructor returns early,
    ''' so Init runs only for ID zero or a missing row, which gives a blank card.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        Mybase.New()
        If ID Then
            If Me.FetchMe(Nothing, "ITUCardID=" & ID, True) Then Exit Sub
        End If
        Me.Init()
    End Sub

    ''' <summary>
    ''' The flag picks the column the ID is matched against: New(5, True) loads the row with
    ''' BBSID=5, and New(5, False) loads the row with ITUCardID=5.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal BBSID As Boolean)
        Mybase.New()
        If BBSID Then
            If ID Then
                If Me.FetchMe(Nothing, "BBSID=" & ID, True) Then Exit Sub
            End If
        Else
            If ID Then
                If Me.FetchMe(Nothing, "ITUCardID=" & ID, True) Then Exit Sub
            End If
        End If
        Me.Init()
    End Sub

    Public Property Name() As String
        Get
            Return Me.mName
        End Get
        Set(ByVal value As String)
            ' Validation reruns only when ChangeProperty reports a change. Name and BBSID are the
            ' fields ValidateMe checks, so editing them can flip IsValid.
            If Me.ChangeProperty(Me.mName, value) Then
                Me.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Return Me.mDescription
        End Get
        Set(ByVal value As String)
            If Me.ChangeProperty(Me.mDescription, value) Then Me.OnPropertyChange("Description")
        End Set
    End Property
    Public Property BBSID() As Integer
        Get
            Return Me.mBBSID
        End Get
        Set(ByVal value As Integer)
            If Me.ChangeProperty(Me.mBBSID, value) Then
                Me.OnPropertyChange("BBSID")
                ValidateMe()
            End If
        End Set
    End Property
    Public Property Account() As Integer
        Get
            Return Me.mAccount
        End Get
        Set(ByVal value As Integer)
            If Me.ChangeProperty(Me.mAccount, value) Then
                Me.OnPropertyChange("Account")
                ValidateMe()
            End If
        End Set
    End Property
    Public Property ShowOnCashSpesification() As Boolean
        Get
            Return Me.mShowOnCashSpesification
        End Get
        Set(ByVal value As Boolean)
            If Me.ChangeProperty(Me.mShowOnCashSpesification, value) Then
                Me.OnPropertyChange("ShowOnCashSpesification")
            End If
        End Set
    End Property
    Public Property SpecifyNameOnCashJournal() As Boolean
        Get
            Return mSpecifyNameOnCashJournal
        End Get
        Set(ByVal value As Boolean)
            If Me.ChangeProperty(Me.mSpecifyNameOnCashJournal, value) Then
                Me.OnPropertyChange("SpecifyNameOnCashJournal")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The connection is opened if it is closed and is always closed in Finally. SQL Server error
    ''' 547 is a constraint violation, such as another table still referencing this card. It becomes
    ''' a WarningException naming the card and the referencing table, and other SQL errors propagate
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
        Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ITUCardID", Me.mID)
        SqlCmd.CommandText = "delete from ITUCards where ITUCardID=@ITUCardID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch e As SqlException
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.mName, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            Me.SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, this builds the query, appends Filter as raw SQL text and opens a
    ''' reader that closes the connection when the reader closes. A reader supplied by the caller is
    ''' instead advanced by one row, so passing CloseReader False lets several cards load from one
    ''' query.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ITUCardID, Name, BBSID, Account, Description, ShowOnCashSpesification, SpecifyNameOnCashJournal from ITUCards"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Me.mID = SqlReader(0)
            ' Database nulls become empty strings, zero or False, which keeps mName non-null for
            ' ValidateMe and CompareTo.
            Me.mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            Me.mBBSID = ObjectBase.IsNull(SqlReader(2), 0)
            Me.mAccount = ObjectBase.IsNull(SqlReader(3), 0)
            Me.mDescription = ObjectBase.IsNull(SqlReader(4), String.Empty)
            Me.mShowOnCashSpesification = ObjectBase.IsNull(SqlReader(5), False)
            Me.mSpecifyNameOnCashJournal = ObjectBase.IsNull(SqlReader(6), False)
            If CloseReader Then SqlReader.Close()
            ' The card is marked original and unchanged so the loaded values do not count as
            ' pending edits. Validation then runs on the loaded data before listeners hear of the
            ' new ID and values.
            Me.SetObjectState(IObjectBase.ObjectStateEnum.Original)
            Me.SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            Me.OnPropertyChange("")
            Return True
        Else
            ' With no row, the reader is closed whatever CloseReader says, and False lets the
            ' constructors fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' An invalid card is rejected before any database work, and the stored messages go into the
    ''' exception.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If Me.IsValid = False Then Throw New WarningException("Korttypen er ikke gyldig" & ControlChars.NewLine & mError)
        If Me.SqlCon.State = ConnectionState.Closed Then Me.SqlCon.Open()
        Dim SqlCmd As SqlCommand = Me.SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("Name", Me.mName)
        SqlCmd.Parameters.AddWithValue("BBSID", Me.mBBSID)
        SqlCmd.Parameters.AddWithValue("Account", Me.mAccount)
        SqlCmd.Parameters.AddWithValue("Description", Me.mDescription)
        SqlCmd.Parameters.AddWithValue("ShowOnCashSpesification", Me.mShowOnCashSpesification)
        SqlCmd.Parameters.AddWithValue("SpecifyNameOnCashJournal", Me.mSpecifyNameOnCashJournal)
        ' ID zero means the card is not yet stored. The output clause returns the generated
        ' ITUCardID, which becomes mID so later saves take the update branch.
        If Me.mID = 0 Then
            SqlCmd.CommandText = "Insert into ITUCards (Name, BBSID, Account, Description, ShowOnCashSpesification, SpecifyNameOnCashJournal) output inserted.ITUCardID Values (@Name, @BBSID, @Account, @Description, @ShowOnCashSpesification, @SpecifyNameOnCashJournal)"
            Me.ChangeProperty(Me.mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
            Me.OnIdChanged()
        Else
            ' The key parameter is added only here because the insert does not use it.
            SqlCmd.Parameters.AddWithValue("ITUCardID", Me.mID)
            SqlCmd.CommandText = "Update ITUCards set Name=@Name, BBSID=@BBSID, Account=@Account, Description=@Description, ShowOnCashSpesification=@ShowOnCashSpesification, SpecifyNameOnCashJournal=@SpecifyNameOnCashJournal where ITUCardID=@ITUCardID"
            SqlCmd.ExecuteNonQuery()
        End If
        Me.SqlCon.Close()
    End Sub

    ''' <summary>
    ''' Both checks always run and their messages are joined, so a card with an empty name and BBSID
    ''' 0 gets both texts in mError and is invalid.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mBBSID = 0 Then mError &= "BBSID kan ikke være blank"
        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        Me.mSqlId = "ITUCardsID"
        Me.mName = String.Empty
        Me.mDescription = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        Me.mName = String.Empty
        ' Assigning Nothing to an Integer gives 0, which ValidateMe treats as a missing BBSID.
        Me.mBBSID = Nothing
        Me.mDescription = String.Empty
        Me.mSpecifyNameOnCashJournal = False
        Me.mAccount = 0
        ValidateMe()
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' This always returns an empty string, so bindings see no per-column errors and every message
    ''' comes through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Cards are ordered by name using String.CompareTo, and obj must be an ITUCard.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim u As ITUCard = obj
        Return Me.mName.CompareTo(u.mName)
    End Function

    Public Overrides Function ToString() As String
        Return Me.mName
    End Function

End Class
