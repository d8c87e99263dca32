Option Explicit On
Option Strict On

Imports System
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("Name", "Name", "Varekategori6", "Varekategorier6")>
Public Class ArticleCategory6
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements IComparable

    ''' <summary>
    ''' Shared, so a single handler on the class is told of the saves of every ArticleCategory6
    ''' instance; it is raised only after SaveMe's SQL has run.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)
    '***************************************************************
    '* Instansvariable
    '***************************************************************
    Private mName As String
    ''' <summary>
    ''' Message from the latest ValidateMe run: empty when valid, and read by Error and by SaveMe's
    ''' exception for an invalid object.
    ''' </summary>
    Private mError As String

    '***************************************************************
    '* Konstruktører
    '***************************************************************
    Public Sub New()
        ' Creates a new, unsaved object through the base class's Init.
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' Loads the row with the given ArticleCategory6ID. For ID 0, or an ID with no row such as 999,
    ''' it falls back to Init and the object stays new and empty.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 Then
            If FetchMe(Nothing, "ArticleCategory6ID=" & ID, True) = True Then Exit Sub
        End If
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        ' Init comes first; Name is then set through the property so notification and ValidateMe
        ' run, and New("") therefore ends invalid.
        MyBase.Init()
        Me.Name = Name
    End Sub

    <DRANEVEXAttribute(PropertyType.String,
                    "", 100, "Varekat.6", 35, "Varekat. 6")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' Only a real change, reported by ChangeProperty returning True, triggers the
            ' notification and revalidation.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    '***************************************************************
    '* Implementering af abstrakt metode til sletning af objektet
    '***************************************************************
    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlCommand

        'Vi skal bruge database forbindelsen
        '-----------------------------------
        SqlCmd = SqlCon.CreateCommand
        'Vi tilføjer nu de parametre, der skal bruges i databasekaldene
        '--------------------------------------------------------------
        SqlCmd.Parameters.AddWithValue("ArticleCategory6ID", mID)
        'Opret SQL-kald
        '--------------
        SqlCmd.CommandText = "Delete from ArticleCategories6 where ArticleCategory6ID=@ArticleCategory6ID"
        'Åbn database
        '------------
        If SqlCon.State = ConnectionState.Closed Then
            ' The connection is opened only when closed; Finally closes it on both success and
            ' failure.
            SqlCon.Open()
        End If
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As System.Data.SqlClient.SqlException
            ' 547 is SQL Server's constraint-conflict error, meaning other rows still reference
            ' this category. It becomes a WarningException with the category name and the table
            ' taken from the message; other SQL errors are rethrown as they are.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    '***************************************************************
    '* Implementering af abstrakt metode til indlæsning af objektet
    '***************************************************************
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim SqlCmd As SqlCommand
        Dim ReadOK As Boolean
        Dim IDChanged As Boolean

        'Vi vil være sikre på, at vi har en datareader, inden vi begynder
        '----------------------------------------------------------------
        If SqlReader Is Nothing Then
            'Vi skal oprette en forbindelse til databasen
            '--------------------------------------------
            SqlCmd = SqlCon.CreateCommand
            ' With no reader supplied, FetchMe builds its own SELECT; Filter is appended after
            ' WHERE as written, e.g. "ArticleCategory6ID=12" from the ID constructor, and an empty
            ' Filter reads the whole table.
            SqlCmd.CommandText = "Select ArticleCategory6ID, Name from ArticleCategories6"
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            End If

            'Åbn database
            '------------
            If SqlCon.State = ConnectionState.Closed Then
                ' The reader below uses CommandBehavior.CloseConnection, so closing it closes
                ' SqlCon too.
                SqlCon.Open()
            End If

            'Udfør søgning
            '-------------
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        'Vi skal nu indlæse alle relevante properties.
        '---------------------------------------------
        If SqlReader.Read() Then
            ' Column 0 is the ID. The ID event is raised only when it differs from mID, so
            ' reloading ID 12 into an object already at 12 raises none.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' Column 1 is Name, with String.Empty given to IsNull as the fallback for a database
            ' null, so ValidateMe receives a string.
            mName = CStr(PELLANOR.ObjectBase.IsNull(SqlReader.Item(1), String.Empty))
            ' CloseReader False leaves the ByRef reader open for the caller to read further rows
            ' into other objects; True closes it along with the connection.
            If CloseReader = True Then SqlReader.Close()

            'Markér objektets tilstand som ikke-kvær og sidste handling som load
            '-------------------------------------------------------------------
            SetObjectState(IObjectBase.ObjectStateEnum.NotDirty)
            ' A freshly loaded object is marked unchanged before validation, the ID event and the
            ' empty-name property change, which by convention stands for every property, are
            ' raised.
            SetIsChanged(False)
            ValidateMe()
            If IDChanged = True Then OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' If there is no row, the reader is closed and False is returned, leaving mID and
            ' mName untouched.
            SqlReader.Close()
            ReadOK = False
        End If
        Return ReadOK
    End Function

    '***************************************************************
    '* Implementering af abstrakt metode til lagring objektet
    '***************************************************************
    Protected Overrides Sub SaveMe()
        Dim SqlCmd As SqlCommand

        'Vi gemmer kun, hvis objektet er gyldigt
        '---------------------------------------
        If IsValid = True Then
            'Initiér Save-kald og tilføj de nødvendige parametre
            '---------------------------------------------------
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName).Size = 50
            ' mID 0 means not yet stored: the INSERT returns the new identity through its OUTPUT
            ' clause and ExecuteScalar, and it lands in mID before the ID notifications. Otherwise
            ' the existing row's Name is updated.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ArticleCategories6 (Name) output inserted.ArticleCategory6ID Values (@Name)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("ArticleCategory6ID", mID)
                SqlCmd.CommandText = "Update ArticleCategories6 set Name=@Name where ArticleCategory6ID=@ArticleCategory6ID"
                SqlCmd.ExecuteNonQuery()
            End If

            'Luk Save
            '--------
            SqlCon.Close()
        Else
            ' Nothing is written for an invalid object; the exception includes mError, e.g. the
            ' blank-name message, and SharedSaved is skipped.
            Throw New WarningException("varekategorien er ikke gyldig" + vbCrLf + mError)
        End If

        ' Any exception from a SharedSaved handler is swallowed, so a failing listener does not
        ' make a completed save look failed.
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception
        End Try

    End Sub

    '***************************************************************
    '* Metode til validering af BO-instansen
    '***************************************************************
    Protected Sub ValidateMe()
        mError = String.Empty
        ' Name is the only rule: "Tools" gives an empty mError and IsValid True, and "" gives the
        ' blank-name message and IsValid False.
        If mName.Length <= 0 Then
            mError = "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    '***************************************************************
    '* Metoder til konstruktion af objekter
    '***************************************************************
    Protected Overrides Sub InitMe()
        ' mSqlId tells the base class the key column name; the empty Name makes a new object
        ' invalid until it is named.
        mSqlId = "ArticleCategory6ID"
        'Instantér objektets properties
        '------------------------------
        mName = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        ' Clearing empties Name, so the object is invalid again until a Name is assigned.
        mName = String.Empty
        ValidateMe()
    End Sub

#Region "IDataErrorInfo implementering"
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Per-column errors are not reported: any column name yields an empty string, and the message
    ''' is available only through Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Sorts by Name using the culture-aware String.CompareTo. A non-ArticleCategory6 argument
        ' throws InvalidCastException, and Nothing throws NullReferenceException on .mName.
        Return Me.mName.CompareTo(DirectCast(obj, ArticleCategory6).mName)
    End Function

    Public Overrides Function ToString() As String
        ' The category displays as its Name wherever it is converted to text.
        Return mName
    End Function

    Private Sub LinkedPropertyIDChanged(sender As Object, e As IdChangedEventArgs)
        ' On an IdChangedEventArgs event it handles, this flags the object as changed and sets its
        ' state to Changed, the reverse of the NotDirty state left by FetchMe.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub
End Class
