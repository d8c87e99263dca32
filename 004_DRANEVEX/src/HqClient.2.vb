' Holds one row of the HqClients table: a named client with an optional link to a Customer,
' transfer settings (FTP flag, file name, user name, password, server), a suggested-prices flag
' and an active flag. It follows the PELLANOR.ObjectBase life cycle: InitMe and ClearMe set
' defaults, FetchMe loads a row, SaveMe inserts or updates, and DeleteMe removes. The related
' Customer is created lazily from the stored CustomerID, and its IdChanged event flags this client
' as modified, so picking another customer through that object counts as an edit. Only the name is
' validated, and that result gates SaveMe.
Imports System.ComponentModel
Imports System.Data.SqlClient

<PELLANOR.ALTALIOClassAttribute("Name,Active", "Name")> _
Public Class HqClient
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    Public Sub New()
        MyBase.Init()
    End Sub

    Private mName As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Navn")> _
           Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Name is the only validated field, so only this setter reruns ValidateMe; the other
            ' setters just record the change and notify.
            If MyBase.ChangeProperty(mName, value) Then
                ValidateMe()
                MyBase.OnPropertyChange("Name")
            End If
        End Set
    End Property


    Private mCustomerID As Integer
    Private mCustomer As Customer
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Kunde")> _
           Public ReadOnly Property Customer() As Customer
        Get
            ' Built on first access from mCustomerID, which is 0 when no customer is linked. The
            ' handler keeps this client's changed state in step when the customer object moves to
            ' another ID.
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                AddHandler mCustomer.IdChanged, AddressOf CustomerIDChanged
            End If
            Return mCustomer
        End Get
    End Property


    Private mFtp As Boolean
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Ftp")> _
           Public Property Ftp() As Boolean
        Get
            Return mFtp
        End Get
        Set(ByVal value As Boolean)
            ' ChangeProperty returning True gates the notification, so assigning the value already
            ' held raises nothing.
            If MyBase.ChangeProperty(mFtp, value) Then
                MyBase.OnPropertyChange("Ftp")
            End If
        End Set
    End Property

    Private mFileName As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Filnavn")> _
           Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mFileName, value) Then
                MyBase.OnPropertyChange("FileName")
            End If
        End Set
    End Property


    Private mUserName As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Brukernavn")> _
           Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mUserName, value) Then
                MyBase.OnPropertyChange("UserName")
            End If
        End Set
    End Property


    Private mPassword As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "{password}", 100, "Passord")> _
           Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mPassword, value) Then
                MyBase.OnPropertyChange("Password")
            End If
        End Set
    End Property

    Private mServer As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Server")> _
           Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mServer, value) Then
                MyBase.OnPropertyChange("Server")
            End If
        End Set
    End Property


    Private mSuggestedPrices As Boolean
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 100, "Veilpriser")> _
           Public Property SuggestedPrices() As Boolean
        Get
            Return mSuggestedPrices
        End Get
        Set(ByVal value As Boolean)
            If MyBase.ChangeProperty(mSuggestedPrices, value) Then
                MyBase.OnPropertyChange("SuggestedPrices")
            End If
        End Set
    End Property

    Private mActive As Boolean
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 50, "Aktiv")> _
           Public Property Active() As Boolean
        Get
            Return mActive
        End Get
        Set(ByVal value As Boolean)
            If MyBase.ChangeProperty(mActive, value) Then
                MyBase.OnPropertyChange("Active")
            End If
        End Set
    End Property


    Protected Overrides Sub ClearMe()

        ' Active defaults to True and every text field to empty. ValidateMe at the end leaves a
        ' cleared client invalid until a name is set.
        mName = String.Empty
        mCustomerID = 0
        mFtp = False
        mFileName = String.Empty
        mUserName = String.Empty
        mActive = True
        mPassword = String.Empty
        mSuggestedPrices = False
        mServer = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("HqClientID", mID)

        Cmd.CommandText = "Delete from HqClients where HqClientID=@HqClientID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 547 Then
                ' Error 547 is a constraint conflict. The client has no number, so an empty string
                ' fills the slot the shared message uses for one.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' The column order here must match the ordinals read below, from 0 for the key through
            ' 9 for Active.
            Cmd.CommandText = "Select HqClientID, Name, CustomerID, Ftp, FileName, UserName, Password, Server, SuggestedPrices, Active from HqClients"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then

            ' Every column except the key passes through IsNull with a fallback, so NULL gives an
            ' empty string, 0 or False, and a NULL Active counts as True.
            mID = SqlReader(0)
            mName = IsNull(SqlReader(1), String.Empty)
            mCustomerID = IsNull(SqlReader(2), 0)
            mFtp = IsNull(SqlReader(3), False)
            mFileName = IsNull(SqlReader(4), String.Empty)
            mUserName = IsNull(SqlReader(5), String.Empty)
            mPassword = IsNull(SqlReader(6), String.Empty)
            mServer = IsNull(SqlReader(7), String.Empty)
            mSuggestedPrices = IsNull(SqlReader(8), False)

            mActive = IsNull(SqlReader(9), True)


            ' A Customer object that was already created is pointed at the loaded customer ID.
            ' This happens before the state is reset below, so if CustomerIDChanged fires in
            ' response, the modified flag it sets is cleared again.
            If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID

            ' The loaded row is marked original and unchanged, revalidated, and announced with an
            ' empty property name covering the whole object.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Original)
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

    Protected Overrides Sub InitMe()

        ' Strings start empty rather than Nothing, so ValidateMe's comparison and the save
        ' parameters get real strings. Active starts True, as in ClearMe.
        mName = String.Empty
        mFileName = String.Empty
        mUserName = String.Empty
        mPassword = String.Empty
        mServer = String.Empty
        mActive = True
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()


            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            ' The customer column value comes from IsNullIDDB, which is given both the cached
            ' Customer object and the stored mCustomerID.
            Cmd.Parameters.AddWithValue("CustomerID", PELLANOR.ObjectBase.IsNullIDDB(mCustomer, mCustomerID))
            Cmd.Parameters.AddWithValue("Ftp", mFtp)
            Cmd.Parameters.AddWithValue("FileName", mFileName)
            Cmd.Parameters.AddWithValue("UserName", mUserName)
            Cmd.Parameters.AddWithValue("Password", mPassword)
            Cmd.Parameters.AddWithValue("Server", mServer)
            Cmd.Parameters.AddWithValue("SuggestedPrices", mSuggestedPrices)
            Cmd.Parameters.AddWithValue("Active", mActive)
            ' A nonzero mID means the row exists and is updated; zero means it is inserted.
            If mID Then
                ' Update
                Cmd.Parameters.AddWithValue("HqClientID", mID)
                Cmd.CommandText = "Update HqClients set Name=@Name, CustomerID=@CustomerID, Ftp=@Ftp, FileName=@FileName, UserName=@UserName, Password=@Password, Server=@Server, SuggestedPrices=@SuggestedPrices, Active=@Active where HqClientID=@HqClientID"
                Cmd.ExecuteNonQuery()
            Else
                ' New Record
                Cmd.CommandText = "Insert into HqClients (Name, CustomerID, Ftp, FileName, UserName, Password, Server, SuggestedPrices, Active) output inserted.HqClientID values (@Name, @CustomerID, @Ftp, @FileName, @UserName, @Password, @Server, @SuggestedPrices, @Active)"
                ' The new HqClientID returned by the insert's OUTPUT clause becomes this object's
                ' ID, so the next save updates.
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnIdChanged()
            End If
            SqlCon.Close()
        Else
            ' An invalid client is not written, and the exception carries the validation text
            ' after a line break.
            Throw New WarningException("Klient er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub
    Private mError As String

    Private Sub ValidateMe()

        mError = String.Empty

        If mName = String.Empty Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Private Sub CustomerIDChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
        ' Runs when the linked Customer's ID changes. The client is flagged as changed and
        ' modified, and an empty property name refreshes the whole object for listeners.
        MyBase.SetIsChanged(True)
        MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Modified)
        MyBase.OnPropertyChange(String.Empty)
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are not reported; only Error carries validation text.
            Return String.Empty
        End Get
    End Property

End Class
