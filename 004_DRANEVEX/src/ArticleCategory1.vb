' Maps one row of ArticleCategories1, an integer key and a name, onto an ObjectBase subclass
' through the overridable FetchMe, SaveMe, DeleteMe, InitMe and ClearMe. Every direct write to
' mName is followed by ValidateMe, and so is every change the Name setter accepts, so IsValid and
' mError track the name. SaveMe writes only a valid object, picks insert or update from whether
' mID is still 0, and then raises the class-wide SharedSaved event. The shared SqlCon is opened
' only when closed; DeleteMe and SaveMe close it themselves, while FetchMe leaves that to its
' reader.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

<ALTALIOClass("Name", "Name", "Varekategori1", "Varekategorier1")>
Public Class ArticleCategory1
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IComparable


    ''' <summary>
    ''' Never left Nothing by InitMe, ClearMe or FetchMe, which store String.Empty instead.
    ''' </summary>
    Private mName As String

    ''' <summary>
    ''' Last ValidateMe message; empty while the object is valid.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Shared, so one subscription hears the saves of every ArticleCategory1 instance, with the
    ''' saved instance as sender.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region " Constructors "
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' OrElse skips the query for ID 0; for 0 or an unmatched ID, Init gives a blank new object
        ' instead of an error.
        If ID = 0 OrElse Not FetchMe(Nothing, "ArticleCategory1ID=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Name As String)
    MyBase.New()
        ' Init runs first, so the setter compares against the empty name and reports and validates
        ' any non-empty value.
        Init()
        Me.Name = Name
    End Sub

#End Region


#Region " Properties "


<DRANEVEXAttribute(PropertyType.StringField, "", 100, "Varekat.1", 30, "Varekat. 1")> _
Public Property Name() As String
    Get
        Return mName
    End Get
    Set(ByVal Value As String)
        ' Notification and validation run only when ChangeProperty reports a change, so assigning
        ' the same name again raises nothing.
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
    Cmd.Parameters.AddWithValue("ArticleCategory1ID", mID)
    Cmd.CommandText = "Delete from ArticleCategories1 where ArticleCategory1ID=@ArticleCategory1ID"
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Try
        Cmd.ExecuteNonQuery()
    Catch ex As SqlException
        ' SQL Server error 547 is a constraint conflict, here rows elsewhere still referencing
        ' this category; it becomes a WarningException naming the category and the table read from
        ' the server message, while other SQL errors are rethrown unchanged.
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
''' With SqlReader Nothing it runs its own query, with Filter appended as a raw WHERE clause such as
''' "ArticleCategory1ID=5"; otherwise it reads the next row of the caller's reader, so one reader
''' can fill many objects in turn. With no row it closes the reader and returns False.
''' </summary>
Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim Cmd As SqlCommand
    Dim NewID As Boolean

    If SqlReader Is Nothing Then
        Cmd = SqlCon.CreateCommand
        Cmd.CommandText = "Select ArticleCategory1ID, Name from ArticleCategories1"
        If Filter <> "" Then Cmd.CommandText &= " where " & Filter
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        ' CloseConnection ties SqlCon to the reader, so closing the reader here or in the caller
        ' also closes the connection.
        SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
        ' NewID is set only for a different key, so OnIdChanged fires for a new row but not for a
        ' reload of the same one.
        If mID <> SqlReader.GetInt32(0) Then
            mID = SqlReader.GetInt32(0)
            NewID = True
        End If

        mName = IsNull(SqlReader(1), String.Empty)

        If CloseReader Then SqlReader.Close()
        ' The loaded values match the database, so the object is marked unchanged before
        ' validation and notification.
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

        ' mID 0 means not yet stored; the insert stores the new key, so the next save of this
        ' object updates instead.
        If mID = 0 Then
            ' OUTPUT inserted.ArticleCategory1ID returns the generated key from the insert itself,
            ' read by ExecuteScalar.
            Cmd.CommandText = "Insert into ArticleCategories1 (Name) output inserted.ArticleCategory1ID Values (@Name)"
            ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar()))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            Cmd.Parameters.AddWithValue("ArticleCategory1ID", mID)
            Cmd.CommandText = "Update ArticleCategories1 set Name=@Name where ArticleCategory1ID=@ArticleCategory1ID"
            Cmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    Else
        ' Nothing is written; the ValidateMe message goes on the warning's second line.
        Throw New WarningException("varekategorien er ikke gyldig" & vbNewLine & mError)
    End If

    ' Listener exceptions are swallowed so a failing handler cannot make a completed insert or
    ' update look failed.
    Try
        RaiseEvent SharedSaved(Me, New SavedEventArgs())
    Catch ex As Exception
    End Try
End Sub

''' <summary>
''' Clears mError first so an old message cannot linger; Name "" gives the blank-name message and
''' IsValid False, Name "Tools" gives IsValid True.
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
    ' Names this table's key column in the inherited mSqlId field.
    mSqlId = "ArticleCategory1ID"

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
''' Empty for every column, so bound controls show no per-field error; the only message is Error.
''' </summary>
Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
    Get
        Return String.Empty
    End Get
End Property

#End Region

#Region " Implementation of IComparable "
Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' Orders by name with culture-sensitive String.CompareTo; obj must be an ArticleCategory1, or
    ' DirectCast throws InvalidCastException.
    Return mName.CompareTo(DirectCast(obj, ArticleCategory1).mName)
End Function
#End Region

#Region " Overrides of Object "

Public Overrides Function ToString() As String
    Return mName
End Function


#End Region

#Region " Event handlers "
''' <summary>
''' Flags this object as changed and Modified although none of its own fields changed.
''' </summary>
Private Sub LinkedPropertyIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
    SetIsChanged(True)
    SetObjectState(IObjectBase.ObjectStateEnum.Modified)
End Sub

#End Region
End Class
