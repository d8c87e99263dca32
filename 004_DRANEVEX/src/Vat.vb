' Represents a VAT rate row in the Vats table, with a name, a percentage, two account numbers and
' an external code, and persists it through the ObjectBase hooks FetchMe, SaveMe and DeleteMe.
' ValidateMe requires a name, a positive percentage and a positive AccountSale. It re-runs after
' FetchMe, InitMe, ClearMe and the setters of those three fields, and SaveMe refuses to write
' while the rate is invalid. The Percentage setter remembers the value it replaces, and SaveMe
' compares that value with the current one to raise PercentageChanged for existing records before
' writing. Inserts read back the generated VatID so that later saves update the same row.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("Name,Percentage", "Name")>
Public Class Vat
    Inherits ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Raised from SaveMe, before the database write, with the replaced and the new percentage, and
    ''' only for a record that already has an ID.
    ''' </summary>
    Public Event PercentageChanged(Sender As Vat, OldPercentage As Decimal, NewPercentage As Decimal)

    Private mName As String
    Private mPercentage As Decimal
    Private mAccountSale As Integer
    Private mSalesAccount As Integer
    Private mExternalVatCode As String
    ''' <summary>
    ''' The value Percentage held before its latest assignment; SaveMe compares it with mPercentage.
    ''' </summary>
    Private mOldPercentage As Decimal

#Region "Properties"

    <ALTALIOAttribute(PropertyType.String, "", 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 70, "Prosent")>
    Public Property Percentage() As Decimal
        Get
            Return mPercentage
        End Get
        Set(value As Decimal)
            ' Captured before every assignment, even an unchanged one: fetched at 25, set to 15,
            ' then to 12 leaves old 15 and new 12, while setting 12 twice leaves both at 12, so
            ' SaveMe raises no event.
            mOldPercentage = mPercentage
            If ChangeProperty(mPercentage, value) Then
                OnPropertyChange("Percentage")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Mva konto")>
    Public Property AccountSale() As Integer
        Get
            Return mAccountSale
        End Get
        Set(value As Integer)
            If ChangeProperty(mAccountSale, value) Then
                OnPropertyChange("AccountSale")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Tilbakefallskonto")>
    Public Property SalesAccount() As Integer
        Get
            Return mSalesAccount
        End Get
        Set(value As Integer)
            ' SalesAccount and ExternalVatCode are not checked by ValidateMe, so their setters do
            ' not call it.
            If ChangeProperty(mSalesAccount, value) Then
                OnPropertyChange("SalesAccount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Ekstern mvakode")>
    Public Property ExternalVatCode() As String
        Get
            Return mExternalVatCode
        End Get
        Set(value As String)
            If ChangeProperty(mExternalVatCode, value) Then
                OnPropertyChange("ExternalVatCode")
            End If
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Standard overrides"

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Loads the row whose VatID equals ID; an ID of 0, or an ID with no matching row, falls back
    ''' to Init just as the parameterless constructor does.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not Fetch("VatID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Copies the persisted fields directly, without Init or ValidateMe, and sets the copy to valid
    ''' with empty error text without rechecking it.
    ''' </summary>
    Public Sub New(original As Vat)
        mSqlId = "VatID"
        mIsValid = True
        mError = String.Empty
        mID = original.mID
        mName = original.mName
        mPercentage = original.mPercentage
        mAccountSale = original.mAccountSale
        mSalesAccount = original.mSalesAccount
        mExternalVatCode = original.mExternalVatCode
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The connection is opened before the command is built, and the Finally block closes it
        ' however ExecuteNonQuery ends.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cmd As SqlCommand
        cmd = SqlCon.CreateCommand()
        cmd.Parameters.AddWithValue("VatID", mID)
        cmd.CommandText = "Delete from Vats where VatID=@VatID"
        Try
            cmd.ExecuteNonQuery()
        Catch SqlEx As SqlException
            ' The foreign key warning puts the rate's percentage in the first placeholder and, in
            ' the second, the referencing table parsed from the server message.
            If SqlEx.Number = 547 Then
                ' SQL Error 547 is foreign key violation. We are trying to delete a record with a foreign key reference
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mPercentage, Database.GetTableNameFromError(SqlEx.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader it queries Vats using Filter as raw where-clause text, such as the VatID=7
    ''' built by the ID constructor; when given a reader it only reads that reader's next row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand
            cmd = SqlCon.CreateCommand()
            cmd.CommandText = "Select VatID, Name, Percentage, AccountSale, SalesAccount, ExternalVatCode from Vats"
            If Filter <> String.Empty Then cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            ' NULL text columns become empty strings and NULL numbers become 0, so ValidateMe can
            ' read mName.Length.
            mName = IsNull(SqlReader(1), String.Empty)
            mPercentage = IsNull(SqlReader(2), 0)
            mAccountSale = IsNull(SqlReader(3), 0)
            mSalesAccount = IsNull(SqlReader(4), 0)
            mExternalVatCode = IsNull(SqlReader(5), String.Empty)
            If CloseReader Then
                SqlReader.Close()
            End If
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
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
        mSqlId = "VatID"
        ' ValidateMe reads mName.Length, so the string fields must be empty rather than Nothing
        ' before it runs.
        mName = String.Empty
        mExternalVatCode = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mPercentage = Nothing
        mAccountSale = Nothing
        ' Resetting the remembered percentage to 0 keeps an old value from raising
        ' PercentageChanged on the next save.
        mOldPercentage = Nothing
        mSalesAccount = Nothing
        mExternalVatCode = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' Fires only for a saved row whose previous percentage was positive and differs, so
            ' the first assignment on a new or cleared object, whose old value is 0, never raises
            ' it. Example: fetched at 25, set to 15 and saved raises (25, 15) before the Update
            ' runs.
            If Me.mID > 0 AndAlso mOldPercentage > 0 AndAlso mOldPercentage <> mPercentage Then
                RaiseEvent PercentageChanged(Me, mOldPercentage, mPercentage)
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand
            cmd = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Percentage", mPercentage)
            cmd.Parameters.AddWithValue("AccountSale", mAccountSale)
            cmd.Parameters.AddWithValue("SalesAccount", mSalesAccount)
            cmd.Parameters.AddWithValue("ExternalVatCode", mExternalVatCode)
            If Me.mID = 0 Then
                ' OUTPUT inserted.VatID returns the new identity as a single value; ExecuteScalar
                ' reads it into mID, so the next save takes the Update branch.
                cmd.CommandText = "Insert into Vats (Name, Percentage, AccountSale, SalesAccount, ExternalVatCode) output inserted.VatID values (@Name, @Percentage, @AccountSale, @SalesAccount, @ExternalVatCode)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("VatID", Me.mID)
                cmd.CommandText = "Update Vats set Name=@Name, Percentage=@Percentage, AccountSale=@AccountSale, SalesAccount=@SalesAccount, ExternalVatCode=@ExternalVatCode where VatID=@VatID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()

        Else
            ' An invalid rate is never written; the warning carries the ValidateMe messages after
            ' a Norwegian header.
            Throw New WarningException("Mva satsen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

#End Region

#Region "Standard functions"

    Private mError As String
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Needs mName to be non-Nothing; InitMe, ClearMe and FetchMe keep it at least an empty
        ' string.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        ' Each later message starts with a line break, so several failures appear on separate
        ' lines; a percentage of 0 also fails here, so a zero-rate VAT cannot be saved.
        If mPercentage <= 0 Then
            mError &= vbCrLf & "Prosent må være et positivt tall over 0"
        End If
        If mAccountSale <= 0 Then
            mError &= vbCrLf & "Utgående mva konto er ugyldig"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Always empty: no per-column errors are reported, only the combined Error text.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#End Region
End Class
