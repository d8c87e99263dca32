' Keeps one ArticleCategories2 row, key and name, in an ObjectBase subclass whose overridden
' Fetch, Save, Delete, Init and Clear members do the table work. Loading, clearing and
' initialising all end in ValidateMe, and the Name setter validates whenever it accepts a change,
' so the valid flag reflects the current name. A save is refused while invalid, inserts when mID
' is 0 and updates otherwise, then notifies the shared SharedSaved event. SqlCon is opened only
' when closed; DeleteMe and SaveMe close it, and FetchMe hands that to the reader it opens.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

<ALTALIOClass("Name", "Name", "Varekategori2", "Varekategorier2")>
Public Class ArticleCategory2
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IComparable


    ''' <summary>
    ''' Stored as String.Empty rather than Nothing when cleared, initialised or loaded from a null
    ''' column.
    ''' </summary>
    Private mName As String

    ''' <summary>
    ''' Holds the message ValidateMe produced; Error returns it.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Declared Shared: subscribers get saves from all ArticleCategory2 objects, with sender set to
    ''' the one saved.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' For ID 0 no query runs; when no row has the ID, Init leaves a blank object rather than
        ' throwing.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory2ID=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
    MyBase.New()
        ' Init comes before the assignment, so a non-empty name counts as a change and is
        ' validated.
        Init()
        Me.Name = Name
    End Sub

#End Region


#Region " Properties "


<DRANEVEXAttribute(PropertyType.StringField, "", 100, "Varekat.2", 31, "Varekat. 2")> _
Public Property Name() As String
    Get
        Return mName
    End Get
    Set(ByVal Value As String)
        ' Only a real change, as ChangeProperty reports it, leads to notification and
        ' revalidation.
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
    Cmd.Parameters.AddWithValue("ArticleCategory2ID", mID)
    Cmd.CommandText = "Delete from ArticleCategories2 where ArticleCategory2ID=@ArticleCategory2ID"
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Try
        Cmd.ExecuteNonQuery()
    Catch ex As SqlException
        ' Error 547 signals a constraint conflict, meaning linked rows still point at this
        ' category; it is turned into a WarningException with the category name and the
        ' referencing table parsed from the message. Any other SqlException is rethrown as is.
        If ex.Number = 547 Then
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
        Else
            Throw
        End If
    Finally
        ' Closes the connection whether the delete succeeded, was rethrown or became a warning.
        SqlCon.Close()
    End Try
End Sub

''' <summary>
''' Either queries the table itself, Filter being appended after " where " as raw SQL, or reads the
''' next row from a reader the caller supplied, letting one result set fill a series of objects.
''' Returns True after filling this object, False after closing the reader when rows run out.
''' </summary>
Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim Cmd As SqlCommand
    Dim NewID As Boolean

    If SqlReader Is Nothing Then
        Cmd = SqlCon.CreateCommand
        Cmd.CommandText = "Select ArticleCategory2ID, Name from ArticleCategories2"
        If Filter <> "" Then Cmd.CommandText &= " where " & Filter
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        ' Because of CloseConnection, closing this reader, in here or in the caller, also closes
        ' SqlCon.
        SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
        ' Comparing keys first means OnIdChanged fires only when a different row is loaded.
        If mID <> SqlReader.GetInt32(0) Then
            mID = SqlReader.GetInt32(0)
            NewID = True
        End If

        mName = IsNull(SqlReader(1), String.Empty)

        ' With CloseReader False the caller keeps the reader for further rows.
        If CloseReader Then SqlReader.Close()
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

        ' An unsaved object has mID 0; after the insert mID holds the new key, so saving again
        ' updates.
        If mID = 0 Then
            ' The OUTPUT clause hands back the identity value within the same statement.
            Cmd.CommandText = "Insert into ArticleCategories2 (Name) output inserted.ArticleCategory2ID Values (@Name)"
            ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar()))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Cmd.Parameters.AddWithValue("ArticleCategory2ID", mID)
            Cmd.CommandText = "Update ArticleCategories2 set Name=@Name where ArticleCategory2ID=@ArticleCategory2ID"
            Cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    Else
        Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
    End If

    ' Handler failures are caught and dropped so the save, already in the database, still counts
    ' as done.
    Try
        RaiseEvent SharedSaved(Me, New SavedEventArgs())
    Catch ex As Exception
    End Try
End Sub

''' <summary>
''' For a blank name, e.g. "", mError gets the blank-name message and IsValid turns False; a name
''' like "Tools" leaves mError empty and IsValid True.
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
    mSqlId = "ArticleCategory2ID"

    mName = String.Empty


    ' A fresh object is invalid until a non-empty name is set.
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
''' Per-column errors are always empty; validation reports only through Error.
''' </summary>
Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
        Return String.Empty
    End Get
End Property

#End Region

#Region " Implementation of IComparable "
Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' Culture-sensitive name order; any argument that is not an ArticleCategory2 throws
    ' InvalidCastException.
    Return mName.CompareTo(DirectCast(obj, ArticleCategory2).mName)
End Function
#End Region

#Region " Overrides of Object "

Public Overrides Function ToString() As String
    Return mName
End Function


#End Region

#Region " Event handlers "
''' <summary>
''' Marks the object changed and in the Modified state on an IdChangedEventArgs event.
''' </summary>
Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
    SetIsChanged(True)
    SetObjectState(IObjectBase.ObjectStateEnum.Modified)
End Sub

#End Region
End Class
