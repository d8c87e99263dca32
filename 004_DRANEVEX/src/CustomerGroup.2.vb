' Represents a customer group (a name plus a group number) stored in the CustomerGroups table, and
' plugs into the ObjectBase lifecycle through its overrides. FetchMe loads one row into the fields
' and resets the object's state and change flags. SaveMe inserts when the ID is zero and otherwise
' updates. DeleteMe removes the row by ID. ValidateMe ties validity to a non-empty name and runs
' after a load, InitMe, ClearMe and each real name change, and SaveMe refuses to write while the
' object is invalid.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,Name,CustomerGroupNo", "Name", "Kundegeuppe", "Kundegrupper")> _
Public Class CustomerGroup
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region " Contructors"
    Public Sub New()
        MyBase.New()
        Me.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' A zero ID, or an ID that matches no row, leaves the object initialized as a new group;
        ' otherwise it holds the fetched row.
        If ID = 0 OrElse Not Me.FetchMe(Nothing, "CustomerGroupID=" & ID, True) Then Me.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        Me.Init()
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies the three stored fields straight from original and marks the copy valid with no error
    ''' text, without fetching or running ValidateMe.
    ''' </summary>
    Public Sub New(ByVal original As CustomerGroup)
        mSqlId = "CustomerGroupID"
        mError = String.Empty
        mIsValid = True
        mID = original.mID
        mName = original.mName
        mCustomerGroupNo = original.mCustomerGroupNo
    End Sub

#End Region

#Region " Properties"
    Private mName As String
    <ALTALIOAttribute(PropertyType.Text, width:=162, caption:="Kundegruppenavn")> Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Listeners are notified and validity recomputed only when ChangeProperty reports that
            ' the value differs.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    Private mCustomerGroupNo As Integer
    <ALTALIOAttribute(PropertyType.Integer, width:=118, caption:="Kundegruppe nr")> Public Property CustomerGroupNo As Integer
        Get
            Return mCustomerGroupNo
        End Get
        Set(ByVal value As Integer)
            If mCustomerGroupNo <> value Then

                ' A non-zero number first tries to load the existing group with that number, which
                ' replaces ID, name and number with that row's values. For example, setting 5 when
                ' a row has CustomerGroupNo 5 loads that row. The field is assigned directly only
                ' for zero or an unmatched number, and an unmatched number throws instead when
                ' DenyCreate is set.
                If value = 0 OrElse Not FetchMe(Nothing, "CustomerGroupNo=" & value, True) Then
                    If value <> 0 AndAlso Me.DenyCreate Then
                        Throw New WarningException(Me.GetClassName & " ikke funnet")
                    End If
                    ChangeProperty(mCustomerGroupNo, value) : OnPropertyChange("CustomerGroupNo")
                End If
            End If
        End Set
    End Property


#End Region

#Region " Methods"

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Cmd As SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("CustomerGroupID", mID)
        Cmd.CommandText = "delete from CustomerGroups where CustomerGroupID=@CustomerGroupID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException

            ' SQL Server error 547 is a constraint conflict, meaning another table still
            ' references this group; it is reported as a warning that names the group and the
            ' referencing table.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs on both success and failure, so the connection is closed even when the delete
            ' throws.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader supplied, builds the query with Filter appended verbatim as a where clause
    ''' and opens a reader that closes the connection when it is closed. With a supplied reader, it
    ''' just reads that reader's next row. CloseReader False keeps the reader open after a
    ''' successful row, so repeated calls can walk a result set; when no row remains, the reader is
    ''' closed and False is returned.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select CustomerGroupID, Name, CustomerGroupNo from CustomerGroups"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = CType(SqlReader.Item(0), Integer)
            mName = IsNull(SqlReader.Item(1), String.Empty)
            mCustomerGroupNo = SqlReader.GetInt32(2)
            If CloseReader Then SqlReader.Close()
            ' A freshly loaded row counts as stored and unchanged; the change notification then
            ' uses an empty property name rather than one call per property.
            Me.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Normal)
            Me.SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.Add("CustomerGroupNo", SqlDbType.Int).Value = Me.CustomerGroupNo
            ' A zero ID marks an unsaved group; the OUTPUT clause returns the generated key, which
            ' becomes mID.
            If mID = 0 Then
                Cmd.CommandText = "Insert into CustomerGroups (Name, CustomerGroupNo) output inserted.CustomerGroupID Values (@Name, @CustomerGroupNo)"
                ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("CustomerGroupID", mID)
                Cmd.CommandText = "Update CustomerGroups set Name=@Name, CustomerGroupNo=@CustomerGroupNo where CustomerGroupID=@CustomerGroupID"
                Cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' The message carries the current mError text from ValidateMe.
            Throw New WarningException("Kundegruppen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Protected Sub ValidateMe() ' Sets mIsValid True or False. mError is set to describe the error.
        mError = String.Empty
        ' A blank name is the only rule checked, so any non-empty name is valid.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            Me.SetIsValid(True)
        Else
            Me.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "CustomerGroupID"
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mCustomerGroupNo = 0
        ValidateMe()
    End Sub

    Private mError As String
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Per-column errors are always empty; problems are reported only through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Orders groups by name; obj must be a CustomerGroup, or DirectCast throws.
        Return mName.CompareTo((DirectCast(obj, CustomerGroup)).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

#End Region

End Class
