' Turns text entries into database entries for display. Each string holds a connection string,
' optionally followed by a tab and a display name. The constructor splits it once and stores the
' name, database name and server, which the read-only properties then return.
Imports System.Data.Common

Public Class DataBaseItem

#Region "Fields"

    Dim mDataBaseItemString As String
    Dim mName As String
    Dim mDbName As String
    Dim mServer As String
    Dim mConnectionString As String

#End Region

#Region "Shared Constructors"

    ''' <summary>
    ''' Creates one entry per string in input order, duplicates included, each through the parsing
    ''' constructor.
    ''' </summary>
    Public Shared Function GenerateDatabaseItems(ByVal DatabaseItemsStrings As System.Collections.Specialized.StringCollection) As SmartList(Of DataBaseItem)
        Dim mReturn As New SmartList(Of DataBaseItem)
        For Each Text As String In DatabaseItemsStrings
            mReturn.Add(New DataBaseItem(Text))
        Next
        Return mReturn
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves every field Nothing, so all properties return Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal DataBaseItemString As String)
        mDataBaseItemString = DataBaseItemString
        ' With a tab, only the first two fields are used: "conn<TAB>Sales" gives connection string
        ' "conn" and name "Sales". Without a tab, the name falls back to the database name read
        ' from the connection string.
        If DataBaseItemString.Contains(ControlChars.Tab) Then
            Dim X As String() = DataBaseItemString.Split(ControlChars.Tab)
            mConnectionString = X(0)
            mName = X(1)
            mDbName = DataBase.DataBaseName(mConnectionString)
        Else
            mConnectionString = DataBaseItemString
            mDbName = DataBase.DataBaseName(mConnectionString)
            mName = mDbName
        End If
        mServer = DataBase.ServerName(mConnectionString)
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property ServerAndDbName() As String
        Get
            ' Gives the database name and the server on two separate lines.
            Return mDbName & ControlChars.NewLine & mServer
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
    End Property

    Public ReadOnly Property DataBaseItemString() As String
        Get
            Return mDataBaseItemString
        End Get
    End Property

#End Region

#Region "Overridden Functions"

    ''' <summary>
    ''' Lets lists and combo boxes that show the object display Name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

End Class
