' Represents one automatic field rule belonging to an order template: a field name, a value, how
' the value is applied and under which condition, stored as a row of OrderTemplateAutoFields.
' ObjectBase drives the lifecycle by calling the overridden InitMe, ClearMe, FetchMe, SaveMe and
' DeleteMe, while this class supplies the SQL and field resets. A parent loads its rows by calling
' fill repeatedly with the same reader until it returns False. Validity lives in mError and the
' base IsValid flag, refreshed by ValidateMe when Field changes or a row loads, and SaveMe refuses
' to write while invalid or without a parent template.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("Field,Value,UpdateType,UpdateCondition", "Field")>
Public Class OrderTemplateAutoField
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo, IChild

#Region "Constructors"
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' The parent is kept both as an object and as its ID, and SaveMe passes both to ISNullID to
    ''' get the template ID it writes; Parent must be an OrderTemplate at run time because it is
    ''' assigned to mOrderTemplate.
    ''' </summary>
    Public Sub New(ByVal Parent As ObjectBase)
        MyBase.Init()
        mOrderTemplateID = Parent.ID
        mOrderTemplate = Parent
    End Sub

#End Region

#Region "Properties"
    Private mOrderTemplateID As Integer
    Private mOrderTemplate As OrderTemplate

    Private mField As String
    <ALTALIOAttribute(, , 100, "Felt")>
    Public Property Field As String
        Set(value As String)
            ' Only Field is checked by ValidateMe, so only its setter revalidates, and it does so
            ' before notifying so listeners already see the new IsValid and Error.
            If MyBase.ChangeProperty(mField, value) Then
                Me.ValidateMe()
                MyBase.OnPropertyChange("Field")
            End If
        End Set
        Get
            Return mField
        End Get
    End Property

    Private mValue As String
    <ALTALIOAttribute(, , 200, "Verdi")>
    Public Property Value As String
        Set(value As String)
            If MyBase.ChangeProperty(mValue, value) Then
                MyBase.OnPropertyChange("Value")
            End If
        End Set
        Get
            Return mValue
        End Get
    End Property

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum UpdateTypeEnum
        SetValue
        AskValue
        AddValue
        AddValueOnNewLine
    End Enum
    Private mUpdateType As UpdateTypeEnum
    <ALTALIOAttribute(, , 100, "Type")>
    Public Property UpdateType As UpdateTypeEnum
        Set(value As UpdateTypeEnum)
            If MyBase.ChangeProperty(mUpdateType, value) Then
                MyBase.OnPropertyChange("UpdateType")
            End If
        End Set
        Get
            Return mUpdateType
        End Get
    End Property

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum UpdateConditionEnum
        Always
        IsEmpty
    End Enum
    Private mUpdateCondition As UpdateConditionEnum
    <ALTALIOAttribute(, , 100, "Betingelse")>
    Public Property UpdateCondition As UpdateConditionEnum
        Set(value As UpdateConditionEnum)
            If MyBase.ChangeProperty(mUpdateCondition, value) Then
                MyBase.OnPropertyChange("UpdateCondition")
            End If
        End Set
        Get
            Return mUpdateCondition
        End Get
    End Property

#End Region

#Region "Implementation"

    Protected Overrides Sub ClearMe()
        mField = String.Empty
        mValue = String.Empty
        ' Zero resets the enums to their first members, SetValue and Always, and the object starts
        ' invalid because Field is empty.
        mUpdateType = 0
        mUpdateCondition = 0
        mError = "Du må angi et felt"
        MyBase.SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("OrderTemplateAutoFieldID", mID)
        Cmd.CommandText = "Delete from OrderTemplateAutoFields where OrderTemplateAutoFieldID=@OrderTemplateAutoFieldID"
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            ' Number 547 is the SQL Server constraint violation raised when other rows still
            ' reference this one; it becomes a WarningException naming the field and the table
            ' read from the message, other SQL errors are rethrown, and the connection is closed
            ' in every case.
            If Ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(Ex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        ' Without a reader a new query is opened with the optional filter, and CloseConnection
        ' makes closing the reader also close SqlCon; a supplied reader is just advanced, which is
        ' how fill walks several rows.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            Cmd.CommandText = "Select OrderTemplateAutoFieldID, OrderTemplateID, Field, Value, UpdateType, UpdateCondition from OrderTemplateAutoFields"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mOrderTemplateID = SqlReader.GetInt32(1)
            ' Field and Value are read with GetString, so these columns must not be null; the
            ' integer columns convert implicitly to the enum fields.
            mField = SqlReader.GetString(2)
            mValue = SqlReader.GetString(3)
            mUpdateType = SqlReader.GetInt32(4)
            mUpdateCondition = SqlReader.GetInt32(5)
            If CloseReader Then SqlReader.Close()

            ' OnIdChanged is raised on every successful read, and the empty property name tells
            ' listeners that all properties changed.
            MyBase.SetObjectState(ObjectStateEnum.Active)
            MyBase.SetIsChanged(False)
            Me.ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)

            Return True
        Else
            ' With no row left the reader is closed even when CloseReader is False, which ends a
            ' fill loop.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "OrderTemplateAutoFieldID"
        mField = String.Empty
        mValue = String.Empty
        mError = "Du må angi et felt"
        mIsValid = False
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid = True Then
            ' A result of zero or less means the rule has no template to belong to, and the save
            ' is refused below.
            If ISNullID(mOrderTemplate, mOrderTemplateID) > 0 Then
                If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
                Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
                Cmd.Parameters.AddWithValue("OrderTemplateID", ISNullID(mOrderTemplate, mOrderTemplateID))
                Cmd.Parameters.AddWithValue("Field", mField)
                Cmd.Parameters.AddWithValue("Value", mValue)
                Cmd.Parameters.AddWithValue("UpdateType", mUpdateType)
                Cmd.Parameters.AddWithValue("UpdateCondition", mUpdateCondition)
                ' An ID of 0 marks an unsaved row; the OUTPUT clause returns the new identity,
                ' which becomes mID and raises the ID notifications.
                If mID = 0 Then
                    Cmd.CommandText = "Insert into OrderTemplateAutoFields (OrderTemplateID, Field, Value, UpdateType, UpdateCondition) output inserted.OrderTemplateAutoFieldID values (@OrderTemplateID, @Field, @Value, @UpdateType, @UpdateCondition)"
                    MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                    OnPropertyChange("ID")
                    MyBase.OnIdChanged()
                Else
                    Cmd.Parameters.AddWithValue("OrderTemplateAutoFieldID", mID)
                    Cmd.CommandText = "Update OrderTemplateAutoFields set OrderTemplateID=@OrderTemplateID, Field=@Field, Value=@Value, UpdateType=@UpdateType, UpdateCondition=@UpdateCondition where OrderTemplateAutoFieldID=@OrderTemplateAutoFieldID"
                    Cmd.ExecuteNonQuery()
                End If
                MyBase.SqlCon.Close()
            Else
                Throw New WarningException("Autofeltet hører ikke til en ordremal")
            End If
        Else
            Throw New ComponentModel.WarningException("Autofeltet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    ''' <summary>
    ''' The first call gets Nothing and opens a query filtered by the parent's ID; later calls reuse
    ''' the returned reader, left open because CloseReader is False.
    ''' </summary>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "OrderTemplateID=" & Parent.ID, False)
    End Function

    Private Sub ValidateMe()
        mError = String.Empty
        ' Example: Field set to "" keeps the error text and leaves IsValid False, while any
        ' non-empty name clears both.
        If mField = String.Empty Then mError = "Du må angi et felt"

        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Private mError As String
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' No per-column errors are reported; all validation text comes through Error.
    ''' </summary>
    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

End Class
