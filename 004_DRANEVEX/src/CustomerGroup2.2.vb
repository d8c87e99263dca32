' Maps one customer group (name plus number) to a row of the CustomerGroup2s table, on top of
' ObjectBase's load, save, delete and change-tracking flow. FetchMe copies a row into the fields
' and marks the object as fetched and unchanged. The property setters send edits through
' ChangeProperty, and ValidateMe keeps mError and the valid flag current. SaveMe refuses to run
' while the object is invalid, and it inserts or updates depending on whether mID is still 0.
' Setting CustomerGroup2No to a number that already exists replaces the whole object with that
' stored row.
Option Explicit On
Option Infer On
Option Strict On

Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ID,Name,CustomerGroup2No", "Name", "Kundegruppe2", "Kundegrupper2")>
Public Class CustomerGroup2
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    'Variables
    Private mName As String
    Private mCustomerGroup2No As Integer
    ''' <summary>
    ''' Holds the single message from ValidateMe. SaveMe adds it to its exception, and the Error
    ''' property returns it.
    ''' </summary>
    Private mError As String

    Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves the object freshly initialised and
    ''' unsaved.
    ''' </summary>
    Sub New(ByVal ID As Integer)
        MyBase.New()
        If ID <> 0 Then
            If FetchMe(Nothing, "CustomerGroup2ID=" & ID, True) Then Exit Sub
        End If

        Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New()
        Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies ID, name and number straight from the fields, skipping Init and ValidateMe. The copy
    ''' is marked valid directly, and a nonzero ID makes SaveMe update that same row.
    ''' </summary>
    Public Sub New(ByVal original As CustomerGroup2)
        MyBase.New()
        mSqlId = "CustomerGroup2ID"
        mError = String.Empty
        Me.mIsValid = True
        mID = original.mID
        mName = original.mName
        mCustomerGroup2No = original.mCustomerGroup2No
    End Sub

#Region " Properties "
    <ALTALIOAttribute(PropertyType.String, "", 156, "Kundegruppe2navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' The change event and revalidation run only when ChangeProperty reports that the
            ' value changed.
            If MyBase.ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, "", 124, "Kundegruppe2 nr")>
    Public Property CustomerGroup2No() As Integer
        Get
            Return mCustomerGroup2No
        End Get
        Set(ByVal value As Integer)
            If mCustomerGroup2No <> value Then
                ' A value of 0 converts to False, so clearing the number skips the lookup.
                If CBool(value) Then
                    ' If another row has this number, this object becomes that row (its ID and
                    ' name too) and nothing else happens. For example, setting 7 when group 7
                    ' exists loads group 7 instead of renumbering this one.
                    If FetchMe(Nothing, "CustomerGroup2No=" & value, True) Then Exit Property
                    ' Reached when no row has the number. With DenyCreate set, an unknown number
                    ' is rejected rather than stored.
                    If DenyCreate Then
                        Throw New WarningException(Me.GetClassName() & " ikke funnet")
                    End If
                End If
                MyBase.ChangeProperty(mCustomerGroup2No, value)
                OnPropertyChange("CustomerGroup2No")
            End If
        End Set
    End Property

#End Region

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("CustomerGroup2ID", mID)
        Cmd.CommandText = "delete from CustomerGroup2s where CustomerGroup2ID=@CustomerGroup2ID"
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            ' This error number is turned into a WarningException that names the group and the
            ' table taken from the server's message. Every other SQL error is rethrown unchanged.
            If Ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(Ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, it builds its own query from the optional filter. With a reader
    ''' passed in, it consumes that reader's next row, so a caller can walk a result set by passing
    ''' CloseReader False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        'Hente data
        If SqlReader Is Nothing Then
            Dim sqlc As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlc.CommandText = "Select CustomerGroup2ID, Name, CustomerGroup2No from CustomerGroup2s"
            If Filter <> "" Then sqlc.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = sqlc.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CType(SqlReader.Item(0), Integer)
            ' A NULL name becomes an empty string, so ValidateMe's Length check gets a string and
            ' reports a blank name instead.
            mName = CStr(PELLANOR.ObjectBase.IsNull(SqlReader(1), String.Empty))
            mCustomerGroup2No = SqlReader.GetInt32(2)
            If CloseReader Then
                SqlReader.Close()
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.Fetched)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            FetchMe = True
        Else
            ' The reader is closed when no row is found, whatever CloseReader says.
            SqlReader.Close()
            FetchMe = False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If Not IsValid Then
            Throw New WarningException("Kundegruppen er ikke gyldig" & vbCrLf & mError)
        End If
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        Cmd.Parameters.AddWithValue("Name", mName)
        Cmd.Parameters.Add("CustomerGroup2No", SqlDbType.Int).Value = Me.CustomerGroup2No
        ' An ID of 0 marks an unsaved object. The insert returns the new key through OUTPUT, and
        ' ExecuteScalar reads it into mID.
        If mID = 0 Then
            Cmd.CommandText = "Insert into CustomerGroup2s (Name, CustomerGroup2No) output inserted.CustomerGroup2ID Values (@Name, @CustomerGroup2No)"
            MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Cmd.Parameters.AddWithValue("CustomerGroup2ID", mID)
            Cmd.CommandText = "Update CustomerGroup2s set Name=@Name, CustomerGroup2No=@CustomerGroup2No where CustomerGroup2ID=@CustomerGroup2ID"
            Cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

    ''' <summary>
    ''' The only rule is a non-empty name. The valid flag follows whether mError ended up empty.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "CustomerGroup2ID"
        mName = String.Empty
        Me.ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCustomerGroup2No = 0
        Me.ValidateMe()
    End Sub

#Region " IDataErrorInfo "
    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string, so no per-column messages are given and all errors surface
    ''' through Error.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Sorts by name using String.CompareTo. The argument must be a CustomerGroup2, or the cast
        ' throws.
        Return mName.CompareTo(CType(obj, CustomerGroup2).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function


#End Region

End Class
