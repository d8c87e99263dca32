' Represents one VAT rate from the Vats table (name, percentage, two account numbers and an
' external code) as an ObjectBase-derived object with the same Init, Clear, Fetch, Save and Delete
' hooks. It can be created blank, loaded by ID, or copied field by field from another Vat. The
' Percentage setter records the prior value, and SaveMe raises PercentageChanged before updating a
' stored row whose percentage moved from a positive value. Inserts read the new VatID back through
' an OUTPUT clause so the object switches to update mode.
Imports PELLANOR

<ALTALIOClassAttribute("Name,Percentage", "Name")>
Public Class Vat
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region "Internal variables"
    Private mError As String
    Private mName As String
    Private mPercentage As Decimal
    Private mAccountSale As Integer
    Private mSalesAccount As Integer
    Private mExternalVatCode As String
    ''' <summary>
    ''' The percentage as it was before the latest Percentage assignment; SaveMe compares it with
    ''' mPercentage.
    ''' </summary>
    Private mOldPercentage As Decimal
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by SaveMe before the database write, carrying the old and new percentage.
    ''' </summary>
    Public Event PercentageChanged(Sender As Vat, OldPercentage As Decimal, NewPercentage As Decimal)
#End Region

#Region "Constructors and Init"
    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ID As Integer)
        ' OrElse skips the lookup when ID is 0; when the lookup returns False, the object falls
        ' back to MyBase.Init as a blank VAT rate.
        If ID = 0 OrElse Fetch("VatID=" & ID) = False Then
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Copies the stored fields directly and marks the copy valid without calling ValidateMe.
    ''' mOldPercentage is not copied and stays 0, so SaveMe raises no PercentageChanged for the copy
    ''' until Percentage is assigned again.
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
#End Region

    ' The Properties
#Region "Properties"

#Region "Name"
    <ALTALIOAttribute(PropertyType.Text, "", 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' An unchanged name returns early with no notification or revalidation.
            If Not ChangeProperty(mName, value) Then Return
            OnPropertyChange("Name")
            ValidateMe()
        End Set
    End Property
#End Region

#Region "Percentage"
    <ALTALIOAttribute(PropertyType.Text, "", 70, "Prosent")>
    Public Property Percentage() As Decimal
        Get
            Return mPercentage
        End Get
        Set(Value As Decimal)
            ' It is captured before ChangeProperty, so any assignment overwrites it. For example,
            ' changing 25 to 15 leaves mOldPercentage at 25, but assigning 15 again afterwards
            ' sets it to 15, and SaveMe then sees no change.
            mOldPercentage = mPercentage
            If ChangeProperty(mPercentage, Value) = True Then
                OnPropertyChange("Percentage")
                ValidateMe()
            End If
        End Set
    End Property
#End Region

#Region "AccountSale"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Mva konto")>
    Public Property AccountSale() As Integer
        Get
            Return mAccountSale
        End Get
        Set(value As Integer)
            If Not ChangeProperty(mAccountSale, value) Then Return
            OnPropertyChange("AccountSale")
            ValidateMe()
        End Set
    End Property
#End Region

#Region "SalesAccount"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Tilbakefallskonto")>
    Public Property SalesAccount() As Integer
        Get
            Return mSalesAccount
        End Get
        Set(value As Integer)
            ' No ValidateMe call here, because ValidateMe does not check the sales account or the
            ' external code.
            If Not ChangeProperty(mSalesAccount, value) Then Return
            OnPropertyChange("SalesAccount")
        End Set
    End Property
#End Region

#Region "ExternalVatCode"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Ekstern mvakode")>
    Public Property ExternalVatCode() As String
        Get
            Return mExternalVatCode
        End Get
        Set(value As String)
            If Not ChangeProperty(mExternalVatCode, value) Then Return
            OnPropertyChange("ExternalVatCode")
        End Set
    End Property
#End Region

#End Region

#Region "Methods"
    Protected Overrides Sub DeleteMe()
        ' The connection is opened before the command is built; the Finally still closes it on
        ' both success and failure.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        sqlCmd.Parameters.AddWithValue("VatID", mID)
        sqlCmd.CommandText = "Delete from Vats where VatID=@VatID"

        Try
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' The same foreign-key handling as other entities, except that the percentage
                ' fills the first placeholder of the localized message.
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mPercentage, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' Either it runs its own select with Filter appended verbatim, or it continues a reader
        ' passed in by the caller. It returns False and closes the reader when no row is left.
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            sqlCmd.CommandText = "Select VatID, Name, Percentage, AccountSale, SalesAccount, ExternalVatCode from Vats"
            If Filter <> String.Empty Then sqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read = True Then
            mID = SqlReader.Item(0)
            mName = IsNull(SqlReader.Item(1), String.Empty)
            ' A null percentage becomes 0, which ValidateMe rejects, so such a row loads as
            ' invalid.
            mPercentage = IsNull(SqlReader.Item(2), 0)
            mAccountSale = IsNull(SqlReader.Item(3), 0)
            mSalesAccount = IsNull(SqlReader.Item(4), 0)
            mExternalVatCode = IsNull(SqlReader.Item(5), String.Empty)

            If CloseReader = True Then SqlReader.Close()

            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.State_Exists)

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
        mName = String.Empty
        mExternalVatCode = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ' Nothing assigned to a Decimal is 0, so a cleared rate fails the percentage rule.
        mPercentage = Nothing
        mAccountSale = 0
        mOldPercentage = Nothing
        mSalesAccount = 0
        mExternalVatCode = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid = True Then
            ' The event fires only for an already stored rate (mID above 0) whose previous
            ' percentage was positive and differs. For example, stored 25 changed to 15 raises
            ' (25, 15) before the update runs.
            If mID > 0 AndAlso mOldPercentage > 0 AndAlso mOldPercentage <> mPercentage Then RaiseEvent PercentageChanged(Me, mOldPercentage, mPercentage)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()

            sqlCmd.Parameters.AddWithValue("Name", mName)
            sqlCmd.Parameters.AddWithValue("Percentage", mPercentage)
            sqlCmd.Parameters.AddWithValue("AccountSale", mAccountSale)
            sqlCmd.Parameters.AddWithValue("SalesAccount", mSalesAccount)
            sqlCmd.Parameters.AddWithValue("ExternalVatCode", mExternalVatCode)

            If mID = 0 Then
                'New object
                sqlCmd.CommandText = "Insert into Vats (Name, Percentage, AccountSale, SalesAccount, ExternalVatCode) output inserted.VatID " _
                                  & "values (@Name, @Percentage, @AccountSale, @SalesAccount, @ExternalVatCode)"
                ' The OUTPUT clause returns the generated VatID as the scalar result; storing it
                ' in mID makes later saves take the update branch.
                ChangeProperty(mID, Convert.ToInt32(sqlCmd.ExecuteScalar()))
                OnIdChanged()
            Else
                sqlCmd.Parameters.AddWithValue("VatID", mID)
                sqlCmd.CommandText = "Update Vats set Name=@Name, Percentage=@Percentage, AccountSale=@AccountSale, SalesAccount=@SalesAccount, " _
                                  & "ExternalVatCode=@ExternalVatCode where VatID=@VatID"
                sqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Mva satsen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Each failed rule appends its own message. For example, an empty name, percentage 25 and
    ''' AccountSale 0 give the name message followed by a line break and the account message, and
    ''' IsValid False.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If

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

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string, so callers get errors only through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region
End Class
