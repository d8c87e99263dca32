' Loads and saves the client-side import settings kept as a single row in the SetupClient table:
' FTP connection details, which favourite groups to import, which fields to skip and extra import
' options. The constructor fills defaults first and then overwrites them from the database, so a
' new instance shows the stored row if one exists. The three flag enums are stored as plain
' integers, so members combined with Or are saved and read back unchanged.
Imports System.ComponentModel
Imports PELLANOR

Public Class SetupClient

  ''' <summary>
  ''' Bit flags: each member is a distinct power of two, so several can be held together in one
  ''' integer column.
  ''' </summary>
  <Flags()>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum FieldToSkip
    UseSizeColor = 1
    VisibleOnNet = 2
    MinMaxStock = 4
  End Enum

  <Flags()>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum FavouritesImport
    ImportGroupStandard = 1
    ImportGroupOther = 2
    ImportGroupWaiter = 4
    ImportAsLocal = 8
    ImportShortCuts = 16
    ImportSpecial = 32
  End Enum

  <Flags()>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum Options
    ImportComboDiscounts = 1
    ImportEmployees = 2
  End Enum


#Region "Members"

  ''' <summary>
  ''' Stays 0 until Refresh finds a row; Save uses it to choose between insert and update.
  ''' </summary>
  Private mID As Integer
  Private mFtp As Boolean
  Private mFileName As String
  Private mUserName As String
  Private mPassword As String
  Private mServer As String
  Private mIncludeFavorites As FavouritesImport 'SetupClient_IncludeFavorites

  ''' <summary>
  ''' InitMe must run before Refresh so that the defaults survive when the table is empty, and mID
  ''' stays 0, making the next Save an insert.
  ''' </summary>
  Public Sub New()
    InitMe()
    Refresh()
  End Sub

#End Region

#Region "Properties"
  Property Ftp As Boolean
    Get
      Return mFtp
    End Get
    Set(ByVal Value As Boolean)
      mFtp = Value
    End Set
  End Property
  Property FileName As String
    Get
      Return mFileName
    End Get
    Set(ByVal Value As String)
      mFileName = Value
    End Set
  End Property
  Property UserName As String
    Get
      Return mUserName
    End Get
    Set(ByVal Value As String)
      mUserName = Value
    End Set
  End Property
  Property [Password] As String
    Get
      Return mPassword
    End Get
    Set(ByVal Value As String)
      mPassword = Value
    End Set
  End Property
  Property Server As String
    Get
      Return mServer
    End Get
    Set(ByVal Value As String)
      mServer = Value
    End Set
  End Property
  Property IncludeFavorites As FavouritesImport
    Get
      Return mIncludeFavorites
    End Get
    Set(Value As FavouritesImport)
      mIncludeFavorites = Value
    End Set
  End Property
  Property SkipFields As FieldToSkip
  Property ImportOptions As Options

#End Region

#Region "Methods"
  Protected Sub InitMe()
    mFileName = String.Empty
    mUserName = String.Empty
    mPassword = String.Empty
    mServer = String.Empty
    ' The default value is 1 Or 2 = 3, which imports both standard and other groups.
    mIncludeFavorites = FavouritesImport.ImportGroupStandard Or FavouritesImport.ImportGroupOther
    SkipFields = FieldToSkip.VisibleOnNet
  End Sub

  ''' <summary>
  ''' Returns Value in place of a database null, otherwise the field unchanged.
  ''' </summary>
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
    ' Only the first row returned is read, because the table is treated as holding one settings
    ' row.
    Cmd.CommandText = "select SetupClientId, Ftp, FileName, UserName, Password, Server, IncludeFavorites, SkipFields, ImportOptions from SetupClient"
    Dim SqlReader As System.Data.SqlClient.SqlDataReader = Cmd.ExecuteReader
    If SqlReader.HasRows = True Then
      SqlReader.Read()
      mID = SqlReader.Item(0)
      If SqlReader.IsDBNull(1) = True Then
        mFtp = False
      Else
        mFtp = SqlReader.GetBoolean(1)
      End If
      If SqlReader.IsDBNull(2) = True Then
        mFileName = String.Empty
      Else
        mFileName = SqlReader.GetString(2)
      End If
      If SqlReader.IsDBNull(3) = True Then
        mUserName = String.Empty
      Else
        mUserName = SqlReader.GetString(3)
      End If
      If SqlReader.IsDBNull(4) = True Then
        mPassword = String.Empty
      Else
        mPassword = SqlReader.GetString(4)
      End If
      If SqlReader.IsDBNull(5) = True Then
        mServer = String.Empty
      Else
        mServer = SqlReader.GetString(5)
      End If
      If SqlReader.IsDBNull(6) = True Then
        ' Assigning Nothing to an enum field gives 0, so a null column means no favourite flags at
        ' all rather than the InitMe default of 3.
        mIncludeFavorites = Nothing
      Else
        mIncludeFavorites = SqlReader.GetInt32(6)
      End If
      ' SkipFields and ImportOptions are read with no null check, so these columns must hold a
      ' value or GetInt32 throws.
      SkipFields = SqlReader.GetInt32(7)
      ImportOptions = SqlReader.GetInt32(8)
    End If
    SqlReader.Close()
    Con.Close()
  End Sub

  Public Sub Save()
    Dim Con As New System.Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
    Con.Open()
    Dim Cmd As System.Data.SqlClient.SqlCommand = Con.CreateCommand
    Cmd.Parameters.AddWithValue("Ftp", mFtp)
    Cmd.Parameters.AddWithValue("FileName", mFileName)
    Cmd.Parameters.AddWithValue("UserName", mUserName)
    Cmd.Parameters.AddWithValue("Password", mPassword)
    Cmd.Parameters.AddWithValue("Server", mServer)
    Cmd.Parameters.AddWithValue("IncludeFavorites", mIncludeFavorites)
    Cmd.Parameters.AddWithValue("SkipFields", SkipFields)
    ' The enum is bound explicitly as int, matching the integer column it is stored in.
    Cmd.Parameters.Add("ImportOptions", SqlDbType.Int).Value = ImportOptions
    If mID = 0 Then
      Cmd.CommandText = "Insert into setupClient (Ftp, FileName, UserName, Password, Server, IncludeFavorites, SkipFields, ImportOptions) values (@Ftp, @FileName, @UserName, @Password, @Server, @IncludeFavorites, @SkipFields, @ImportOptions)"
    Else
      ' The update has no row filter, so it writes to every row of SetupClient, in line with the
      ' one-row layout that Refresh reads.
      Cmd.CommandText = "update SetupClient set Ftp=@Ftp, FileName=@FileName, UserName=@UserName, Password=@Password, Server=@Server, IncludeFavorites=@IncludeFavorites, SkipFields=@SkipFields, ImportOptions=@ImportOptions"
    End If
    Cmd.ExecuteNonQuery()
    Con.Close()
  End Sub
#End Region

End Class
