' Loads and saves headquarters send settings kept in the SetupHq table, opening its own connection
' for each call. The constructor sets the default last-update time, then Refresh overlays the
' stored row. When no row exists, mID stays 0 and Save inserts one; otherwise Save updates.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class SetupHq

#Region "Properties"
    <Flags()> _
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum Options
        SendComboDiscounts = 1
    End Enum
    Private mID As Integer
    Private mLastUpdate As DateTime
    Private mSendStatus As Boolean
    Private mNoPictures As Boolean

    Public Sub New()
        InitMe()
        Refresh()
    End Sub

#End Region
#Region "Properties"
    Public Property LastUpdate() As DateTime
        Get
            Return mLastUpdate
        End Get
        Set(ByVal value As DateTime)
            mLastUpdate = value
        End Set
    End Property
    Public Property SendStatus() As Boolean
        Get
            Return mSendStatus
        End Get
        Set(ByVal value As Boolean)
            mSendStatus = value
        End Set
    End Property
    Public Property NoPictures() As Boolean
        Get
            Return mNoPictures
        End Get
        Set(ByVal value As Boolean)
            mNoPictures = value
        End Set
    End Property

    Public Property SendOptions As Options

#End Region
    Protected Sub InitMe()
        ' The same fixed default date is used in Refresh when the stored LastUpdate is NULL.
        mLastUpdate = #1/1/2000#
    End Sub

    Protected Function IsNull(ByVal Field As Object, ByVal Value As Object) As Object
        If IsDBNull(Field) Then
            Return Value
        Else
            Return Field
        End If
    End Function
    Public Sub Refresh()
        Dim SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.CommandText = "select SetupHqId, LastUpdate, SendStatus, NoPictures, SendOptions from SetupHq"
        Dim SqlR As SqlDataReader = SqlCmd.ExecuteReader()
        ' Only the first row is read, and NULL columns fall back through IsNull to the default
        ' date or False.
        If SqlR.HasRows Then
            SqlR.Read()
            mID = SqlR(0)
            mLastUpdate = IsNull(SqlR(1), #1/1/2000#)
            mSendStatus = IsNull(SqlR(2), False)
            mNoPictures = IsNull(SqlR(3), False)
            ' SendOptions is read without a NULL check, so the column must hold an integer.
            SendOptions = CType(SqlR.GetInt32(4), Options)

        End If
        SqlR.Close()
        SqlCon.Close()
    End Sub
    Public Sub Save()
        Dim SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("LastUpdate", mLastUpdate)
        SqlCmd.Parameters.AddWithValue("SendStatus", mSendStatus)
        SqlCmd.Parameters.AddWithValue("NoPictures", mNoPictures)
        ' Typed explicitly as Int so the Flags enum is written as its integer value.
        SqlCmd.Parameters.Add("SendOptions", SqlDbType.Int).Value = SendOptions

        If mID = 0 Then
            SqlCmd.CommandText = "Insert into setupHq (LastUpdate, SendStatus, NoPictures, SendOptions) values (@LastUpdate, @SendStatus, @NoPictures, @SendOptions)"

        Else
            ' With no where clause, the update covers every row, matching Refresh, which reads the
            ' table as one settings row.
            SqlCmd.CommandText = "update SetupHq set LastUpdate=@LastUpdate, SendStatus=@SendStatus, NoPictures=@NoPictures, SendOptions=@SendOptions"
        End If
        SqlCmd.ExecuteNonQuery()
        SqlCon.Close()
    End Sub

End Class
