' Maps one row of the Sizes table to an editable object with a name and a code, and loads,
' inserts, updates and deletes that row through the connection inherited from ObjectBase. It
' follows the same pattern: constructors reset or fetch, setters notify through ChangeProperty,
' ValidateMe requires a non-empty name, and SaveMe writes only valid objects. After each save that
' does not throw, it raises the shared SharedSaved event, so one subscription hears about saves on
' every Size instance.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name,Code", "Name", "Størrelse", "Størrelser")> _
Public Class Size
    Inherits ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Because the event is Shared, handlers attach to the type itself rather than to individual
    ''' objects.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    Private mName, mCode As String
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' An ID of 0, or an ID with no matching row, leaves a blank object reset by Init.
        If ID = 0 OrElse Not FetchMe(Nothing, "SizeID=" & ID, True) Then MyBase.Init()
    End Sub

    <ALTALIOAttribute(PropertyType.Normal, "", 150, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If MyBase.ChangeProperty(mName, value) Then
                Me.ValidateMe()
                MyBase.OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "", 70, "Kode")> _
    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            ' The code is not checked by ValidateMe, so no revalidation is needed here.
            If MyBase.ChangeProperty(mCode, value) Then
                MyBase.OnPropertyChange("Code")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCode = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()

        Dim SqlCmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("SizeID", mID)
        SqlCmd.CommandText = "Delete from Sizes where SizeID=@SizeID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch dbex As SqlClient.SqlException
            ' Error 547 becomes a WarningException that names the table blocking the delete. Other
            ' SQL errors propagate unchanged, and the connection is closed in every case.
            If dbex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(dbex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            'Dannelsen til en Select setning og utførelsen
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = MyBase.SqlCon.CreateCommand
            SqlCmd.CommandText = "Select SizeID, Name, Code from Sizes"
            ' Filter is appended verbatim; an empty filter selects every size, and only the first
            ' row is read.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        'Henting av verdiene fra databasen
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            ' IsNull receives the raw column value together with String.Empty as its fallback.
            mCode = IsNull(SqlReader(2), String.Empty)

            If CloseReader Then SqlReader.Close()
            ' The loaded object is marked as an existing, unchanged row before validation and
            ' notifications run.
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.ModifiedObject)
            MyBase.SetIsChanged(False)
            Me.ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "SizeID"
        mName = String.Empty
        mCode = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            'Dannelsen til en Insert, Update setning og utførelsen
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = MyBase.SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("Code", mCode)
            ' A zero ID triggers an insert whose OUTPUT clause supplies the new SizeID through
            ' ExecuteScalar. A nonzero ID triggers an update of that row.
            If mID = 0 Then 'gjøres ved oppretting
                SqlCmd.CommandText = "Insert into Sizes (Name, Code) output inserted.SizeID values (@Name, @Code)"
                'Henter og setter den nye ID
                MyBase.ChangeProperty(Of Integer)(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                MyBase.OnIdChanged()
                MyBase.OnPropertyChange("ID")
            Else
                SqlCmd.Parameters.AddWithValue("SizeID", mID)
                SqlCmd.CommandText = "Update Sizes set Name=@name, Code=@Code where SizeID=@SizeID"
                SqlCmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            ' The throw leaves the method, so SharedSaved is not raised for an invalid object.
            Throw New WarningException("Det er en feil med med ID " & mID)
        End If
        ' Exceptions from handlers are swallowed, so a failing subscriber cannot make a save that
        ' has already finished look as if it failed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch
        End Try
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' An empty or Nothing name is the only failure, which sets the valid flag to false.
        If mName = String.Empty Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return mName
    End Function

#Region "IDataErrorInfo Members"

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty; Error holds the only message.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region
End Class
