' A bookable resource with a name and a Quantity that caps how many bookings it may hold at once,
' stored in the Resources table. The constructors start blank, load by ID through FetchMe, or
' start with a given name. ValidateMe ties IsValid to a non-empty name, and SaveMe inserts or
' updates only when the resource is valid. ResourceAllocation reads Quantity as its capacity limit
' when it saves.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient


<ALTALIOClass("ID,Name", "Name")>
Public Class Resource
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

#Region " Properties "

    <ALTALIOAttribute(PropertyType.String, "", 100, "Ressurs")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Revalidates on every change because the name is the only validation rule.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property
    Private mName As String

    <ALTALIOAttribute(PropertyType.String, "", 100, "Allokerbart antall")>
    Public Property Quantity As Integer
        Get
            Return mQuantity
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mQuantity, value) Then OnPropertyChange("Quantity")
        End Set
    End Property
    ''' <summary>
    ''' This is the upper bound on overlapping bookings checked by ResourceAllocation.SaveMe.
    ''' Neither InitMe nor ClearMe sets it, so a new Resource holds the Integer default 0, while a
    ''' loaded one with a null column gets 1.
    ''' </summary>
    Private mQuantity As Integer

    Private mError As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' ID 0, or an ID that matches no row, leaves a blank, initialised resource.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceID=" & ID, True) Then MyBase.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        ' Setting Name through the property after Init runs ValidateMe, so a non-empty name makes
        ' the new object valid.
        Me.Name = Name
    End Sub

#End Region

#Region "Public/Protected Subs / Functions"

    Protected Overrides Sub DeleteMe()
        Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        sqlCmd.Parameters.AddWithValue("ResourceID", mID)
        sqlCmd.CommandText = "Delete from Resources where ResourceID=@ResourceID"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            sqlCmd.ExecuteNonQuery()
        Catch sex As SqlClient.SqlException
            ' Error 547 is a constraint conflict, such as bookings still pointing at this
            ' resource. It is reported by name rather than by ID; any other SQL error is rethrown
            ' as it is.
            If sex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(sex.Message)))
            Else
                Throw 'Throw allways so that the orginal StackTrace is viewed
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlCmd.CommandText = "Select ResourceID, Name, Quantity from Resources"
            If Filter <> "" Then sqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim tIdChanged As Boolean = False
            ' OnIdChanged fires only when the row is a different resource, so bookings listening
            ' through LinkedIDChanged are not marked changed by a plain reload.
            If mID <> SqlReader.GetInt32(0) Then mID = SqlReader.GetInt32(0) : tIdChanged = True
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            ' A null Quantity loads as 1, so every stored resource allows at least one booking.
            mQuantity = ObjectBase.IsNull(SqlReader(2), 1)
            If CloseReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.State_Unchanged)
            SetIsChanged(False)
            ValidateMe()
            If tIdChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            sqlCmd.Parameters.AddWithValue("Name", mName)
            sqlCmd.Parameters.AddWithValue("Quantity", mQuantity)
            ' Each save is a single statement, so no transaction is opened here.
            If mID = 0 Then
                sqlCmd.CommandText = "Insert into Resources (Name, Quantity) output inserted.ResourceID Values (@Name, @Quantity)"
                ' ExecuteScalar returns the key from the output clause; storing it turns the
                ' object from new into an existing row for the next save.
                ChangeProperty(mID, Convert.ToInt32(sqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                sqlCmd.Parameters.AddWithValue("ResourceID", mID)
                sqlCmd.CommandText = "Update Resources set Name=@Name, Quantity=@Quantity where ResourceID=@ResourceID"
                sqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Ressursen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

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
        mSqlId = "ResourceID"
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by name using String.CompareTo, which is culture-sensitive; obj must be a
        ' Resource.
        Return mName.CompareTo(CType(obj, Resource).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

#End Region

End Class
