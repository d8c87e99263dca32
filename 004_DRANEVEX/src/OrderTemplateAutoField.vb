' Keeps one row of OrderTemplateAutoFields, holding a field name, a value, an UpdateType and an
' UpdateCondition, tied to an order template. An object created under its parent keeps both the
' parent's ID and the parent object. It is loaded either by FetchMe with a filter or row by row
' from a reader through fill. SaveMe writes only when a field name is set and the parent key
' resolves above zero, and raises a WarningException otherwise. Both enum settings are stored and
' read back as their integer values.
Imports PELLANOR.SharedDataTypes
Imports PELLANOR.StringUtilities
Imports PELLANOR
<ALTALIOClassAttribute("Field,Value,UpdateType,UpdateCondition", "Field")>
Public Class OrderTemplateAutoField
    Inherits PELLANOR.ObjectBase
    Implements PELLANOR.IChild
    Implements System.ComponentModel.IDataErrorInfo


#Region " Properties "
    ''' <summary>
    ''' Holds the parent key as read from the row or taken at construction; SaveMe passes it,
    ''' together with mOrderTemplate, to ISNullID to find the key to write.
    ''' </summary>
    Private mOrderTemplateID As Integer
    ''' <summary>
    ''' Set only by the parent constructor; FetchMe does not fill it.
    ''' </summary>
    Private mOrderTemplate As OrderTemplate

    <PELLANOR.ALTALIOAttribute(PropertyType.String, "", 100, "Felt")> Public Property Field() As String
        Get
            Return mField
        End Get
        Set(ByVal Value As String)
            ' Validation runs before the change notice here, so handlers already see the updated
            ' Error and IsValid.
            If ChangeProperty(mField, Value) Then
                ValidateMe()
                OnPropertyChange("Field")
            End If
        End Set
    End Property
    Private mField As String

    <PELLANOR.ALTALIOAttribute(PropertyType.String, "", 200, "Verdi")> Public Property Value() As String
        Get
            Return mValue
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mValue, Value) Then OnPropertyChange("Value")
        End Set
    End Property
    Private mValue As String

    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum UpdateTypeEnum As Integer
        SetValue
        AskValue
        AddValue
        AddValueOnNewLine
    End Enum
    <ALTALIOAttribute(PropertyType.String, "", 100, "Type")>
    Public Property UpdateType() As UpdateTypeEnum
        Get
            Return mUpdateType
        End Get
        Set(ByVal value As UpdateTypeEnum)
            If ChangeProperty(mUpdateType, value) Then OnPropertyChange("UpdateType")
        End Set
    End Property
    Private mUpdateType As UpdateTypeEnum

    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum UpdateConditionEnum As Integer
        Always
        IsEmpty
    End Enum
    <ALTALIOAttribute(PropertyType.String, "", 100, "Betingelse")>
    Public Property UpdateCondition() As UpdateConditionEnum
        Get
            Return mUpdateCondition
        End Get
        Set(ByVal value As UpdateConditionEnum)
            If ChangeProperty(mUpdateCondition, value) Then OnPropertyChange("UpdateCondition")
        End Set
    End Property
    Private mUpdateCondition As UpdateConditionEnum
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' Parent is assigned to an OrderTemplate field, so it must be an OrderTemplate; its ID may
    ''' still be 0 if the parent is unsaved.
    ''' </summary>
    Public Sub New(Parent As PELLANOR.ObjectBase)
        MyBase.Init()
        mOrderTemplateID = Parent.ID
        mOrderTemplate = Parent
    End Sub
#End Region


#Region " Base events "
    ''' <summary>
    ''' Restores SetValue, Always and the missing-field message; mID and the parent link are left as
    ''' they are.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mField = String.Empty
        mValue = String.Empty
        mUpdateType = UpdateTypeEnum.SetValue
        mUpdateCondition = UpdateConditionEnum.Always

        mError = "Du må angi et felt"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()

        Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

        Sqlcmd.Parameters.AddWithValue("OrderTemplateAutoFieldID", mID)

        Sqlcmd.CommandText = "Delete from OrderTemplateAutoFields where OrderTemplateAutoFieldID=@OrderTemplateAutoFieldID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Sqlcmd.ExecuteNonQuery()

        Catch ex As System.Data.SqlClient.SqlException
            ' A foreign-key violation becomes a WarningException naming this field and the table
            ' from the error text; other SQL errors pass through.
            If ex.Number = 547 Then 'Foreign constraint)
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                                                                mField, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try


    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        ' Without a reader, Filter is appended verbatim after WHERE, and the reader owns the
        ' connection through CloseConnection.
        If SqlReader Is Nothing Then

            Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
            Sqlcmd.CommandText = "Select OrderTemplateAutoFieldID, OrderTemplateID, Field, " &
                                               "Value, UpdateType, UpdateCondition from OrderTemplateAutoFields"

            If Filter <> "" Then Sqlcmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Sqlcmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then

            mID = SqlReader.GetInt32(0)
            mOrderTemplateID = SqlReader.GetInt32(1)
            mField = SqlReader.GetString(2)
            mValue = SqlReader.GetString(3)
            ' The stored integers are cast straight back to the enums.
            mUpdateType = CType(SqlReader.GetInt32(4), UpdateTypeEnum)
            mUpdateCondition = CType(SqlReader.GetInt32(5), UpdateConditionEnum)

            ' fill passes False here so the caller's reader stays open for the next child.
            If CloseReader Then SqlReader.Close()

            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Exists)

            SetIsChanged(False)

            ValidateMe()
            ' Unlike the other classes, this one fires OnIdChanged on every load, even when the ID
            ' is unchanged.
            OnIdChanged()
            OnPropertyChange(String.Empty)


            Return True
        Else

            ' With no rows left, the reader is closed, so a caller's loop over fill ends when this
            ' returns False.
            SqlReader.Close()
            Return False

        End If
    End Function
    Protected Overrides Sub InitMe()

        mSqlId = "OrderTemplateAutoFieldID"
        mField = String.Empty
        mValue = String.Empty

        ' mUpdateType and mUpdateCondition stay at zero, which means SetValue and Always, the same
        ' values ClearMe sets.
        mError = "Du må angi et felt"

        mIsValid = False

    End Sub
    Protected Overrides Sub SaveMe()

        If IsValid Then

            ' ISNullID resolves the parent key from the stored parent object and ID; a result of 0
            ' or less blocks the save with the message below.
            If ISNullID(mOrderTemplate, mOrderTemplateID) > 0 Then

                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

                Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
                Sqlcmd.Parameters.AddWithValue("OrderTemplateID", ISNullID(mOrderTemplate, mOrderTemplateID))

                Sqlcmd.Parameters.AddWithValue("Field", mField)
                Sqlcmd.Parameters.AddWithValue("Value", mValue)
                ' Enum values are sent to the database as their underlying integers.
                Sqlcmd.Parameters.AddWithValue("UpdateType", mUpdateType)
                Sqlcmd.Parameters.AddWithValue("UpdateCondition", mUpdateCondition)

                If mID = 0 Then

                    Sqlcmd.CommandText = "Insert into OrderTemplateAutoFields (OrderTemplateID, Field, Value, " &
                        "UpdateType, UpdateCondition) output inserted.OrderTemplateAutoFieldID values (@OrderTemplateID, " &
                        "@Field, @Value, @UpdateType, @UpdateCondition)"

                    ChangeProperty(mID, Convert.ToInt32(Sqlcmd.ExecuteScalar))
                    OnPropertyChange("ID")
                    OnIdChanged()

                Else

                    Sqlcmd.Parameters.AddWithValue("OrderTemplateAutoFieldID", mID)
                    ' The update also rewrites OrderTemplateID, so the row follows the parent key
                    ' resolved at save time.
                    Sqlcmd.CommandText = "Update OrderTemplateAutoFields set OrderTemplateID=@OrderTemplateID, Field=@Field, " &
                        "Value=@Value, UpdateType=@UpdateType, UpdateCondition=@UpdateCondition where OrderTemplateAutoFieldID=@OrderTemplateAutoFieldID"

                    Sqlcmd.ExecuteNonQuery()
                End If

                SqlCon.Close()

            Else

                Throw New System.ComponentModel.WarningException("Autofeltet hører ikke til en ordremal")

            End If


        Else

            Throw New System.ComponentModel.WarningException("Autofeltet er ikke gyldig" & vbCrLf & mError)

        End If

    End Sub
#End Region

#Region " Interface members "
    Public Overloads Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' With Reader Nothing, this opens a query filtered on the parent, such as
        ' "OrderTemplateID=7" for parent 7, and hands the open reader back through ByRef. Each
        ' later call with that reader reads one row, ignoring Parent, until none is left and the
        ' reader closes.
        Return Me.FetchMe(Reader, "OrderTemplateID=" & Parent.ID, False)
    End Function


    Private mError As String
    Private Overloads Sub ValidateMe()

        mError = String.Empty
        ' In Visual Basic, = treats Nothing as equal to an empty string, so a Nothing field fails
        ' this check too.
        If mField = String.Empty Then mError = "Du må angi et felt"

        If mError = String.Empty Then
            SetIsValid(True)

        Else
            SetIsValid(False)
        End If
    End Sub
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property


    ''' <summary>
    ''' Per-column messages are not used; only Error reports problems.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region


End Class
