' Keeps one row of the ValidGiftCards table, holding a gift card number, a name and a customer id,
' as an ObjectBase. Construction either initializes an empty object or loads a row by id through
' FetchMe. SaveMe inserts when mID is 0 and updates otherwise, and DeleteMe removes the row. Every
' SQL call opens SqlCon on demand and closes it afterwards. The linked Customer is loaded lazily
' from a cache and watched for id changes, which mark this object as changed. Validation only
' requires a non-empty gift card number.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("GiftCardNo,Name,Customer.CustomerNo,Customer.Name", "GiftCardNo", "Gyldig gavekort", "Gyldige gavekort")>
Public Class ValidGiftCard
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

    Private mGiftCardNo As String
    Private mName As String
    Private mCustomerId As Integer
    Private mCustomer As Customer

    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' A nonzero ID converts to True. When FetchMe finds no matching row, the object falls back
        ' to a fresh Init.
        If ID Then
            With Me
                If .FetchMe(Nothing, "ValidGiftCardId=" & ID, True) Then

                Else
                    MyBase.Init()
                End If
            End With
        Else
            MyBase.Init()
        End If
    End Sub
    ''' <summary>
    ''' Name is set through its property after Init, so it goes through ChangeProperty and raises
    ''' its change notification.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

    <ALTALIOAttribute(PropertyType.Str, "", 100, "Gavekortnr.")>
    Public Property GiftCardNo As String
        Get
            Return mGiftCardNo
        End Get
        Set(ByVal Value As String)
            ' Only an actual change raises the notification and revalidates. Name does not
            ' revalidate because validation ignores it.
            If ChangeProperty(mGiftCardNo, Value) Then
                OnPropertyChange("GiftCardNo")
                ValidateMe()
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Str, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Obj, "", 100, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' The handler is attached only when the customer is first loaded. Later loads update
            ' that same instance's ID instead of replacing it, so a single subscription stays in
            ' place.
            If mCustomer Is Nothing Then
                mCustomer = Cache(Of Customer).GetID(mCustomerId)
                AddHandler mCustomer.IdChanged, AddressOf LinkedPropertyIDChanged
            End If
            Return mCustomer
        End Get
    End Property
    Protected Overrides Sub DeleteMe()
        Dim Com As SqlCommand
        Com = SqlCon.CreateCommand
        Com.Parameters.AddWithValue("ValidGiftCardId", mID)
        Com.CommandText = "Delete from ValidGiftCards where ValidGiftCardId=@ValidGiftCardId"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Com.ExecuteNonQuery()
        Catch ex As SqlException
            ' Error number 547 becomes a WarningException built from mName and the table name that
            ' Database.GetTableNameFromError extracts from the message. Any other SQL error is
            ' rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overloads Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim Com As SqlCommand

        ' A caller may pass an open reader, so each call reads the next row. CloseReader = False
        ' lets the caller keep iterating. With no reader, CloseConnection makes closing the reader
        ' also close SqlCon.
        If SqlReader Is Nothing Then
            Com = SqlCon.CreateCommand
            Com.CommandText = "Select ValidGiftCardId, GiftCardNo, Name, CustomerId from ValidGiftCards"
            If Filter <> "" Then Com.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Com.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        Dim IDChanged As Boolean
        If SqlReader.Read Then
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' The column indexes follow the SELECT order. NULL values become an empty string or 0,
            ' so ValidateMe never sees Nothing from a fetch.
            If SqlReader.IsDBNull(1) Then mGiftCardNo = String.Empty Else mGiftCardNo = SqlReader.GetString(1)
            If SqlReader.IsDBNull(2) Then mName = String.Empty Else mName = SqlReader.GetString(2)
            If SqlReader.IsDBNull(3) Then mCustomerId = 0 Else mCustomerId = SqlReader.GetInt32(3)

            If CloseReader Then SqlReader.Close()
            ' Runs before SetIsChanged(False), so any change marking from the customer's IdChanged
            ' handler is cleared by the fetch.
            If Not mCustomer Is Nothing Then mCustomer.ID = mCustomerId

            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            ValidateMe()

            If IDChanged Then OnIdChanged()
            ' Events are raised only after state, the change flag and validity are settled, so
            ' listeners see a consistent fetched object.
            OnPropertyChange("")

            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub SaveMe()

        ' Saving an invalid object stops with the validation message appended, for example when
        ' the gift card number is blank.
        If IsValid = False Then Throw New WarningException("Gyldig gavekortnr er ikke gyldig" & vbCrLf & mError)
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Com As SqlCommand = SqlCon.CreateCommand
        Com.Parameters.AddWithValue("Name", mName)
        Com.Parameters.AddWithValue("GiftCardNo", mGiftCardNo)
        Com.Parameters.AddWithValue("CustomerId", IsNullIDDB(mCustomer, mCustomerId))
        If mID = 0 Then
            ' OUTPUT returns the new identity value, so ExecuteScalar yields the id without a
            ' second query. OnIdChanged then notifies listeners.
            Com.CommandText = "Insert into ValidGiftCards (GiftcardNo, Name, CustomerId) output inserted.ValidGiftCardId Values (@GiftCardNo, @Name, @CustomerId)"
            ChangeProperty(mID, Convert.ToInt32(Com.ExecuteScalar))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Com.Parameters.AddWithValue("ValidGiftCardId", mID)
            Com.CommandText = "Update ValidGiftCards set GiftCardNo=@GiftCardNo, Name=@Name, CustomerId=@CustomerId where ValidGiftCardId=@ValidGiftCardId"
            Com.ExecuteNonQuery()
        End If
        SqlCon.Close()

    End Sub
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Relies on mGiftCardNo never being Nothing, which InitMe, ClearMe and FetchMe ensure by
        ' storing String.Empty.
        If mGiftCardNo.Length <= 0 Then
            mError = "Gavekortnr. kan ikke være blankt"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()
        mSqlId = "ValidGiftCardId"
        mName = String.Empty
        mGiftCardNo = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mGiftCardNo = String.Empty
        mCustomerId = 0
        ' Clears the linked customer in place instead of dropping it, so the IdChanged
        ' subscription stays attached.
        If Not mCustomer Is Nothing Then mCustomer.Clear()
        ValidateMe()
    End Sub

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No column-level messages are given; every error is reported only through Error.
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Re-linking the customer to another id makes this object dirty, so the next save writes the
    ''' new CustomerId.
    ''' </summary>
    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

End Class
