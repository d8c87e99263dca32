' Keeps one row of the Units table, with its name, unit number and UNECERec20 code, as an editable
' PELLANOR.ObjectBase object. The overridden hooks divide the work. InitMe and ClearMe set defaults
' and start the object invalid. FetchMe loads a row from a filter or from a reader the caller
' already holds. SaveMe inserts when the ID is 0 and updates otherwise, and DeleteMe removes the
' row by key. Setting a name or loading a row reruns ValidateMe, which keeps IsValid and Error in
' step, and assigning a UnitNo that already exists loads that record instead.
Imports PELLANOR
Imports PELLANOR.SharedDataTypes
''' <summary>
''' Units sort and display by name through CompareTo and ToString, and IDataErrorInfo reports only a
''' whole-object error.
''' </summary>
<ALTALIOClassAttribute("Name,UnitNo", "Name")> Public Class Unit
    Inherits PELLANOR.ObjectBase
    Implements IComparable, System.ComponentModel.IDataErrorInfo

#Region " Properties "

    ''' <summary>
    ''' A database NULL is read as an empty string, and InitMe and ClearMe also reset this to an
    ''' empty string.
    ''' </summary>
    Private mUNECERec20 As String
    <PELLANOR.ALTALIOAttribute(PropertyType.Int, "", 100, "Enhetnr.")> Public Property UnitNo() As Integer
        Get
            Return mUnitNo
        End Get
        Set(ByVal Value As Integer)
            If mUnitNo <> Value Then
                ' A nonzero number is looked up first. If a Units row has it, FetchMe replaces
                ' every field of this object with that row, ID included, and the assignment below
                ' is skipped. For example, setting 5 while row 12 has UnitNo 5 turns this object
                ' into row 12.
                If Value = 0 OrElse Not Me.FetchMe(Nothing, "UnitNo=" & Value, True) Then
                    If Value <> 0 Then
                        ' A number with no matching row can be assigned only when DenyCreate is
                        ' off; otherwise a WarningException stops the change, while zero is always
                        ' accepted.
                        If DenyCreate Then Throw New System.ComponentModel.WarningException(Me.GetClassName & " ikke funnet")
                    End If
                    ChangeProperty(mUnitNo, Value)
                    OnPropertyChange("UnitNo")
                End If
            End If
        End Set
    End Property
    Private mUnitNo As Integer
    <PELLANOR.ALTALIOAttribute(PropertyType.String, "", 100, "Enhet")> Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Revalidates only on a real change, so an empty name makes the object invalid at
            ' once.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    Private mName As String

    <PELLANOR.ALTALIOAttribute(PropertyType.String, "", 100, "EHF kode")> Public Property UNECERec20() As String
        Get
            Return mUNECERec20
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mUNECERec20, Value) Then OnPropertyChange("UNECERec20")
        End Set
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ID As Integer)

        ' A zero ID or an ID with no row gives a blank object through Init; a found row is loaded
        ' by FetchMe, and Init is not run.
        If ID = 0 OrElse Not FetchMe(Nothing, "UnitID=" & ID, True) Then MyBase.Init()

    End Sub

    Public Sub New(Name As String)

        ' Init runs first so the defaults exist, then the property setter assigns the name so
        ' ValidateMe decides validity.
        MyBase.Init()
        Me.Name = Name

    End Sub

#End Region

#Region " Base events "

    Protected Overrides Sub DeleteMe()

        Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

        Sqlcmd.Parameters.AddWithValue("UnitID", mID)

        Sqlcmd.CommandText = "Delete from Units where UnitID=@UnitID"

        ' The shared connection is opened only if it is closed, and the Finally block closes it
        ' whether the delete succeeds or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            Sqlcmd.ExecuteNonQuery()

        Catch ex As System.Data.SqlClient.SqlException
            ' A foreign-key violation becomes a WarningException naming this unit and the table
            ' taken from the error text; any other SQL error is rethrown unchanged.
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


        ' Without a reader a query is built, with Filter pasted verbatim after WHERE; an empty
        ' filter takes whichever row the server returns first.
        If SqlReader Is Nothing Then

            Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

            Sqlcmd.CommandText = "Select UnitID, Name, UnitNo, UNECERec20 from Units"

            If Filter <> "" Then Sqlcmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' With CloseConnection, closing this reader also closes SqlCon.
            SqlReader = Sqlcmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If

        ' With a caller's reader only the next row is read, so a caller can load one object per
        ' row from the same reader.
        If SqlReader.Read() Then
            Dim IDChanged As Boolean = False
            ' OnIdChanged fires only when a different record is loaded, not when the same row is
            ' read again.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            mName = ObjectBase.IsNull(SqlReader(1), String.Empty)
            mUnitNo = ObjectBase.IsNull(SqlReader(2), 0)
            If SqlReader.IsDBNull(3) Then
                mUNECERec20 = String.Empty
            Else
                mUNECERec20 = SqlReader.GetString(3)
            End If


            ' Passing False for CloseReader leaves the reader open for the caller's next row.
            If CloseReader Then SqlReader.Close()

            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.Exists)

            ' Loaded values count as unchanged, and the object as existing, before validation and
            ' notifications run.
            SetIsChanged(False)

            ValidateMe()
            If IDChanged Then OnIdChanged()
            OnPropertyChange(String.Empty)


            Return True
        Else

            ' When no row is left the reader is closed even if CloseReader was False, and the
            ' object keeps its previous values.
            SqlReader.Close()
            Return False

        End If

    End Function
    Protected Overrides Sub SaveMe()

        If IsValid Then

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Sqlcmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand

            Sqlcmd.Parameters.AddWithValue("Name", mName)
            Sqlcmd.Parameters.AddWithValue("UnitNo", mUnitNo)
            Sqlcmd.Parameters.AddWithValue("UNECERec20", mUNECERec20)

            ' An ID of 0 marks an object never saved; the insert returns the new key through
            ' OUTPUT inserted.UnitID, which ExecuteScalar reads.
            If mID = 0 Then

                Sqlcmd.CommandText = "Insert into Units (Name, UnitNo, UNECERec20) " &
                    "output inserted.UnitID Values (@Name, @UnitNo, @UNECERec20)"

                ChangeProperty(mID, Convert.ToInt32(Sqlcmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()

            Else

                Sqlcmd.Parameters.AddWithValue("UnitID", mID)

                Sqlcmd.CommandText = "Update Units set Name=@Name, UnitNo=@UnitNo, UNECERec20=@UNECERec20 " &
                    "where UnitID=@UnitID"

                Sqlcmd.ExecuteNonQuery()

            End If

            SqlCon.Close()

        Else

            Throw New System.ComponentModel.WarningException("Enheten er ikke gyldig" & vbCrLf & mError)

        End If

    End Sub
    ''' <summary>
    ''' The only rule is a non-empty name; the message kept in mError feeds the Error property and
    ''' SaveMe's exception.
    ''' </summary>
    Protected Overloads Sub ValidateMe()

        mError = String.Empty

        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            SetIsValid(True)

        Else
            SetIsValid(False)
        End If
    End Sub
    Protected Overrides Sub InitMe()

        ' mSqlId names the key column; a fresh object starts invalid with the blank-name message
        ' because its name is empty.
        mSqlId = "UnitID"
        mName = String.Empty
        mUNECERec20 = String.Empty


        mError = "Navn kan ikke være blankt"

        mIsValid = False

    End Sub
    ''' <summary>
    ''' Resets every field including UnitNo, but does not touch mID.
    ''' </summary>
    Protected Overrides Sub ClearMe()

        mName = String.Empty
        mUnitNo = 0
        mUNECERec20 = String.Empty
        mError = "Navn kan ikke være blankt"
        SetIsValid(False)

    End Sub
#End Region

#Region " Interface members "
    ''' <summary>
    ''' No per-column messages are given, so bound controls see only the whole-object Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' Orders by name with the culture-sensitive String.CompareTo, and obj must be a Unit.
        Return mName.CompareTo(CType(obj, Unit).mName)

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
