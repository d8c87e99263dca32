' Loads and saves the head-office send settings kept as a single row in the SetupHq table: the
' last-update time, whether status and pictures are sent, and flag-coded send options. The
' constructor sets a fallback last-update time and then reads the stored row over it. Save inserts
' while no row has been read and otherwise updates.
Imports System.ComponentModel
Imports PELLANOR

Public Class SetupHq

  <Flags()>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum Options
    ''' <summary>
    ''' A flags value stored as an integer; any further option would take the next power of two.
    ''' </summary>
    SendComboDiscounts = 1
  End Enum

#Region "Members"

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
  Property LastUpdate As DateTime
    Get
      Return mLastUpdate
    End Get
    Set(ByVal Value As DateTime)
      mLastUpdate = Value
    End Set
  End Property
  Property SendStatus As Boolean
    Get
      Return mSendStatus
    End Get
    Set(ByVal Value As Boolean)
      mSendStatus = Value
    End Set
  End Property
  Property NoPictures As Boolean
    Get
      Return mNoPictures
    End Get
    Set(Value As Boolean)
      mNoPictures = Value
    End Set
  End Property
  Property SendOptions As Options

#End Region

#Region "Methods"
  Protected Sub InitMe()
    ' Fallback used when there is no row or the column is null; Refresh uses the same literal.
    mLastUpdate = #1/1/2000#
  End Sub

  Protected Function IsNull(Field As Object, Value As Object) As Object
    If IsDBNull(Field) = True Then
      Return Value
    Else
      Return Field
    End If
  End Function

  Public Sub Refresh()
    Dim Con As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
    Con.Open()
    Dim Cmd As System.Data.SqlClient.SqlCommand = Con.CreateCommand
    Cmd.CommandText = "select SetupHqId, LastUpdate, SendStatus, NoPictures, SendOptions from SetupHq"
    Dim SqlReader As System.Data.SqlClient.SqlDataReader = Cmd.ExecuteReader
    If SqlReader.HasRows = True Then
      SqlReader.Read()
      mID = SqlReader.Item(0)
      ' IsNull substitutes the fallback for database nulls, but SendOptions below has no such
      ' check and must hold a value.
      mLastUpdate = IsNull(SqlReader.Item(1), #1/1/2000#)
      mSendStatus = IsNull(SqlReader.Item(2), False)
      mNoPictures = IsNull(SqlReader.Item(3), False)
      SendOptions = SqlReader.GetInt32(4)
    End If
    SqlReader.Close()
    Con.Close()
  End Sub

  Public Sub Save()
    Dim Con As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
    Con.Open()
    Dim Cmd As System.Data.SqlClient.SqlCommand = Con.CreateCommand
    Cmd.Parameters.AddWithValue("LastUpdate", mLastUpdate)
    Cmd.Parameters.AddWithValue("SendStatus", mSendStatus)
    Cmd.Parameters.AddWithValue("NoPictures", mNoPictures)
    Cmd.Parameters.Add("SendOptions", SqlDbType.Int).Value = SendOptions
    If mID = 0 Then
      Cmd.CommandText = "Insert into setupHq (LastUpdate, SendStatus, NoPictures, SendOptions) values (@LastUpdate, @SendStatus, @NoPictures, @SendOptions)"
    Else
      ' There is no row filter, so every row in SetupHq receives these values.
      Cmd.CommandText = "update SetupHq set LastUpdate=@LastUpdate, SendStatus=@SendStatus, NoPictures=@NoPictures, SendOptions=@SendOptions"
    End If
    Cmd.ExecuteNonQuery()
    Con.Close()
  End Sub
#End Region

End Class
