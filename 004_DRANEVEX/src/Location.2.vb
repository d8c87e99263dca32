' Maps one row of the Locations table to an editable object with a name, an exemption flag and a
' GLN, and loads, inserts, updates and deletes that row through the SqlCon connection inherited
' from ObjectBase. Each constructor either resets the fields through the base Init or loads a row
' through FetchMe. Property setters go through ChangeProperty and raise change notifications only
' when it returns True. ValidateMe keeps the valid flag and the error text in step with the name,
' and SaveMe refuses to write while that flag is false. IDataErrorInfo exposes the single error
' message, and CompareTo orders locations by name.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name,ExemptAvailability", "Name")> _
Public Class Location
    Inherits ObjectBase
    Implements IDataErrorInfo
    Implements IComparable

    Private mExemptAvailability As Boolean
    Private mName As String
    Private mGln As String
    ''' <summary>
    ''' Last message produced by ValidateMe; an empty string means the object passed validation.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the database entirely. If FetchMe finds no row for the ID, it returns
        ' False and Init leaves a blank object, so an unknown ID never throws here.
        If ID = 0 OrElse Not FetchMe(Nothing, "LocationID=" & ID, True) Then MyBase.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Assigning through the property rather than the field means ValidateMe runs whenever the
        ' name changes.
        Me.Name = Name
    End Sub

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Validation runs before the notification, so listeners reading Error see the result
            ' for the new name.
            If MyBase.ChangeProperty(mName, value) Then
                Me.ValidateMe()
                MyBase.OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Unntas fra disponibel")> _
    Public Property ExemptAvailability() As Boolean
        Get
            Return mExemptAvailability
        End Get
        Set(ByVal value As Boolean)
            If MyBase.ChangeProperty(mExemptAvailability, value) Then
                MyBase.OnPropertyChange("ExemptAvailability")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "GLN")> _
    Public Property Gln() As String
        Get
            Return mgln
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(mgln, value) Then
                MyBase.OnPropertyChange("Gln")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mExemptAvailability = False
        mGln = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The connection is opened only when it is closed, and the Finally block below closes it
        ' after success and after failure alike.
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()

        Dim SqlCmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("LocationID", mID)
        SqlCmd.CommandText = "Delete from Locations where LocationID=@LocationID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch dbex As SqlClient.SqlException
            ' Error 547 is reported through the foreign-key message, with the blocking table name
            ' taken from the server's error text. Any other SQL error is rethrown unchanged.
            If dbex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(dbex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' When SqlReader is Nothing, a query is built from Filter, which is appended verbatim as a
    ''' WHERE clause, for example "LocationID=7". Otherwise the caller's reader is advanced by one
    ''' row, so one reader can fill several objects in turn when CloseReader is False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            'Dannelsen til en Select setning og utførelsen
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = MyBase.SqlCon.CreateCommand
            SqlCmd.CommandText = "Select LocationID, Name, ExemptAvailability, Gln from Locations"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            ' CloseConnection makes closing this reader also close SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        'Henting av verdiene fra databasen
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            ' NULL columns are read as False and as an empty string, so the fields are never
            ' Nothing after a load.
            If SqlReader.IsDBNull(2) Then mExemptAvailability = False Else mExemptAvailability = SqlReader.GetBoolean(2)
            If SqlReader.IsDBNull(3) Then mGln = String.Empty Else mGln = SqlReader.GetString(3)
            If CloseReader Then SqlReader.Close()
            ' Marks the object as an existing row whose fields match the database, so it does not
            ' start out flagged as changed.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.ModifiedObject)
            MyBase.SetIsChanged(False)
            Me.ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left, the reader is closed whatever CloseReader says, and False tells
            ' the constructor to fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "LocationID"
        mName = String.Empty
        mGln = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            'Dannelsen til en Insert, Update setning og utførelsen
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = MyBase.SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("ExemptAvailability", mExemptAvailability)
            SqlCmd.Parameters.AddWithValue("Gln", mGln)
            ' An ID of 0 means the row is new. The OUTPUT clause returns the generated LocationID,
            ' which ExecuteScalar reads and ChangeProperty stores in mID.
            If mID = 0 Then 'gjøres ved oppretting
                SqlCmd.CommandText = "Insert into Locations (Name, ExemptAvailability, Gln) output inserted.LocationID values (@Name, @ExemptAvailability, @Gln)"
                'Henter og setter den nye ID
                MyBase.ChangeProperty(Of Integer)(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                MyBase.OnIdChanged()
                MyBase.OnPropertyChange("ID")
            Else
                SqlCmd.Parameters.AddWithValue("LocationID", mID)
                SqlCmd.CommandText = "Update Locations set Name=@name, ExemptAvailability=@ExemptAvailability, Gln=@Gln where LocationID=@LocationID"
                SqlCmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            ' An invalid object is never written; the exception carries its ID.
            Throw New WarningException("Det er en feil med lager " & mID)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The name is the only rule. In VB a Nothing string also equals String.Empty, so it fails
        ' in the same way.
        If mName = String.Empty Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub

#Region "IDataErrorInfo Members"

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column messages are given; only Error carries the validation text.
            Return String.Empty
        End Get
    End Property

#End Region

    Public Overrides Function ToString() As String
        Return mName
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by the names' String.CompareTo.
        Dim cLocation As Location = obj
        Return mName.CompareTo(cLocation.mName)
    End Function
End Class
