' Maps one row of the ResourceAllocationStatus1 table to an object with an ID and a required Name.
' Loading goes through FetchMe and writing through SaveMe. Edits to Name revalidate at once, and
' the resulting message is exposed through IDataErrorInfo.Error. DeleteMe reports rows in other
' tables that still refer to the status as a WarningException, and CompareTo and ToString let
' lists sort and show these objects by Name.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("ID,Name", "Name")> Public Class ResourceAllocationStatus1 : Inherits ObjectBase : Implements IDataErrorInfo, System.IComparable

    Sub New()
        MyBase.Init()
    End Sub
    Sub New(ByVal ID As Integer)
        ' The filter matches the numeric ID, so for example New(3) loads row 3 if present, and ID
        ' 0 or a missing row yields an empty, invalid object.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationStatus1ID=" & ID, True) Then MyBase.Init()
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
        SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus1ID", mID)
        SqlCmd.CommandText = "Delete from ResourceAllocationStatus1 where ResourceAllocationStatus1ID=@ResourceAllocationStatus1ID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then ' Foreign key violation
                ' The formatted text names this status and the referencing table, so the user sees
                ' why the delete was refused.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            ' The connection is closed whether the delete succeeds or throws.
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim IdChanged As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ResourceAllocationStatus1ID, Name from ResourceAllocationStatus1"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If
        If SqlReader.Read Then
            ' OnIdChanged fires only when the loaded ID differs from the current one, so reloading
            ' the same row raises no ID event.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            mName = IsNull(SqlReader(1), String.Empty)
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.LoadedState)
            SetIsChanged(False)

            ' Loaded rows are validated too, so a stored empty or null Name loads as invalid.
            ValidateMe()
            If IdChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row remains the reader is closed regardless of CloseReader, and False tells
            ' the caller that nothing was loaded.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            ' The Name parameter serves both the insert and the update branches.
            SqlCmd.Parameters.AddWithValue("Name", mName)

            
            ' A zero ID means the row does not exist yet, so it is inserted and the generated
            ' identity is read back as the new ID.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ResourceAllocationStatus1 (Name) output inserted.ResourceAllocationStatus1ID Values (@Name)"

                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ResourceAllocationStatus1ID", mID)

                SqlCmd.CommandText = "Update ResourceAllocationStatus1 set Name=@Name where ResourceAllocationStatus1ID=@ResourceAllocationStatus1ID"

                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ressursallokeringsstatus1 er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Private mError As String
    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationStatus1ID"
        mName = String.Empty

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

    ''' <summary>
    ''' Every column reports no error, so per-field messages never appear and only Error carries the
    ''' validation text.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Sorting is by Name with String.CompareTo, and passing a non-ResourceAllocationStatus1
        ' object raises InvalidCastException.
        Return mName.CompareTo(DirectCast(obj, ResourceAllocationStatus1).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
