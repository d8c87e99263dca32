' Maps one row of the OrderLineRules table onto an editable object with change notification and
' validation, built on the ObjectBase lifecycle. Constructors give a blank object, load one by ID,
' or copy another instance. FetchMe fills the fields from a reader, SaveMe inserts or updates, and
' DeleteMe removes the row. Setters go through ChangeProperty, so only a real change raises a
' notification. ValidateMe keeps mError and IsValid in step; SaveMe checks them before writing,
' and IDataErrorInfo exposes them.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
<PELLANOR.ALTALIOClassAttribute("ID,Name,UseAlternativePrice,ReducedVat,SortOrder", "Name", "Ordrelinjeregel", "Ordrelinjeregler")>
Public Class OrderLineRule
    Inherits ObjectBase
    Implements IDataErrorInfo

    Dim mName As String
    Dim mUseAlternativePrice As Boolean
    ''' <summary>
    ''' mCheckValidity is loaded and saved like the other fields, although the class attribute's
    ''' column list does not name it.
    ''' </summary>
    Dim mCheckValidity As Boolean
    Dim mReducedVat As Boolean
    Dim mSortOrder As Integer
    ''' <summary>
    ''' Holds the message from the last ValidateMe run; an empty string means the object is valid.
    ''' </summary>
    Dim mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the database. A nonzero ID with no matching row also falls back to
        ' Init, so the caller gets a blank object rather than an exception. For example, New(7)
        ' calls Fetch with the filter "OrderLineRuleID=7".
        If ID = 0 OrElse Not Fetch("OrderLineRuleID=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

    Public Sub New(ByVal original As OrderLineRule)
        ' Init and ValidateMe are not run here, so mSqlId and mIsValid are set by hand and the
        ' field values are copied directly from the other instance.
        mSqlId = "OrderLineRuleID"
        mIsValid = True
        mError = String.Empty
        mID = original.mID
        mName = original.mName
        mUseAlternativePrice = original.mUseAlternativePrice
        mCheckValidity = original.mCheckValidity
        mReducedVat = original.mReducedVat
        mSortOrder = original.mSortOrder
    End Sub

    <ALTALIOAttribute(, , 100, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' ChangeProperty returns True only when the value differs, so assigning the same name
            ' neither revalidates nor notifies. Name is the only setter that revalidates, because
            ' validation looks only at Name.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Alternativ pris")>
    Public Property UseAlternativePrice() As Boolean
        Get
            Return mUseAlternativePrice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUseAlternativePrice, value) Then
                OnPropertyChange("UseAlternativePrice")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Alternativ mva")>
    Public Property ReducedVat() As Boolean
        Get
            Return mReducedVat
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mReducedVat, value) Then
                OnPropertyChange("ReducedVat")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, , 100, "Sjekk gyldighet")>
    Public Property CheckValidity() As Boolean
        Get
            Return mCheckValidity
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mCheckValidity, value) Then
                OnPropertyChange("CheckValidity")
            End If
        End Set
    End Property
    <ALTALIOAttribute(, , 70, "Sorter.")>
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mSortOrder, value) Then
                OnPropertyChange("SortOrder")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        ' Resets every field except mID. The emptied Name makes the object invalid until a name is
        ' set.
        mName = String.Empty
        mUseAlternativePrice = False
        mCheckValidity = False
        mReducedVat = False
        mSortOrder = 0
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderLineRuleID", mID)
        SqlCmd.CommandText = "Delete from OrderLineRules where OrderLineRuleID=@OrderLineRuleID"

        ' The connection is opened only when closed, and the Finally block closes it whether or
        ' not the delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch sqlEx As SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error. It becomes a WarningException naming
            ' this rule and the referencing table taken from the message; any other SQL error is
            ' rethrown unchanged.
            If sqlEx.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(sqlEx.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in, the method builds its own select and appends Filter as a raw
        ' WHERE clause. CloseConnection makes closing the reader close the connection too.
        If SqlReader Is Nothing Then
            Dim SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "select OrderLineRuleID, Name, UseAlternativePrice, CheckValidity, ReducedVat, SortOrder from OrderLineRules"
            If Filter <> String.Empty Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read = True Then
            ' Ordinals 0 to 5 follow the select's column order, so the two must change together.
            ' IsNull replaces database nulls with defaults, but SortOrder is read with GetInt32
            ' and gets no default.
            mID = CType(SqlReader(0), Integer)
            mName = PELLANOR.ObjectBase.IsNull(SqlReader(1), String.Empty)
            mUseAlternativePrice = PELLANOR.ObjectBase.IsNull(SqlReader(2), False)
            mCheckValidity = PELLANOR.ObjectBase.IsNull(SqlReader(3), False)
            mReducedVat = PELLANOR.ObjectBase.IsNull(SqlReader(4), False)
            mSortOrder = SqlReader.GetInt32(5)
            ' When CloseReader is False, a caller's shared reader stays open so the next FetchMe
            ' call can read the next row.
            If CloseReader Then SqlReader.Close()
            ' The freshly loaded object is marked unchanged and Active, then validated. The empty
            ' property name signals that every property changed.
            SetIsChanged(False)
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Active)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is found, the reader is closed whatever CloseReader says, and False lets
            ' the ID constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "OrderLineRuleID"
        mName = String.Empty
        ValidateMe()

    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid object is never written; the warning carries the current mError text.
        If IsValid = False Then
            Throw New ComponentModel.WarningException("Ordrelinjeregel er ikke gyldig" & vbCrLf & mError)
        End If

        Dim SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("Name", mName)
        SqlCmd.Parameters.AddWithValue("UseAlternativePrice", mUseAlternativePrice)
        SqlCmd.Parameters.AddWithValue("CheckValidity", mCheckValidity)
        SqlCmd.Parameters.AddWithValue("ReducedVat", mReducedVat)
        SqlCmd.Parameters.AddWithValue("SortOrder", mSortOrder)

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        ' An mID of 0 means the row was never saved. OUTPUT inserted.OrderLineRuleID makes
        ' ExecuteScalar return the new key, which is stored and announced through OnIdChanged. The
        ' ID parameter is added only for the update branch.
        If mID = 0 Then
            SqlCmd.CommandText = "Insert into OrderLineRules (Name, UseAlternativePrice, CheckValidity, ReducedVat, SortOrder) " &
                "output inserted.OrderLineRuleID " &
                "values (@Name, @UseAlternativePrice, @CheckValidity, @ReducedVat, @SortOrder)"
            ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
            OnIdChanged()
        Else
            SqlCmd.Parameters.AddWithValue("OrderLineRuleID", mID)
            SqlCmd.CommandText = "Update OrderLineRules set Name=@Name, UseAlternativePrice=@UseAlternativePrice, CheckValidity=@CheckValidity, ReducedVat=@ReducedVat, SortOrder=@SortOrder " &
                "where OrderLineRuleID=@OrderLineRuleID"

            SqlCmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

    Private Sub ValidateMe()
        mError = String.Empty
        If mName = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If

        ' Hvis fejlbeskrivelsen stadig er tom er objektet OK.
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported, so binding shows problems only through Error.
            Return String.Empty
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Anything that formats the object with ToString, such as a list or combo box, shows the
        ' rule's name.
        Return mName
    End Function
End Class
