' Maps one row of the ResourceAllocationStatus2 table to an object with an ID and a required Name.
' The constructors either start blank or load a row through FetchMe. Each change to Name reruns
' ValidateMe, so IsValid and Error stay in step with the data. SaveMe refuses invalid objects,
' while DeleteMe turns a foreign key failure into a WarningException; sorting and display both go
' by Name.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("ID,Name", "Name")> Public Class ResourceAllocationStatus2 : Inherits ObjectBase : Implements IDataErrorInfo, System.IComparable

    Sub New()
        MyBase.Init()
    End Sub
    Sub New(ByVal ID As Integer)
        ' An ID of 0, or an ID with no matching row, leaves a blank object rather than raising an
        ' error; for example New(7) when row 7 is missing gives an empty, invalid status.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationStatus2ID=" & ID, True) Then MyBase.Init()
    End Sub
    Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

    Private mName As String

    <ALTALIOAttribute(PropertyType.StringType, "", 100, "Navn")> Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set

    End Property

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus2ID", mID)
        SqlCmd.CommandText = "Delete from ResourceAllocationStatus2 where ResourceAllocationStatus2ID=@ResourceAllocationStatus2ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then ' Foreign key violation
                ' The message receives the status name and the table name taken from the SQL
                ' Server error text, and any other SQL error is rethrown unchanged by the Throw
                ' below.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim IdChanged As Boolean
        ' A caller may pass an already open reader to load several objects in turn; only when none
        ' is given does this method build and run its own query.
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ResourceAllocationStatus2ID, Name from ResourceAllocationStatus2"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties SqlCon to the reader, so whoever closes the reader also closes
            ' the connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If
        If SqlReader.Read Then
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.LoadedState)
            SetIsChanged(False)

            ValidateMe()
            If IdChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row the reader is closed even when CloseReader is False, and the False
            ' result lets the ID constructor fall back to a blank object.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlCmd.Parameters.AddWithValue("Name", mName)

            
            ' An ID of 0 marks a record not yet stored; the OUTPUT clause returns the new identity
            ' through ExecuteScalar, and that value becomes this object's ID.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ResourceAllocationStatus2 (Name) output inserted.ResourceAllocationStatus2ID Values (@Name)"

                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus2ID", mID)

                SqlCmd.CommandText = "Update ResourceAllocationStatus2 set Name=@Name where ResourceAllocationStatus2ID=@ResourceAllocationStatus2ID"

                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ressursallokeringsstatus2 er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Private mError As String
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Only the length is checked, so a name of spaces such as " " passes while "" fails.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationStatus2ID"
        mName = String.Empty

        ' A fresh object starts invalid with the blank-name message already set, before any
        ' ValidateMe call.
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Ordering uses String.CompareTo on Name, which is culture-sensitive; an argument of
        ' another type raises InvalidCastException.
        Return mName.CompareTo(DirectCast(obj, ResourceAllocationStatus2).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
