' Holds a named resource allocation group stored as a row of ResourceAllocationGroup2s, with only
' an ID and a Name. ObjectBase drives the lifecycle through the overridden InitMe, ClearMe,
' FetchMe, SaveMe and DeleteMe, which hold the SQL and the field resets. Validity depends only on
' Name being non-empty and is recomputed by ValidateMe on each Name change and each load.
' Instances sort and display by name through CompareTo and ToString.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("ID,Name", "Name")>
Public Class ResourceAllocationGroup2
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo, IComparable

#Region "Constructors"
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' When the row exists FetchMe has already filled every field, so Init is skipped; a zero or
    ''' unknown ID falls through to Init without raising an error here.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 Then
            If Me.FetchMe(Nothing, "ResourceAllocationGroup2ID=" & ID, True) = True Then Exit Sub
        End If
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Assigning through the property after Init runs ValidateMe, so the object is valid as soon as
    ''' the name is non-empty.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

#End Region

#Region "Properties"
    Private mName As String
    <ALTALIOAttribute(PropertyType.String, , 100, "Navn")>
    Public Property Name As String
        Set(value As String)
            If MyBase.ChangeProperty(mName, value) Then
                MyBase.OnPropertyChange("Name")
                Me.ValidateMe()
            End If
        End Set
        Get
            Return mName
        End Get
    End Property

#End Region

#Region "Implementation"

    Protected Overrides Sub DeleteMe()
        Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", mID)
        Cmd.CommandText = "Delete from ResourceAllocationGroup2s where ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID"
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            ' Error 547 means another table still references this group; it becomes a
            ' WarningException naming the group and that table, other errors are rethrown, and the
            ' connection is closed either way.
            If Ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(Ex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            Cmd.CommandText = "Select ResourceAllocationGroup2ID, Name from ResourceAllocationGroup2s"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim IDChanged As Boolean = False
            ' OnIdChanged fires only when the row's ID differs from the one held, so reloading the
            ' same row signals no identity change.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' A null Name becomes an empty string, which keeps the Length check in ValidateMe
            ' working.
            mName = IsNull(SqlReader(1), String.Empty)
            If CloseReader Then SqlReader.Close()

            MyBase.SetObjectState(ObjectStateEnum.Active)
            MyBase.SetIsChanged(False)
            Me.ValidateMe()
            If IDChanged Then MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid = True Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            ' mID 0 means not yet stored; the OUTPUT clause returns the new identity, which
            ' becomes mID.
            If mID = 0 Then
                Cmd.CommandText = "Insert into ResourceAllocationGroup2s (Name) output inserted.ResourceAllocationGroup2ID Values (@Name)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", mID)
                Cmd.CommandText = "Update ResourceAllocationGroup2s set Name=@Name where ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID"
                Cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Ressursallokeringsgruppe2 er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Example: Name "" has Length 0, so the error text is set and IsValid becomes False.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationGroup2ID"
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        MyBase.SetIsValid(False)
    End Sub

    Private mError As String
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by Name with culture-sensitive String.CompareTo; obj must be a
        ' ResourceAllocationGroup2 or the cast throws.
        Return mName.CompareTo(CType(obj, ResourceAllocationGroup2).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region
End Class
