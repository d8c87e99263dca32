' Defines a data object for a second-level customer group, with a name and a number, stored in the
' CustomerGroup2s table. Constructors either start blank through Init or load a row through
' FetchMe, which fills the fields, clears the change flag and runs ValidateMe. The Name setter
' revalidates on every real change. SaveMe refuses to write while ValidateMe has left an error,
' inserts when mID is 0 and updates otherwise. All SQL commands share the base class connection
' SqlCon and open it only when it is closed.
<PELLANOR.ALTALIOClassAttribute("ID,Name,CustomerGroup2No", "Name", "Kundegruppe2", "Kundegrupper2")>
Public Class CustomerGroup2
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo
    Implements IComparable
    Private mName As String
    Private mCustomerGroup2No As Integer
    ''' <summary>
    ''' Holds the text set by ValidateMe: empty when valid, otherwise a message that Error returns
    ''' and SaveMe appends to its exception.
    ''' </summary>
    Private mError As String

#Region "  Constructors  "
    Public Sub New()
        MyBase.New()

        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        Me.New()

        ' An ID of 0, or an ID with no matching row, falls back to Init, which leaves a blank,
        ' unsaved object.
        If ID = 0 OrElse Not FetchMe("CustomerGroup2ID=" & CType(ID, String), True) Then Init()
    End Sub

    Public Sub New(ByVal Name As String)
        Me.New()

        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Does not chain to New(), so Init never runs here; this constructor sets mSqlId and the
    ''' validity state itself before copying the three fields.
    ''' </summary>
    Public Sub New(ByVal original As DRANEVEX.CustomerGroup2)
        mSqlId = "CustomerGroup2ID"

        mError = String.Empty
        mIsValid = True

        mID = original.mID
        mName = original.mName
        mCustomerGroup2No = original.mCustomerGroup2No
    End Sub

#End Region

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 156, "Kundegruppe2navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' Events and revalidation happen only when ChangeProperty reports that the value
            ' really changed.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Int, "", 124, "Kundegruppe2 nr")>
    Public Property CustomerGroup2No() As Integer
        Get
            Return mCustomerGroup2No
        End Get
        Set(ByVal Value As Integer)
            If mCustomerGroup2No <> Value Then
                ' A nonzero number that already exists loads that whole row into this object,
                ' replacing its ID and Name, rather than just storing the number. For example,
                ' setting 7 when group 7 exists turns this object into group 7. Setting 0 always
                ' simply stores 0.
                If Value <> 0 AndAlso FetchMe("CustomerGroup2No=" & CStr(Value), True) Then
                ElseIf DenyCreate AndAlso Value <> 0 Then
                    Throw New System.ComponentModel.WarningException(GetClassName() & " ikke funnet")
                Else
                    ChangeProperty(mCustomerGroup2No, Value)
                    OnPropertyChange("CustomerGroup2No")
                End If
            End If
        End Set
    End Property

#Region "  Methods  "
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim comm As SqlClient.SqlCommand = SqlCon.CreateCommand
        comm.Parameters.AddWithValue("CustomerGroup2ID", mID)
        comm.CommandText = "delete from CustomerGroup2s where CustomerGroup2ID=@CustomerGroup2ID"
        Try
            comm.ExecuteNonQuery()
        Catch sqle As SqlClient.SqlException
            ' SQL Server reports a constraint conflict, such as a foreign key still in use, as
            ' error 547; it becomes a warning that names the group and the referencing table.
            If sqle.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(sqle.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A reader that is passed in is read from where it stands, so the caller can walk several
    ''' rows; a reader built here uses CloseConnection, which closes SqlCon together with the
    ''' reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlComm.CommandText = "Select CustomerGroup2ID, Name, CustomerGroup2No" &
            " from CustomerGroup2s"
            If Filter <> "" Then SqlComm.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = CType(SqlReader(0), Integer)
            mName = CStr(PELLANOR.ObjectBase.IsNull(SqlReader(1), String.Empty))
            ' The name column may be NULL and becomes an empty string, but the number column is
            ' read as a non-null Int32.
            mCustomerGroup2No = SqlReader.GetInt32(2)
            If CloseReader Then SqlReader.Close()

            ' The object has just been loaded, so it is marked as unchanged before validation and
            ' the change events run.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.stateNotLoaded)
            SetIsChanged(False)

            ValidateMe()

            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            ' When there is no row, the reader is closed whether or not CloseReader is set, and
            ' the fields keep their old values.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlComm.Parameters.AddWithValue("Name", mName)
            With SqlComm.Parameters.Add("CustomerGroup2No", SqlDbType.Int)
                .Value = CustomerGroup2No
            End With

            ' mID 0 means a new record. The insert returns the new key through OUTPUT
            ' inserted.CustomerGroup2ID, which ExecuteScalar reads and stores in mID.
            If mID = 0 Then
                SqlComm.CommandText = "Insert into CustomerGroup2s" &
                    " (Name, CustomerGroup2No) output inserted.CustomerGroup2ID" &
                    " Values (@Name, @CustomerGroup2No)"
                ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlComm.Parameters.AddWithValue("CustomerGroup2ID", mID)
                SqlComm.CommandText = "Update CustomerGroup2s" &
                    " set Name=@Name, CustomerGroup2No=@CustomerGroup2No" &
                    " where CustomerGroup2ID=@CustomerGroup2ID"
                SqlComm.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Kundegruppen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
    Protected Sub ValidateMe()
        mError = String.Empty
        ' The only rule is a non-empty name. For example, an empty name sets the message, makes
        ' IsValid False and so makes SaveMe throw.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "CustomerGroup2ID"

        mName = String.Empty
        ValidateMe()
    End Sub
    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ' Assigning Nothing to an Integer stores 0.
        mCustomerGroup2No = Nothing

        ValidateMe()
    End Sub

#End Region

#Region "Implementation of IDataErrorInfo"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As System.String) As System.String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Field errors are not reported per column; the whole-object message is available only
            ' through Error.
            Return String.Empty
        End Get
    End Property

#End Region
#Region " IComparable Members "

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Orders groups by name alone, so two groups with the same name compare as equal.
        Return mName.CompareTo(CType(obj, CustomerGroup2).mName)
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
