' Keeps one row of ResourceAllocationGroup2s, which holds only a key and a name, as an editable
' PELLANOR.ObjectBase object. A group is loaded by ID in the constructor, or through FetchMe with a
' filter or with a reader the caller holds. It is saved by an insert while its ID is 0 and by an
' update afterwards, and deleted by key with foreign-key errors turned into a WarningException.
' The only validation rule is a non-empty name, so InitMe and ClearMe start the object invalid
' while the Name setter and FetchMe rerun ValidateMe. Groups sort and display by name.
Imports PELLANOR
Imports PELLANOR.SharedDataTypes
<ALTALIOClassAttribute("ID,Name", "Name")>
Public Class ResourceAllocationGroup2
    Inherits PELLANOR.ObjectBase
    Implements IComparable
    Implements System.ComponentModel.IDataErrorInfo

#Region " Properties "
    <PELLANOR.ALTALIOAttribute(PropertyType.String, "", 100, "Navn")> Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Only a real change notifies and revalidates, and an empty name sets IsValid to
            ' False.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()

            End If
        End Set
    End Property
    Private mName As String

#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ID As Integer)

        ' Loads the row with this key; a zero or unknown ID falls back to Init and leaves a blank,
        ' invalid group.
        If ID = 0 OrElse Not FetchMe(Nothing, "ResourceAllocationGroup2ID=" & ID, True) Then MyBase.Init()

    End Sub

    Public Sub New(Name As String)

        ' Init comes before assigning through the property, so the defaults exist and validation
        ' sees the new name.
        MyBase.Init()
        Me.Name = Name

    End Sub

#End Region

#Region " Base events "

    Protected Overrides Sub DeleteMe()

        Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

        Sqlcmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", mID)

        Sqlcmd.CommandText = "Delete from ResourceAllocationGroup2s where ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID"

        ' The Finally block closes the connection on success and on failure alike.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Sqlcmd.ExecuteNonQuery()

        Catch ex As System.Data.SqlClient.SqlException
            ' Foreign-key failures name this group and the table from the error text; other SQL
            ' errors are rethrown as they are.
            If ex.Number = 547 Then 'Foreign constraint)
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                                                                mName, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean


        ' A caller-supplied reader is advanced one row; otherwise a query is built with Filter
        ' appended verbatim after WHERE.
        If SqlReader Is Nothing Then

            Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

            Sqlcmd.CommandText = "Select ResourceAllocationGroup2ID, Name from ResourceAllocationGroup2s"

            If Filter <> "" Then Sqlcmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' Because of CloseConnection, closing this reader also closes SqlCon.
            SqlReader = Sqlcmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            Dim IDChanged As Boolean = False
            ' OnIdChanged fires only when the row's key differs from the current one.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' A NULL name is read as an empty string, which ValidateMe then rejects.
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            If CloseReader Then SqlReader.Close()

            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Exists)

            SetIsChanged(False)

            ValidateMe()
            If IDChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)


            Return True
        Else

            ' The reader is closed here even if the caller supplied it, once no rows remain; the
            ' object keeps its old values and False is returned.
            SqlReader.Close()
            Return False

        End If

    End Function
    Protected Overrides Sub SaveMe()

        If IsValid Then

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

            Sqlcmd.Parameters.AddWithValue("Name", mName)

            ' A new group gets its key from OUTPUT inserted.ResourceAllocationGroup2ID through
            ' ExecuteScalar, and ID listeners are notified after that.
            If mID = 0 Then

                Sqlcmd.CommandText = "Insert into ResourceAllocationGroup2s (Name) " &
                    "output inserted.ResourceAllocationGroup2ID Values (@Name)"

                ChangeProperty(mID, Convert.ToInt32(Sqlcmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()

            Else

                Sqlcmd.Parameters.AddWithValue("ResourceAllocationGroup2ID", mID)

                Sqlcmd.CommandText = "Update ResourceAllocationGroup2s set Name=@Name " &
                    "where ResourceAllocationGroup2ID=@ResourceAllocationGroup2ID"

                Sqlcmd.ExecuteNonQuery()

            End If

            SqlCon.Close()

        Else

            ' An invalid group is never written, and the exception carries the current mError
            ' text.
            Throw New System.ComponentModel.WarningException("Ressursallokeringsgruppe2 er ikke gyldig" & vbCrLf & mError)

        End If

    End Sub
    Protected Overloads Sub ValidateMe()

        mError = String.Empty

        ' A name of length zero is the only failure case, so any non-empty name, even spaces,
        ' passes.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)

        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()

        ' mSqlId names the key column, and the empty name below is why the object starts invalid.
        mSqlId = "ResourceAllocationGroup2ID"
        mName = String.Empty


        mError = "Navn kan ikke være blankt"

        mIsValid = False

    End Sub

    ''' <summary>
    ''' Resets the name and validity but does not touch mID.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)
    End Sub
#End Region

#Region " Interface members "
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' Orders by name using the culture-sensitive comparison, and obj must be a
        ' ResourceAllocationGroup2.
        Return mName.CompareTo(CType(obj, ResourceAllocationGroup2).mName)

    End Function
#End Region

#Region " Overrides "
    Private mError As String
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Public Overrides Function ToString() As String

        Return mName

    End Function
#End Region


End Class
