' Maps one row of the Manufacturers table to an editable, validated object built on ObjectBase.
' FetchMe fills the fields from a reader and resets change tracking. SaveMe inserts or updates
' depending on whether an ID exists, and DeleteMe turns a constraint conflict into a readable
' warning. The linked Country is created lazily from the stored country id, and its IdChanged
' event marks the manufacturer as changed. Each successful save raises SharedSaved for all
' listeners.
Imports System.Data.SqlClient
Imports System.ComponentModel

Imports PELLANOR
<ALTALIOClass("ManufacturerNo,Name", "Name", "Produsent", "Produsenter")>
Public Class Manufacturer
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mManufacturerNo As Integer
    Private mName As String
    Private mcommission As Decimal
    Private mCountry As Country
    Private mCountryId As Integer
    Private mError As String

    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' ID 0, or an ID with no matching row, yields a blank object via Init; otherwise FetchMe loads
    ''' that row and Init is skipped.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not FetchMe(Nothing, "ManufacturerID=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies identity and scalar fields directly, without Init. The country id and Country object
    ''' are not copied, so the copy's Country is built from id 0.
    ''' </summary>
    Public Sub New(ByVal Original As Manufacturer)
        mSqlId = "ManufacturerID"
        mError = String.Empty
        mIsValid = True
        mID = Original.mID
        mName = Original.mName
        mManufacturerNo = Original.mManufacturerNo
        mcommission = Original.mcommission
    End Sub

    <ALTALIOAttribute(PropertyType.[Integer], "", 70, "Produsentnr.")>
    Public Property ManufacturerNo() As Integer
        Get
            Return mManufacturerNo
        End Get
        Set(ByVal value As Integer)
            ' A new number that matches an existing row loads that whole row, ID included, and
            ' FetchMe raises its own notifications; setting 12 when manufacturer 12 is stored
            ' turns this object into that manufacturer. Only an unmatched number is validated and
            ' announced here.
            If ChangeProperty(mManufacturerNo, value) Then
                If Not FetchMe(Nothing, "ManufacturerNo='" & mManufacturerNo & "'", True) Then
                    ValidateMe()
                    OnPropertyChange("ManufacturerNo")
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 150, "Produsentnavn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Provisjon")>
    Public Property commission() As Decimal
        Get
            Return mcommission
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mcommission, value) Then
                OnPropertyChange("commission")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Class, "", 100, "Land")>
    Public ReadOnly Property Country() As Country
        Get
            ' Created on first read from mCountryId and then kept, so the IdChanged handler is
            ' attached once per Country instance.
            If mCountry Is Nothing Then
                mCountry = New Country(mCountryId)
                AddHandler mCountry.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCountry
        End Get
    End Property

    Protected Overrides Sub ClearMe()
        mManufacturerNo = 0
        mName = String.Empty
        mcommission = Nothing
        mCountryId = 0
        ' The existing Country is cleared in place, so its event subscription stays attached.
        If Not mCountry Is Nothing Then mCountry.Clear()
    End Sub

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ManufacturerID", mID)
        SqlCmd.CommandText = "Delete from Manufacturers where ManufacturerID=@ManufacturerID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 signals a constraint conflict and is reported with the
            ' manufacturer name and the referencing table taken from the message. Any other SQL
            ' error is rethrown unchanged, and Finally closes the connection either way.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' With no reader supplied, builds its own select with an optional where clause and opens it
    ''' with CloseConnection, so closing the reader also closes the connection. With a caller's
    ''' reader and CloseReader False, each call consumes one row and leaves the reader open for the
    ''' next.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim SqlFetch As SqlCommand = SqlCon.CreateCommand
            SqlFetch.CommandText = "Select ManufacturerID, ManufacturerNo, Name, Commission, CountryId from Manufacturers"
            If Filter <> "" Then SqlFetch.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        Dim IDChanged As Boolean

        ' Database NULLs become 0 or an empty string, and Nothing assigned to the Decimal
        ' commission gives 0.
        If SqlReader.Read Then
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If

            If SqlReader.IsDBNull(1) Then
                mManufacturerNo = 0
            Else
                mManufacturerNo = SqlReader.GetInt32(1)
            End If

            If SqlReader.IsDBNull(2) Then
                mName = String.Empty
            Else
                mName = SqlReader.GetString(2)
            End If

            If SqlReader.IsDBNull(3) Then
                mcommission = Nothing
            Else
                mcommission = SqlReader.GetDecimal(3)
            End If

            If SqlReader.IsDBNull(4) Then
                mCountryId = 0
            Else
                mCountryId = SqlReader.GetInt32(4)
            End If

            If CloseReader Then SqlReader.Close()
            ' Property-change events are held back while state is reset and are re-enabled in
            ' Finally, even on failure; a single OnPropertyChange with an empty name follows.
            SetRaisePropertyChanged(False)

            Try

                ' Runs before SetObjectState and SetIsChanged(False), so if the Country raises
                ' IdChanged here, the flags set by LinkedIdChanged are overwritten by those calls.
                If Not mCountry Is Nothing Then mCountry.ID = mCountryId

                SetObjectState(ObjectStateEnum.Undefined)
                SetIsChanged(False)
                ValidateMe()
                If IDChanged Then OnIdChanged()
            Catch ex As Exception
                Throw
            Finally
                SetRaisePropertyChanged(True)
            End Try

            OnPropertyChange("")
            Return True
        Else
            ' No row: the fields are left untouched, and False lets the constructor fall back to
            ' Init and lets the setter validate instead.
            SqlReader.Close()
            Return False
        End If


    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ManufacturerID"
        mName = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()

        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("ManufacturerNo", mManufacturerNo)
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("Commission", mcommission)
            SqlCmd.Parameters.AddWithValue("CountryId", IsNullIDDB(mCountry, mCountryId))

            If mID = 0 Then
                ' OUTPUT inserted.ManufacturerID makes ExecuteScalar return the new identity,
                ' which becomes mID before the ID notifications are raised.
                SqlCmd.CommandText = "Insert into Manufacturers (ManufacturerNo, Name, Commission, CountryId) " & _
                    "output inserted.ManufacturerID " & _
                    "values (@ManufacturerNo, @Name, @Commission, @CountryId)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnIdChanged()
                OnPropertyChange("ID")
            Else
                SqlCmd.Parameters.AddWithValue("ManufacturerID", mID)
                SqlCmd.CommandText = "Update Manufacturers set ManufacturerNo=@ManufacturerNo, Name=@name, Commission=@Commission, CountryId=@CountryId where ManufacturerID=@ManufacturerID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med produsent " & mManufacturerNo)
        End If
        ' The event is Shared, so subscribers hear saves of every Manufacturer. The row is already
        ' written when handlers run, and any exception they throw is swallowed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception
            'do not send events
        End Try


    End Sub

    ''' <summary>
    ''' The only rule is a non-empty name; the resulting message starts with a line break.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName = String.Empty Then mError &= vbCrLf & "Produsentnavn kan ikke være blankt"
        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

    ''' <summary>
    ''' Fires when the linked Country's ID changes, marking this manufacturer as changed and
    ''' announcing all properties with an empty name.
    ''' </summary>
    Protected Sub LinkedIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.ChangedProperty)
        OnPropertyChange("")
    End Sub


End Class
