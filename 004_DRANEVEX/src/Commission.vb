' Maps one row of the Commissions table, a percentage for an employee and a main group, onto an
' ObjectBase business object. The constructors either load a row through FetchMe or fall back to
' Init, and the base class drives ClearMe, SaveMe and DeleteMe against the shared SqlCon
' connection. Employee and MainGroup are built lazily from the stored IDs, and their IdChanged
' events flow into Linked_IdChanged, so relinking marks the commission as changed.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("Employee,MainGroup,Percentage", "MainGroup", "Provisjon", "Provisjoner")>
Public Class Commission
    Inherits ObjectBase

    Private mEmployeeID As Integer
    ''' <summary>
    ''' Built on first read from mEmployeeID and subscribed to IdChanged once, so later reads return
    ''' the same instance.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.LINK, "", 100, "Selger")>
    ReadOnly Property Employee As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf Linked_IdChanged
            End If
            Return mEmployee
        End Get
    End Property
    Private WithEvents mEmployee As Employee

    Private mMainGroupID As Integer
    Private mMainGroup As MainGroup
    <ALTALIOAttribute(PropertyType.LINK, "", 130, "Varegruppe")>
    ReadOnly Property MainGroup As MainGroup
        Get
            If mMainGroup Is Nothing Then
                mMainGroup = New MainGroup(mMainGroupID)
                AddHandler mMainGroup.IdChanged, AddressOf Linked_IdChanged
            End If
            Return mMainGroup
        End Get
    End Property

    ''' <summary>
    ''' The database keeps the fraction and the property shows percent: setting 12.5 stores 0.125,
    ''' and reading gives 0.125 * 100 = 12.5. The notification fires only when ChangeProperty
    ''' reports a change.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.APIMON, "0.0##'%'", 70, "Provisjon")>
    Public Property Percentage As Decimal
        Get
            Return mPercentage * 100
        End Get
        Set(value As Decimal)
            If ChangeProperty(mPercentage, value / 100) Then
                OnPropertyChange("Percentage")
            End If
        End Set
    End Property
    Private mPercentage As Decimal

    Sub New()
        MyBase.Init()
    End Sub
    Sub New(id As Integer)
        If Not FetchMe(Nothing, "CommissionID=" & id, True) Then
            MyBase.Init()
        End If
    End Sub
    ''' <summary>
    ''' Linked objects are cleared in place rather than dropped, which keeps their IdChanged
    ''' handlers attached.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mPercentage = 0
        mMainGroupID = 0
        mEmployeeID = 0
        If mMainGroup IsNot Nothing Then
            mMainGroup.Clear()
        End If
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        SetIsValid(True)
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("CommissionID", mID)
        cmd.CommandText = "Delete from Commissions where CommissionID=@CommissionID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, such as another row still referencing
            ' this commission. It becomes a WarningException naming the ID and the referencing
            ' table, and any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    ''' <summary>
    ''' With no reader passed in, this queries Commissions with the optional filter appended as raw
    ''' SQL text, and CloseConnection ties the connection to the reader. A caller that passes its
    ''' own reader and closeReader False can call this repeatedly to step through rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select CommissionID, EmployeeID, MainGroupID, Percentage from Commissions"
            If filter <> "" Then
                cmd.CommandText &= " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' The ID is captured before the other fields, so IdChanged is raised only when the
            ' loaded row has a different ID from before.
            Dim boID As Boolean = ChangeProperty(mID, SqlReader.GetInt32(0))
            ' NULL link columns become 0, the same value ClearMe uses for no link.
            If SqlReader.IsDBNull(1) Then
                mEmployeeID = 0
            Else
                mEmployeeID = SqlReader.GetInt32(1)
            End If
            If SqlReader.IsDBNull(2) Then
                mMainGroupID = 0
            Else
                mMainGroupID = SqlReader.GetInt32(2)
            End If
            mPercentage = SqlReader.GetDecimal(3)
            If closeReader Then
                SqlReader.Close()
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.ObjectOK)
            SetIsChanged(False)
            If boID Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed on an empty result even when closeReader is False, so a read
            ' loop ends with the connection released.
            SqlReader.Close()
            Return False
        End If
    End Function
    Protected Overrides Sub InitMe()
        mSqlId = "CommissionID"
        mIsValid = True
    End Sub
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("EmployeeID", ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
            cmd.Parameters.AddWithValue("MainGroupID", ObjectBase.IsNullIDDB(mMainGroup, mMainGroupID))
            cmd.Parameters.AddWithValue("Percentage", mPercentage)
            If mID = 0 Then
                ' OUTPUT inserted.CommissionID makes ExecuteScalar return the new identity, which
                ' is stored in mID before the ID and IdChanged notifications go out.
                cmd.CommandText = "Insert into Commissions (EmployeeID,MainGroupID,Percentage) output inserted.CommissionID Values (@EmployeeID,@MainGroupID,@Percentage)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("CommissionID", mID)
                cmd.CommandText = "Update Commissions set EmployeeID=@EmployeeID, MainGroupID=@MainGroupID, Percentage=@Percentage where CommissionID=@CommissionID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Provisjonen er ikke gyldig")
        End If
    End Sub
    ''' <summary>
    ''' Fires when a linked employee or main group takes another ID, and flags this commission as
    ''' unsaved.
    ''' </summary>
    Private Sub Linked_IdChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.ObjectChanged)
    End Sub
End Class
