' Maps one row of the ResourceAllocationGroup1s table, an ID and a required name, to an ObjectBase
' business object. The constructors either load a row by ID or start blank through Init. FetchMe
' fills the fields from a reader, and SaveMe inserts or updates depending on whether the ID is
' still 0. Every name change reruns ValidateMe, and SaveMe refuses to write while the object is
' invalid.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,Name", "Name")> _
Public Class ResourceAllocationGroup1
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region "Member variables"
    Private mName As String
    ''' <summary>
    ''' Holds the current validation failure text, or an empty string when valid; both the Error
    ''' property and the save warning show it.
    ''' </summary>
    Private mError As String
#End Region

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub


    Public Sub New(ByVal ID As Integer)

        ' An ID of 0, or an ID with no matching row, leaves the object freshly initialised with an
        ' empty, invalid name.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationGroup1ID=" & ID, True) Then Init()
    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name

    End Sub

#End Region

#Region "Properties"

    <ALTALIOAttribute(PropertyType.EditBeforeSave, , 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Notification and revalidation run only when ChangeProperty reports a different
            ' value, so assigning the same name again raises no events.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

#End Region

#Region "Routines"

    Protected Overrides Sub DeleteMe()

        Dim SqlCommand As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCommand.Parameters.AddWithValue("ResourceAllocationGroup1ID", mID)
        SqlCommand.CommandText = "Delete from ResourceAllocationGroup1s where ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Try
            SqlCommand.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server reports constraint conflicts, such as another table still referencing
            ' this row, as error 547. These become a warning naming the group and the referencing
            ' table, and every other SQL error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader supplied, the query is built and run here, and CloseConnection makes
        ' closing the reader also close the shared connection.
        If SqlReader Is Nothing Then
            Dim SqlCommand As SqlClient.SqlCommand
            SqlCommand = SqlCon.CreateCommand
            SqlCommand.CommandText = "Select ResourceAllocationGroup1ID, Name from ResourceAllocationGroup1s"
            If Filter <> "" Then
                SqlCommand.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            SqlReader = SqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

        End If

        ' Only one row is consumed per call, so a caller passing its own open reader with
        ' CloseReader False can load successive rows into successive objects.
        If SqlReader.Read() Then
            Dim IDChanged As Boolean = False
            ' The ID event fires only when the loaded ID differs from the one already held;
            ' refetching row 5 into an object already at 5 raises none.
            If mID <> CType(SqlReader.GetInt32(0), Integer) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If

            mName = CStr(IsNull(SqlReader(1), String.Empty))

            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.LoadingCompleted)
            SetIsChanged(False)
            ValidateMe()
            If IDChanged Then
                OnIdChanged()
            End If
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed even when CloseReader is False, and False makes
            ' the constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            Dim SqlCommand As SqlClient.SqlCommand

            SqlCommand = SqlCon.CreateCommand
            SqlCommand.Parameters.AddWithValue("Name", mName)

            ' A zero ID marks an unsaved object; the insert's OUTPUT clause returns the new
            ' identity, which ExecuteScalar reads and stores as the ID.
            If mID = 0 Then
                SqlCommand.CommandText = "Insert into ResourceAllocationGroup1s (Name) output inserted.ResourceAllocationGroup1ID Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(SqlCommand.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCommand.Parameters.AddWithValue("ResourceAllocationGroup1ID", mID)
                SqlCommand.CommandText = "Update ResourceAllocationGroup1s set Name=@Name where ResourceAllocationGroup1ID=@ResourceAllocationGroup1ID"
                SqlCommand.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ressursallokeringsgruppe1 er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty

        If Not mName.Length > 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ResourceAllocationGroup1ID"
        mName = String.Empty

        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)

    End Sub

#End Region

#Region "IDataInfo"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#Region "IComparable"
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Orders by name with String.CompareTo; an argument of any other type makes DirectCast
        ' throw InvalidCastException.
        Return mName.CompareTo(DirectCast(obj, ResourceAllocationGroup1).mName)
    End Function
#End Region

#Region "Methods"

    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

End Class
