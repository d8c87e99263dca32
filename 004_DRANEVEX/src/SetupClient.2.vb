' Loads and saves client-side import settings kept in the SetupClient table, opening its own
' connection for each call rather than using a business-object base class. The constructor applies
' defaults in InitMe and then overlays the stored row through Refresh. When no row exists, the
' defaults stay and mID stays 0, which makes Save insert rather than update. The three Flags enums
' each store a combination of options as one integer column.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class SetupClient

#Region "Properties"
    ''' <summary>
    ''' Flag values are powers of two so they combine with Or; for example, UseSizeColor Or
    ''' MinMaxStock is stored as 5.
    ''' </summary>
    <Flags()> _
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum FieldToSkip
        UseSizeColor = 1
        VisibleOnNet = 2
        MinMaxStock = 4
    End Enum
    <Flags()> _
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum FavouritesImport
        ImportGroupStandard = 1
        ImportGroupOther = 2
        ImportGroupWaiter = 4
        ImportAsLocal = 8
        ImportShortCuts = 16
        ImportSpecial = 32
    End Enum
    <Flags()> _
    <TypeConverter(GetType(LocalizedEnumConverter))> _
    Public Enum Options
        ImportComboDiscounts = 1
    End Enum
    Private mID As Integer
    Private mFtp As Boolean
    Private mFileName As String
    Private mUserName As String
    Private mPassword As String
    Private mServer As String
    Private mIncludeFavorites As FavouritesImport
    Public Sub New()
        InitMe()
        Refresh()
    End Sub
#End Region
#Region "Properties"
    Public Property Ftp() As Boolean
        Get
            Return mFtp
        End Get
        Set(ByVal value As Boolean)
            mFtp = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            mUserName = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property
    Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(ByVal value As String)
            mServer = value
        End Set
    End Property
    Public Property IncludeFavorites() As FavouritesImport
        Get
            Return mIncludeFavorites
        End Get
        Set(ByVal value As FavouritesImport)
            mIncludeFavorites = value
        End Set
    End Property
    Public Property SkipFields As FieldToSkip
    Public Property ImportOptions As Options
#End Region
    Protected Sub InitMe()
        mFileName = String.Empty
        mUserName = String.Empty
        mPassword = String.Empty
        mServer = String.Empty
        ' Default favourites are the standard and other groups, 1 Or 2, stored as 3. VisibleOnNet
        ' is skipped by default.
        mIncludeFavorites = FavouritesImport.ImportGroupStandard Or FavouritesImport.ImportGroupOther
        SkipFields = FieldToSkip.VisibleOnNet
    End Sub

    ''' <summary>
    ''' Returns the fallback Value when Field is DBNull, and Field itself otherwise.
    ''' </summary>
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
        SqlCmd.CommandText = "select SetupClientId, Ftp, FileName, UserName, Password, Server, IncludeFavorites, SkipFields, ImportOptions from SetupClient"
        Dim SqlR As SqlDataReader = SqlCmd.ExecuteReader()
        ' Only the first row is read; with no rows, every field keeps its InitMe value.
        If SqlR.HasRows Then
            SqlR.Read()
            mID = SqlR(0)
            If SqlR.IsDBNull(1) Then
                mFtp = False
            Else
                mFtp = SqlR.GetBoolean(1)
            End If

            If SqlR.IsDBNull(2) Then
                mFileName = String.Empty
            Else
                mFileName = SqlR.GetString(2)
            End If
            If SqlR.IsDBNull(3) Then
                mUserName = String.Empty
            Else
                mUserName = SqlR.GetString(3)
            End If
            If SqlR.IsDBNull(4) Then
                mPassword = String.Empty
            Else
                mPassword = SqlR.GetString(4)
            End If
            If SqlR.IsDBNull(5) Then
                mServer = String.Empty
            Else
                mServer = SqlR.GetString(5)
            End If
            If SqlR.IsDBNull(6) Then
                ' A NULL favourites column means no favourites flags at all, not the default set
                ' from InitMe.
                mIncludeFavorites = 0
            Else
                mIncludeFavorites = SqlR.GetInt32(6)
            End If
            ' These two columns are read without a NULL check, so they must hold an integer.
            SkipFields = CType(SqlR.GetInt32(7), FieldToSkip)
            ImportOptions = CType(SqlR.GetInt32(8), Options)
        End If
        SqlR.Close()
        SqlCon.Close()
    End Sub
    Public Sub Save()
        Dim SqlCon As New SqlConnection(PELLANOR.Database.CurrentDatabase)
        SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("Ftp", mFtp)
        SqlCmd.Parameters.AddWithValue("FileName", mFileName)
        SqlCmd.Parameters.AddWithValue("UserName", mUserName)
        SqlCmd.Parameters.AddWithValue("Password", mPassword)
        SqlCmd.Parameters.AddWithValue("Server", mServer)
        SqlCmd.Parameters.AddWithValue("IncludeFavorites", mIncludeFavorites)
        SqlCmd.Parameters.AddWithValue("SkipFields", SkipFields)
        ' Typed explicitly as Int so the enum goes to the database as its integer value.
        SqlCmd.Parameters.Add("ImportOptions", SqlDbType.Int).Value = ImportOptions
        ' mID is 0 only when Refresh found no row, so the first save inserts one.
        If mID = 0 Then
            SqlCmd.CommandText = "Insert into setupClient (Ftp, FileName, UserName, Password, Server, IncludeFavorites, SkipFields, ImportOptions) values (@Ftp, @FileName, @UserName, @Password, @Server, @IncludeFavorites, @SkipFields, @ImportOptions)"

        Else
            ' With no where clause, the update writes every row of the table, matching Refresh,
            ' which treats the table as a single settings row.
            SqlCmd.CommandText = "update SetupClient set Ftp=@Ftp, FileName=@FileName, UserName=@UserName, Password=@Password, Server=@Server, IncludeFavorites=@IncludeFavorites, SkipFields=@SkipFields, ImportOptions=@ImportOptions"
        End If
        SqlCmd.ExecuteNonQuery()
        SqlCon.Close()
    End Sub

End Class
