' Represents one head-office client from the HqClients table, with its linked customer, FTP
' transfer settings, suggested-price flag and active state. It plugs into the PELLANOR.ObjectBase
' lifecycle by overriding InitMe, ClearMe, FetchMe, SaveMe and DeleteMe. Setters record changes
' through ChangeProperty and raise change notifications, and the Name setter also revalidates.
' ValidateMe keeps mError and the base validity flag in step, and SaveMe refuses to write while
' the object is invalid. The customer is built lazily, and a change to its ID marks this client
' dirty.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Name,Active", "Name")>
Public Class HqClient
  Inherits PELLANOR.ObjectBase

#Region "Members"
  Implements System.ComponentModel.IDataErrorInfo
  Private mName As String 'HqClient_Name
  ''' <summary>
  ''' Key of the linked customer as stored in the row; it is kept separately so the Customer object
  ''' is only built when asked for.
  ''' </summary>
  Private mCustomerID As Integer 'HqClient_Customer
  Private mCustomer As Customer
  Private mFtp As Boolean 'HqClient_Ftp
  Private mFileName As String 'HqClient_FileName
  Private mUserName As String 'HqClient_UserName
  Private mPassword As String 'HqClient_Password
  Private mServer As String 'HqClient_Server
  Private mSuggestedPrices As Boolean
  Private mActive As Boolean
  ''' <summary>
  ''' Validation message built by ValidateMe; empty means valid, and it is exposed through
  ''' IDataErrorInfo.Error.
  ''' </summary>
  Private mError As String

#End Region

#Region "Constructors"

  Public Sub New()
    Init()
  End Sub

#End Region

#Region "Properties"
  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Navn")>
  Public Property Name() As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      ' Revalidation and notification happen only when ChangeProperty reports that the value
      ' actually changed.
      If ChangeProperty(mName, value) Then
        ValidateMe()
        OnPropertyChange("Name")
      End If
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Hidden, , 100, "Kunde")>
  Public ReadOnly Property Customer() As Customer
    Get
      ' Built on first access from mCustomerID; the handler makes a later change of the customer's
      ' ID mark this client as changed.
      If mCustomer Is Nothing Then
        mCustomer = New Customer(mCustomerID)
        AddHandler mCustomer.IdChanged, AddressOf CustomerIDChanged
      End If
      Return mCustomer
    End Get
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Ftp")>
  Public Property Ftp As Boolean
    Get
      Return mFtp
    End Get
    Set(ByVal value As Boolean)
      If ChangeProperty(mFtp, value) Then OnPropertyChange("Ftp")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Filnavn")>
  Public Property FileName As String
    Get
      Return mFileName
    End Get
    Set(value As String)
      If ChangeProperty(mFileName, value) Then OnPropertyChange("FileName")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Brukernavn")>
  Public Property UserName As String
    Get
      Return mUserName
    End Get
    Set(Value As String)
      If ChangeProperty(mUserName, Value) Then OnPropertyChange("UserName")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, "{password}", 100, "Passord")>
  Public Property [Password] As String
    Get
      Return mPassword
    End Get
    Set(Value As String)
      If ChangeProperty(mPassword, Value) Then OnPropertyChange("Password")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Server")>
  Public Property Server As String
    Get
      Return mServer
    End Get
    Set(Value As String)
      If ChangeProperty(mServer, Value) Then OnPropertyChange("Server")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 100, "Veilpriser")>
  Public Property SuggestedPrices As Boolean
    Get
      Return mSuggestedPrices
    End Get
    Set(Value As Boolean)
      If ChangeProperty(mSuggestedPrices, Value) Then OnPropertyChange("SuggestedPrices")
    End Set
  End Property

  <ALTALIOAttribute(PropertyType.Textbox, , 50, "Aktiv")>
  Public Property Active() As Boolean
    Get
      Return mActive
    End Get
    Set(ByVal value As Boolean)
      If ChangeProperty(mActive, value) Then OnPropertyChange("Active")
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Unlike InitMe, this resets every field, including the customer key and the flags, then
  ''' revalidates, which leaves the object invalid because Name is blank.
  ''' </summary>
  Protected Overrides Sub ClearMe()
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
    Dim Cm As SqlClient.SqlCommand = SqlCon.CreateCommand
    Cm.Parameters.AddWithValue("HqClientID", mID)
    Cm.CommandText = "Delete from HqClients where HqClientID=@HqClientID"
    Try
      Cm.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' 547 is the SQL Server constraint-conflict error, raised when other rows still reference
      ' this client; it becomes a WarningException naming the referencing table, while any other
      ' SQL error is rethrown unchanged.
      If ex.Number = 547 Then
        Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' When SqlReader is Nothing, a new query runs with Filter appended as a raw where-clause, and
  ''' the reader is handed back through ByRef so the caller can pass it in again to load the
  ''' following rows one at a time; CloseConnection means closing the reader also closes SqlCon.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim Com As SqlClient.SqlCommand = SqlCon.CreateCommand
      Com.CommandText = "Select HqClientID, Name, CustomerID, Ftp, FileName, UserName, Password, Server, SuggestedPrices, Active from HqClients"
      If Filter <> "" Then Com.CommandText &= " where " & Filter
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = Com.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read = True Then
      mID = SqlReader(0)
      ' Null columns fall back to defaults: empty strings, 0 for the customer, False for the flags
      ' and True for Active.
      mName = PELLANOR.ObjectBase.IsNull(SqlReader(1), String.Empty)
      mCustomerID = PELLANOR.ObjectBase.IsNull(SqlReader(2), 0)
      mFtp = PELLANOR.ObjectBase.IsNull(SqlReader(3), False)
      mFileName = PELLANOR.ObjectBase.IsNull(SqlReader(4), String.Empty)
      mUserName = PELLANOR.ObjectBase.IsNull(SqlReader(5), String.Empty)
      mPassword = PELLANOR.ObjectBase.IsNull(SqlReader(6), String.Empty)
      mServer = PELLANOR.ObjectBase.IsNull(SqlReader(7), String.Empty)
      mSuggestedPrices = PELLANOR.ObjectBase.IsNull(SqlReader(8), False)
      mActive = PELLANOR.ObjectBase.IsNull(SqlReader(9), True)
      ' A Customer that is already built is repointed at the new key, so it does not keep showing
      ' the previous client's customer.
      If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID

      ' After loading, the object counts as loaded and unchanged, is revalidated, and listeners
      ' get an ID change plus a change notice for all properties.
      SetObjectState(IObjectBase.ObjectStateEnum.osLoaded)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      OnPropertyChange(String.Empty)
      Return True
    Else
      ' No more rows: the reader is closed and False is returned.
      SqlReader.Close()
      Return False
    End If
  End Function

  ''' <summary>
  ''' Sets only the strings and Active; the customer key and the Boolean flags keep their type
  ''' defaults of 0 and False.
  ''' </summary>
  Protected Overrides Sub InitMe()
    mName = String.Empty
    mFileName = String.Empty
    mUserName = String.Empty
    mPassword = String.Empty
    mServer = String.Empty
    mActive = True
    ValidateMe()
  End Sub

  Protected Overrides Sub SaveMe()
    If IsValid = True Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("Name", mName)
      cmd.Parameters.AddWithValue("CustomerID", PELLANOR.ObjectBase.IsNullIDDB(mCustomer, mCustomerID))
      cmd.Parameters.AddWithValue("Ftp", mFtp)
      cmd.Parameters.AddWithValue("FileName", mFileName)
      cmd.Parameters.AddWithValue("UserName", mUserName)
      cmd.Parameters.AddWithValue("Password", mPassword)
      cmd.Parameters.AddWithValue("Server", mServer)
      cmd.Parameters.AddWithValue("SuggestedPrices", mSuggestedPrices)
      cmd.Parameters.AddWithValue("Active", mActive)

      If mID = 0 Then
        ' OUTPUT inserted.HqClientID returns the generated key, which ExecuteScalar reads, so the
        ' new ID is set without a second query.
        cmd.CommandText = "Insert into HqClients (Name, CustomerID, Ftp, FileName, UserName, Password, Server, SuggestedPrices, Active) output inserted.HqClientID values (@Name, @CustomerID, @Ftp, @FileName, @UserName, @Password, @Server, @SuggestedPrices, @Active)"
        ChangeProperty(mID, System.Convert.ToInt32(cmd.ExecuteScalar()))
        OnIdChanged()
      Else
        cmd.Parameters.AddWithValue("HqClientID", mID)
        cmd.CommandText = "Update HqClients set Name=@Name, CustomerID=@CustomerID, Ftp=@Ftp, FileName=@FileName, UserName=@UserName, Password=@Password, Server=@Server, SuggestedPrices=@SuggestedPrices, Active=@Active where HqClientID=@HqClientID"
        cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      ' Invalid objects are never written; the warning carries the current validation message.
      Throw New WarningException("Klient er ikke gyldig" & ControlChars.NewLine & mError)
    End If
  End Sub

  Private Sub ValidateMe()
    mError = String.Empty
    If mName = String.Empty Then
      mError = "Navn kan ikke være blankt"
    End If
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  ''' <summary>
  ''' Raised by the lazily created Customer when its ID changes, so the client is flagged dirty and
  ''' must be saved to keep the new customer.
  ''' </summary>
  Private Sub CustomerIDChanged(sender As Object, e As PELLANOR.IdChangedEventArgs)
    SetIsChanged(True)
    SetObjectState(IObjectBase.ObjectStateEnum.osDirty)
    OnPropertyChange(String.Empty)
  End Sub

#End Region

#Region "ErrorHandling"
  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Always empty, so no per-column errors are reported; only Error carries the message.
  ''' </summary>
  Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

#End Region

End Class
