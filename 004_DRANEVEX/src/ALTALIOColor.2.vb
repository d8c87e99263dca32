' Maps one row of the Colors table (ColorID, Name, Code) onto an editable object. The ID
' constructor loads a row, or falls back to a blank object when the ID is 0 or no row matches.
' Setters go through ChangeProperty and raise change notifications, and only a Name change re-runs
' validation. SaveMe inserts or updates depending on whether mID is still 0, then raises the
' shared SharedSaved event. The validation message from ValidateMe is exposed through
' IDataErrorInfo.Error.
Imports System.Text
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name,Code", "Name", "Farge", "Farger")>
Public Class ALTALIOColor
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mName As String
    Private mCode As String
    ''' <summary>
    ''' Holds the message from the last ValidateMe run; empty means the object is valid.
    ''' </summary>
    Private mError As String

    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0 means a new object; an ID with no matching row also ends up as a blank, initialized
        ' instance.
        If ID = 0 OrElse FetchMe(ID) = False Then
            Init()
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Text, , 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                ' Name is the only field ValidateMe checks, which is why the Code setter does not
                ' revalidate.
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 70, "Kode")>
    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mCode, value) Then
                OnPropertyChange("Code")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCode = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The connection is opened only when closed, and the Finally block closes it whether or
        ' not the delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ColorID", mID)
        SqlCmd.CommandText = "Delete from Colors where ColorID=@ColorID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException that
            ' names the referencing table, and every other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' A caller-supplied reader is simply advanced to its next row. Otherwise a query is built
        ' with Filter appended as the WHERE clause, and CloseConnection makes closing the reader
        ' also close SqlCon.
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ColorID, Name, Code from Colors"
            If Not Filter = "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            ' Code may be NULL in the table and becomes an empty string, while Name is read with
            ' GetString and so must be non-NULL.
            mCode = ObjectBase.IsNull(SqlReader(2), String.Empty)
            ' Passing CloseReader False lets a caller keep the reader open to load further rows
            ' into other objects.
            If CloseReader Then SqlReader.Close()
            ' The state is reset after loading so fetched values do not count as edits, and
            ' ValidateMe then sets IsValid from the loaded name.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()

            OnIdChanged()
            ' An empty property name tells bindings that every property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is found, the reader is closed even if CloseReader is False.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ColorID"
        mName = String.Empty
        mCode = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        ' An invalid object, meaning one with a blank Name, is rejected with a WarningException
        ' before any database work.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("Code", mCode)

            If mID = 0 Then
                'New object
                SqlCmd.CommandText = "Insert into Colors (Name, Code) output inserted.ColorID values (@Name, @Code)"
                ' OUTPUT inserted.ColorID returns the new identity from the insert itself, so
                ' ExecuteScalar yields the ID assigned to this object.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                'Existing
                SqlCmd.Parameters.AddWithValue("ColorID", mID)
                SqlCmd.CommandText = "Update Colors set Name=@name, Code=@Code where ColorID=@ColorID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med med ID " & mID)
        End If
        ' Exceptions from SharedSaved handlers are swallowed, so a handler failure cannot make a
        ' completed save look failed.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch
        End Try
    End Sub

    Protected Sub ValidateMe()
        ' For example, Name "" sets the error message and IsValid False, while Name "Red" leaves
        ' mError empty and IsValid True.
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

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' The per-column error is always empty; only the object-level Error carries the validation
    ''' message.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
End Class
