' Represents one ArticleCategories3 row, key plus name, as an ObjectBase subclass whose overrides
' perform loading, saving, deleting and resetting. Each path that sets mName directly calls
' ValidateMe afterwards, and the Name setter does so on any accepted change, so validity follows
' the name. Saving requires a valid object, uses mID 0 to choose insert over update, and
' afterwards fires the Shared SharedSaved event. DeleteMe and SaveMe open SqlCon if needed and
' close it themselves; FetchMe opens it and lets its reader close it.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

<ALTALIOClass("Name", "Name", "Varekategori3", "Varekategorier3")>
Public Class ArticleCategory3
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IComparable


    ''' <summary>
    ''' InitMe, ClearMe and FetchMe put String.Empty here, never Nothing.
    ''' </summary>
    Private mName As String

    ''' <summary>
    ''' Message from the latest ValidateMe call, read through Error.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' One handler on this Shared event receives the saves of every ArticleCategory3 instance.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' Short-circuit: ID 0 skips the database; for 0 or an unmatched ID the object is
        ' initialised blank.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory3ID=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
    MyBase.New()
        ' Init resets the name first, so setting a non-empty one is seen as a change.
        Init()
        Me.Name = Name
    End Sub

#End Region


#Region " Properties "


<DRANEVEXAttribute(PropertyType.StringField, "", 100, "Varekat.3", 32, "Varekat. 3")> _
Public Property Name() As String
    Get
        Return mName
    End Get
    Set(ByVal Value As String)
        ' Unchanged values skip both the notification and ValidateMe.
        If ChangeProperty(mName, Value) Then
            OnPropertyChange("Name")
            ValidateMe()
        End If
    End Set
End Property


#End Region


#Region " Implementation of abstract methods in ObjectBase "

Protected Overrides Sub DeleteMe()
    Dim Cmd As SqlCommand = SqlCon.CreateCommand
    Cmd.Parameters.AddWithValue("ArticleCategory3ID", mID)
    Cmd.CommandText = "Delete from ArticleCategories3 where ArticleCategory3ID=@ArticleCategory3ID"
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Try
        Cmd.ExecuteNonQuery()
    Catch ex As SqlException
        ' 547 is SQL Server's constraint-conflict error, raised here when other rows still use
        ' this category; the user gets a WarningException naming the category and the table
        ' extracted from ex.Message, and other errors propagate unchanged.
        If ex.Number = 547 Then
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
        Else
            Throw
        End If
    Finally
        SqlCon.Close()
    End Try
End Sub

''' <summary>
''' Reads one row into this object, from its own query when SqlReader is Nothing or from the
''' caller's reader otherwise; Filter is pasted in as a raw WHERE clause. On an empty result the
''' reader is closed and False returned.
''' </summary>
Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim Cmd As SqlCommand
    Dim NewID As Boolean

    If SqlReader Is Nothing Then
        Cmd = SqlCon.CreateCommand
        Cmd.CommandText = "Select ArticleCategory3ID, Name from ArticleCategories3"
        If Filter <> "" Then Cmd.CommandText &= " where " & Filter
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        ' Closing this reader also closes SqlCon, thanks to CloseConnection.
        SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
        ' A reload of the same key keeps NewID False and skips OnIdChanged.
        If mID <> SqlReader.GetInt32(0) Then
            mID = SqlReader.GetInt32(0)
            NewID = True
        End If

        mName = IsNull(SqlReader(1), String.Empty)

        If CloseReader Then SqlReader.Close()
        ' Values just read match the stored row, so the object is marked unchanged.
        SetObjectState(IObjectBase.ObjectStateEnum.UnChanged)
        SetIsChanged(False)
        ValidateMe()

        If NewID Then OnIdChanged()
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

        Dim Cmd As SqlCommand = SqlCon.CreateCommand()


        Cmd.Parameters.AddWithValue("Name", mName).Size = 50

        ' A zero mID means not yet in the table; the insert fills it with the new key.
        If mID = 0 Then
            ' OUTPUT inserted.ArticleCategory3ID returns the new identity to ExecuteScalar.
            Cmd.CommandText = "Insert into ArticleCategories3 (Name) output inserted.ArticleCategory3ID Values (@Name)"
            ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar()))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Cmd.Parameters.AddWithValue("ArticleCategory3ID", mID)
            Cmd.CommandText = "Update ArticleCategories3 set Name=@Name where ArticleCategory3ID=@ArticleCategory3ID"
            Cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    Else
        Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
    End If

    ' Listener errors are ignored so a stored save is not reported as failed.
    Try
        RaiseEvent SharedSaved(Me, New SavedEventArgs())
    Catch ex As Exception
    End Try
End Sub

''' <summary>
''' Resets mError, then flags an empty name; "" gives IsValid False, "Tools" gives True.
''' </summary>
Protected Sub ValidateMe()
    mError = String.Empty

    If Not mName.Length > 0 Then
        mError = "Navn kan ikke være blankt"
    End If

    If mError = String.Empty Then
        SetIsValid(True)
        Exit Sub
    End If

    SetIsValid(False)
End Sub

Protected Overrides Sub InitMe()
    mSqlId = "ArticleCategory3ID"

    mName = String.Empty


    ValidateMe()
End Sub

Protected Overrides Sub ClearMe()
    mName = String.Empty

    ValidateMe()
End Sub

#End Region


#Region " Implementation of IDataErrorInfo "
Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
        Return mError
    End Get
End Property

''' <summary>
''' Returns "" for each column name.
''' </summary>
Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
        Return String.Empty
    End Get
End Property

#End Region

#Region " Implementation of IComparable "
Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' Compares names culture-sensitively; a non-ArticleCategory3 argument throws
    ' InvalidCastException.
    Return mName.CompareTo(DirectCast(obj, ArticleCategory3).mName)
End Function
#End Region

#Region " Overrides of Object "

Public Overrides Function ToString() As String
    Return mName
End Function


#End Region

#Region " Event handlers "
''' <summary>
''' Sets the changed flag and the Modified state without touching mName.
''' </summary>
Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
    SetIsChanged(True)
    SetObjectState(IObjectBase.ObjectStateEnum.Modified)
End Sub

#End Region
End Class
