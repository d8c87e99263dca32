' Maps one row of the Colors table (ColorID, Name and an optional Code) to an editable object
' built on ObjectBase. FetchMe loads a row, SaveMe inserts when the ID is 0 and updates otherwise,
' and DeleteMe removes the row. ValidateMe keeps the valid flag and the IDataErrorInfo Error text
' in step with Name.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,Name,Code", "Name", "Farge", "Farger")>
Public Class ALTALIOColor
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo
    ''' <summary>
    ''' Shared, so subscribers hear saves of every ALTALIOColor instance, inserts and updates alike.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
    'Membervariables
    Private mName As String
    Private mCode As String
    Private mError As String
    'Constructors
    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' An ID of 0, or one with no matching row, gives a blank object; a found row skips Init
    ''' because FetchMe filled the fields.
    ''' </summary>
    Public Sub New(ID As Integer)
        If Not ID = 0 AndAlso FetchMe(Nothing, "ColorID=" & ID.ToString, True) Then
            Return
        End If
        MyBase.Init()
    End Sub
    'Properties
    <ALTALIOAttribute(PropertyType.String, "", 150, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Only Name has a rule, so only its setter revalidates, and only when ChangeProperty
            ' reports a change.
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 70, "Kode")>
    Public Property Code As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mCode, value) Then
                OnPropertyChange("Code")
            End If
        End Set
    End Property
    'Methods
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCode = String.Empty
    End Sub
    ''' <summary>
    ''' The shared connection is closed in Finally even if it was open on entry.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ColorID", mID)
        cmd.CommandText = "Delete from Colors where ColorID=@ColorID"
        Try
            cmd.ExecuteNonQuery()
        Catch e As SqlClient.SqlException
            ' Other SQL errors are rethrown unchanged; only this number becomes a WarningException
            ' naming the ID and the table taken from the error text.
            If e.Number = 547 Then
                'This is a rolled back because of foreign keys.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Without a reader, Filter is appended as SQL text after WHERE (e.g. ColorID=5), and the
    ''' reader closes the connection when closed. With a reader, it takes the next row, so
    ''' CloseReader False lets a caller load several colours from one reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlCmd.CommandText = "Select ColorID, Name, Code from Colors"
            If Not Filter = "" Then
                sqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            'Code is allowed to be null
            mCode = IsNull(SqlReader(2), String.Empty)
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ' Fields were set directly, bypassing the setters, so validity is recomputed here.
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
        mSqlId = "ColorID"
        mName = String.Empty
        mCode = String.Empty
    End Sub
    ''' <summary>
    ''' An invalid object throws and nothing is written or announced.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Code", mCode)
            If mID = 0 Then
                ' The OUTPUT clause returns the new identity as the scalar, so no second query is
                ' needed.
                cmd.CommandText = "Insert into Colors (Name, Code) output inserted.ColorID values (@Name, @Code)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ColorID", mID)
                cmd.CommandText = "Update Colors set Name=@name, Code=@Code where ColorID=@ColorID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med med ID " & mID.ToString)
        End If
        ' Listener exceptions are swallowed so a failing subscriber can't make a finished save
        ' look failed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs)
        Catch ex As Exception

        End Try
    End Sub
    Protected Sub ValidateMe()
        mError = String.Empty
        ' VB string comparison treats Nothing as empty, so a Nothing name fails too.
        If mName = String.Empty Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Always empty, so only the object-level Error carries a message.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
End Class
