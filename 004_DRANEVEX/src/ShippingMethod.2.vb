' Keeps named shipping methods in the ShippingMethods table, building on ObjectBase's fetch, save
' and delete cycle. Every change to the name, through the setter or a fetch, reruns ValidateMe.
' ValidateMe sets IsValid and mError, and those gate SaveMe and feed IDataErrorInfo. Instances
' sort and display by name.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name", "Name")> _
Public Class ShippingMethod
    Inherits ObjectBase
    Implements IComparable
    Implements IDataErrorInfo

    Private mName As String
    Private mError As String

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' The integer is used as a Boolean here, so any nonzero ID, negative ones included, tries
        ' a fetch. If no row matches, Init resets the object to an empty, invalid state.
        If ID Then
            If Not FetchMe(Nothing, "ShippingMethodId=" & ID, True) Then
                Init()
            End If
        Else
            Init()
        End If
    End Sub
    ''' <summary>
    ''' Assigning through the property rather than the field runs validation. For example, an empty
    ''' name leaves IsValid False.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    <ALTALIOAttribute(, , 100, "Leveringsmåte")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' The name is revalidated only when ChangeProperty reports an actual change. Setting
            ' the same value again does nothing.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property


    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand
        SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ShippingMethodId", mID)
        SqlCmd.CommandText = "Delete from ShippingMethods where ShippingMethodId=@ShippingMethodId"
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Try
            SqlCmd.ExecuteNonQuery()
        Catch e As SqlClient.SqlException
            If e.Number = 547 Then
                ' Foreign-key error 547 becomes a WarningException that names the method and the
                ' referencing table. The Finally block closes the connection on every path.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, the filter is appended to the query as raw SQL text, and the
    ''' reader closes the connection when it is closed. A passed-in reader is simply advanced by one
    ''' row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select ShippingMethodId, Name from ShippingMethods"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = SqlCmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            Dim IdChanged As Boolean = False
            ' OnIdChanged is raised only when the loaded key differs from the current one.
            ' Refetching the same row just refreshes the name.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IdChanged = True
            End If
            ' A NULL name loads as an empty string, so ValidateMe below marks the object invalid.
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            If CloseReader Then
                SqlReader.Close()
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            ValidateMe()
            If IdChanged Then
                OnIdChanged()
            End If
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If


    End Function

    Protected Overrides Sub SaveMe()

        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            Dim sqlCmd As SqlClient.SqlCommand
            sqlCmd = SqlCon.CreateCommand
            ' The size of the name parameter is fixed at 200 characters.
            sqlCmd.Parameters.AddWithValue("Name", mName).Size = 200
            If mID = 0 Then
                sqlCmd.CommandText = "Insert into ShippingMethods (Name) output inserted.ShippingMethodId Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(sqlCmd.ExecuteScalar))
                ' After an insert, ID is announced as a property change as well as through
                ' OnIdChanged, so bound views pick up the new key.
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                sqlCmd.Parameters.AddWithValue("ShippingMethodId", mID)
                sqlCmd.CommandText = "Update ShippingMethods set Name=@Name where ShippingMethodId=@ShippingMethodId"
                sqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' An invalid object is never written. The exception text carries mError, for example
            ' the blank-name message.
            Throw New WarningException("Leveringsmåten er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Only an empty name counts as an error, and IsValid mirrors whether mError ended up empty.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If Me.mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ShippingMethodId"
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        ' InitMe starts the object invalid with the blank-name error already set, matching what
        ' ValidateMe would report for an empty name.
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        'Set all variables to their default state
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)
    End Sub


    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are not reported, so this returns an empty string for every column. Error
    ''' is the only source of the validation message.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Comparison uses the culture-sensitive String.CompareTo on the names. An argument that is not
    ''' a ShippingMethod throws InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return Me.mName.CompareTo((CType(obj, ShippingMethod)).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
