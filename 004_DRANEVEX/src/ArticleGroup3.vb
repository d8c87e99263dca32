' Maps one row of the ArticleGroup3s table onto an editable object. The constructors either load a
' row through FetchMe or start blank through Init. The property setters record changes and rerun
' ValidateMe, and the overridden DeleteMe, FetchMe and SaveMe run their SQL on the base class
' connection. Validity rests on a non-empty name, and SaveMe refuses to write an invalid object.
' Setting ArticleGroup3No also works as a lookup that can replace the whole object with an
' existing row, and each successful save raises the shared SharedSaved event.
Imports System.ComponentModel

<PELLANOR.ALTALIOClassAttribute("ID,Name,ArticleGroup3No", "Name")>
Public Class ArticleGroup3
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo, IComparable

    ''' <summary>
    ''' Declared Shared, so one subscription hears saves from every ArticleGroup3 instance; SaveMe
    ''' raises it only after the insert or update has run.
    ''' </summary>
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

    Private mArticleGroup3No As Integer
    Private mName As String
    ''' <summary>
    ''' Current validation message, where empty means ValidateMe found no problem;
    ''' IDataErrorInfo.Error returns it and SaveMe puts it in its exception.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        ' Init runs only when ID is 0 or no row matches; on a match every field comes from the
        ' fetched row instead.
        If ID = 0 OrElse FetchMe(Nothing, "ArticleGroup3ID=" & CStr(ID), True) = False Then
            MyBase.Init()
        End If
    End Sub

    Sub New(ByVal Name As String)
        MyBase.Init()
        ' Assigned through the property rather than the field, so the change is recorded and
        ' ValidateMe can mark the object valid.
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies the fields directly, without calling Init or FetchMe, and marks the copy valid with
    ''' an empty error whatever the original's state was.
    ''' </summary>
    Public Sub New(ByVal Original As DRANEVEX.ArticleGroup3)
        mSqlId = "ArticleGroup3ID"
        mError = String.Empty
        MyBase.mIsValid = True
        mID = Original.mID
        mName = Original.mName
        mArticleGroup3No = Original.mArticleGroup3No
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.IntegerX, "", 100, "Varegr.3 nr")>
    Public Property ArticleGroup3No() As Integer
        Get
            Return mArticleGroup3No
        End Get
        Set(value As Integer)
            If mArticleGroup3No <> value Then
                If value <> 0 Then
                    ' A non-zero number that matches a row loads that row into this object,
                    ' replacing ID and name, and leaves without recording a change; e.g. setting 5
                    ' while row ID 12 holds number 5 turns this object into row 12 and raises
                    ' IdChanged.
                    If FetchMe(Nothing, "ArticleGroup3No=" & CStr(value), True) = True Then Exit Property
                End If
                ' Reached only when no row has the number; with DenyCreate set an unknown non-zero
                ' number is rejected, while 0 always passes as a plain change.
                If value <> 0 AndAlso DenyCreate = True Then
                    Throw New ComponentModel.WarningException(GetClassName() & " ikke funnet")
                End If
                Me.ChangeProperty(mArticleGroup3No, value)
                MyBase.OnPropertyChange("ArticleGroup3No")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Varegr.3 navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' The events and revalidation run only when ChangeProperty reports a change.
            If ChangeProperty(mName, Value) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ArticleGroup3ID", mID)
        cmd.CommandText = "Delete from ArticleGroup3s where ArticleGroup3ID=@ArticleGroup3ID"
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' Error number 547 is turned into the localized foreign-key warning, naming this group
            ' and the table read from the server message; other SQL errors are rethrown unchanged.
            If ex.Number = 547 Then
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' Runs on success and on failure, so the connection is closed either way.
            MyBase.SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in a new query is built; a caller can instead pass an open reader
        ' to load successive rows into separate objects, keeping it open with CloseReader False.
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            cmd.CommandText = "Select ArticleGroup3ID, Name, ArticleGroup3No from ArticleGroup3s"
            If Filter <> "" Then
                ' Filter is appended as raw SQL text, e.g. ArticleGroup3ID=7 from the ID
                ' constructor.
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' the connection.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim mChangedId As Boolean = False
            ' IdChanged is raised further down only when the loaded ID differs from the current
            ' one.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                mChangedId = True
            End If
            mName = CStr(IsNull(SqlReader.Item(1), String.Empty))
            mArticleGroup3No = CType(IsNull(SqlReader.Item(2), 0), Integer)
            If CloseReader = True Then
                SqlReader.Close()
            End If
            ' State is reset before validation and events, so listeners see an unchanged, freshly
            ' loaded object.
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.stateUnchanged)
            MyBase.SetIsChanged(False)
            ValidateMe()
            If mChangedId = True Then
                MyBase.OnIdChanged()
            End If
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' The reader is closed when no row is left, even one the caller supplied, and this
            ' object's fields stay as they were.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If Me.IsValid = True Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            With cmd.Parameters
                ' Size caps the Name parameter at 50 characters.
                .AddWithValue("Name", mName).Size = 50
                .AddWithValue("ArticleGroup3No", mArticleGroup3No)

            End With

            If mID = 0 Then
                ' OUTPUT inserted.ArticleGroup3ID returns the new identity, which ExecuteScalar
                ' reads so the object moves from ID 0 to its saved ID.
                cmd.CommandText = "Insert into ArticleGroup3s (Name, ArticleGroup3No) output inserted.ArticleGroup3ID Values (@Name, @ArticleGroup3No)"
                Me.ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                MyBase.OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ArticleGroup3ID", mID)
                cmd.CommandText = "Update ArticleGroup3s set Name=@Name, ArticleGroup3No=@ArticleGroup3No where ArticleGroup3ID=@ArticleGroup3ID"
                cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            ' Invalid objects never reach the database, and the message carries the text from
            ' mError.
            Throw New ComponentModel.WarningException("Varegruppen er ikke gyldig" & vbCrLf & mError)
        End If
        ' Handler exceptions are swallowed, so a failing subscriber cannot turn a completed save
        ' into an error.
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Name is the only rule, and its message replaces rather than adds to mError.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleGroup3ID"
        mName = String.Empty
        ' A new object starts invalid with the blank-name message until Name is set.
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mArticleGroup3No = 0
        mError = "Navn kan ikke være blankt"
        MyBase.SetIsValid(False)
    End Sub

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column messages are given; bindings only get the object-level Error.
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim otherItem As ArticleGroup3 = CType(obj, ArticleGroup3)
        ' Orders by name using the culture-sensitive String.CompareTo; anything other than an
        ' ArticleGroup3 fails in the cast.
        Return mName.CompareTo(otherItem.mName)
    End Function

    Public Overrides Function ToString() As String
        ' The object displays as its name.
        Return mName
    End Function
End Class
