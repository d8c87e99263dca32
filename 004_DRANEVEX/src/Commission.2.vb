''' <summary>
''' Holds one commission rate tying an employee to a main group, loaded from and written to the
''' Commissions table through the base class's fetch, save, delete and clear hooks. The constructor
''' that takes an ID runs FetchMe with a CommissionID filter and falls back to Init when no row
''' matches. Linked Employee and MainGroup objects are built lazily from the stored IDs. Their
''' IdChanged events mark this record dirty, so a later SaveMe writes the new link. The percentage
''' is kept as a fraction internally and exposed as a percent.
''' </summary>
<PELLANOR.ALTALIOClassAttribute("Employee,MainGroup,Percentage", "MainGroup", _
                        "Provisjon", "Provisjoner")> Public Class Commission
    Inherits PELLANOR.ObjectBase
    Private mEmployeeID As Integer
    Private WithEvents mEmployee As Employee
    Private mMainGroupID As Integer
    Private mMainGroup As MainGroup
    ''' <summary>
    ''' Stored as a fraction, as read from and written to the database; the Percentage property
    ''' scales it by 100 each way.
    ''' </summary>
    Private mPercentage As Decimal

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal id As Integer)
        ' FetchMe returns False when no row matches, so the object is initialised as a new, empty
        ' commission instead.
        If Not FetchMe(Nothing, "CommissionID=" & id, True) Then
            MyBase.Init()
        End If
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.HasOne, "", 100, "Selger")> Public ReadOnly Property Employee As Employee
        Get
            If mEmployee Is Nothing Then
                ' Created on first read from the stored ID; the handler makes any later change of
                ' the employee's ID mark this commission as changed.
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf Linked_IdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.HasOne, "", 130, "Varegruppe")> Public ReadOnly Property MainGroup As MainGroup
        Get
            If mMainGroup Is Nothing Then
                mMainGroup = New MainGroup(mMainGroupID)
                AddHandler mMainGroup.IdChanged, AddressOf Linked_IdChanged
            End If
            Return mMainGroup
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DisplayMe, "0.0##'%'", 70, "Provisjon")> _
    Public Property Percentage() As Decimal
        Get
            ' Example: a stored fraction of 0.125 is returned as 12.5, which the display format
            ' shows as 12.5%.
            Return mPercentage * 100
        End Get
        Set(ByVal value As Decimal)
            ' Dividing by 100 keeps the stored value a fraction; the notification is raised only
            ' when ChangeProperty reports that the value changed.
            If ChangeProperty(mPercentage, value / 100) Then
                OnPropertyChange("Percentage")
            End If
        End Set
    End Property

    ' Ren denne for å unngå tom post i Employee
    Protected Overrides Sub ClearMe()
        mPercentage = 0
        mMainGroupID = 0
        mEmployeeID = 0
        ' Fjern Links             
        If mMainGroup IsNot Nothing Then mMainGroup.Clear()
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        ' An empty commission counts as valid, so SaveMe will accept it.
        SetIsValid(True)
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim mSqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        mSqlCom.Parameters.AddWithValue("CommissionID", mID)
        mSqlCom.CommandText = "Delete from Commissions where CommissionID=@CommissionID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            mSqlCom.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' Error 547 is treated as a constraint conflict and becomes a warning naming this ID
            ' and the referring table; any other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, _
                                ByVal filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim idChanged As Boolean
        If SqlReader Is Nothing Then
            ' No DataReader, make one
            Dim mSqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            mSqlCom.CommandText = "Select CommissionID, EmployeeID, MainGroupID, Percentage from Commissions"
            ' The filter is appended as SQL text, so callers pass a complete condition such as
            ' CommissionID=5.
            If filter <> "" Then
                mSqlCom.CommandText &= " where " & filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = mSqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Only one row is consumed per call; with CloseReader False a reader supplied by the
        ' caller stays open so the next call can read the following row.
        If SqlReader.Read = True Then
            ' OnIdChanged fires further down only when the loaded ID differs from the current one.
            idChanged = ChangeProperty(mID, SqlReader.GetInt32(0))
            ' NULL foreign keys are kept as 0, meaning no linked employee or group.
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
            If CloseReader = True Then SqlReader.Close()
            ' The record is marked clean and unchanged before the notifications go out, so
            ' listeners see the loaded state; the empty property name signals that every property
            ' may have changed.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.osClean)
            SetIsChanged(False)
            If idChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column the base class works with.
        mSqlId = "CommissionID"
        mIsValid = True
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim mSqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' Both the linked object, which may not be loaded, and the stored ID are handed to
            ' IsNullIDDB to produce the parameter value.
            mSqlCom.Parameters.AddWithValue("EmployeeID", PELLANOR.ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
            mSqlCom.Parameters.AddWithValue("MainGroupID", PELLANOR.ObjectBase.IsNullIDDB(mMainGroup, mMainGroupID))
            mSqlCom.Parameters.AddWithValue("Percentage", mPercentage)
            ' An ID of 0 means the record was never saved. The OUTPUT clause returns the generated
            ' CommissionID, which becomes mID before the ID notifications fire.
            If mID = 0 Then
                mSqlCom.CommandText = "Insert into Commissions (EmployeeID,MainGroupID,Percentage)" & _
                    " output inserted.CommissionID Values (@EmployeeID,@MainGroupID,@Percentage)"
                ChangeProperty(mID, Convert.ToInt32(mSqlCom.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                mSqlCom.Parameters.AddWithValue("CommissionID", mID)
                mSqlCom.CommandText = "Update Commissions set" & _
                    " EmployeeID=@EmployeeID, MainGroupID=@MainGroupID, Percentage=@Percentage" & _
                    " where CommissionID=@CommissionID"
                mSqlCom.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Provisjonen er ikke gyldig")
        End If
    End Sub

    Private Sub Linked_IdChanged(ByVal sender As System.Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ' A changed ID on a linked object leaves the stored foreign key out of date, so the record
        ' is flagged as changed and dirty.
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.osDirty)
    End Sub
End Class
