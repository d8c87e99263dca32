' Holds a unit record stored in the Units table, with a name, a unit number and a UNECERec20 code.
' ObjectBase drives the lifecycle through the overridden InitMe, ClearMe, FetchMe, SaveMe and
' DeleteMe. Setting UnitNo doubles as a lookup: a number already present in Units loads that whole
' row into the object instead of only changing the number. Validity depends only on a non-empty
' Name, recomputed on each Name change and each load, and instances sort and display by name.
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("Name,UnitNo", "Name")>
Public Class Unit
    Inherits ObjectBase
    Implements ComponentModel.IDataErrorInfo, IComparable

#Region "Constructors"
    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' A found row fills every field and Init is skipped; a zero or missing ID falls back to Init.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 Then
            If Me.FetchMe(Nothing, "UnitID=" & ID, True) = True Then Exit Sub
        End If
        MyBase.Init()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub

#End Region

#Region "Properties"
    Private mUnitNo As Integer
    <ALTALIOAttribute(PropertyType.Integer, , 100, "Enhetnr.")>
    Public Property UnitNo As Integer
        Set(value As Integer)
            ' The lookup runs only when the number changes and is nonzero. Example: if a row has
            ' UnitNo 5, setting 5 replaces ID, Name, UnitNo and UNECERec20 with that row, raises
            ' OnIdChanged when the ID differs, and exits before the notification below.
            If mUnitNo <> value Then
                If value <> 0 Then
                    If Me.FetchMe(Nothing, "UnitNo=" & value, True) = True Then Exit Property
                End If
                ' With no matching row and DenyCreate set, a nonzero number is rejected as not
                ' found; otherwise only the number changes on the current object. Zero is always
                ' accepted.
                If value <> 0 AndAlso DenyCreate Then Throw New ComponentModel.WarningException(MyBase.GetClassName() & " ikke funnet")
                MyBase.ChangeProperty(mUnitNo, value)
                MyBase.OnPropertyChange("UnitNo")
            End If
        End Set
        Get
            Return mUnitNo
        End Get
    End Property

    Private mName As String
    <ALTALIOAttribute(PropertyType.String, , 100, "Enhet")>
    Public Property Name As String
        Set(value As String)
            If MyBase.ChangeProperty(mName, value) Then
                MyBase.OnPropertyChange("Name")
                Me.ValidateMe()
            End If
        End Set
        Get
            Return mName
        End Get
    End Property

    Private mUNECERec20 As String
    <ALTALIOAttribute(PropertyType.String, , 100, "EHF kode")>
    Public Property UNECERec20 As String
        Set(value As String)
            If MyBase.ChangeProperty(mUNECERec20, value) Then
                MyBase.OnPropertyChange("UNECERec20")
            End If
        End Set
        Get
            Return mUNECERec20
        End Get
    End Property

#End Region

#Region "Implementation"

    Protected Overrides Sub DeleteMe()
        Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("UnitID", mID)
        Cmd.CommandText = "Delete from Units where UnitID=@UnitID"
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            If Ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(Ex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            Cmd.CommandText = "Select UnitID, Name, UnitNo, UNECERec20 from Units"
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            SqlReader = Cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            Dim IDChanged As Boolean = False
            ' OnIdChanged fires only when the row's ID differs from the one held, including after
            ' a UnitNo lookup switches rows.
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' Nulls become "", 0 and "", so the string fields are never Nothing after a load and
            ' ValidateMe can read Name's Length.
            mName = IsNull(SqlReader(1), String.Empty)
            mUnitNo = IsNull(SqlReader(2), 0)
            If SqlReader.IsDBNull(3) Then
                mUNECERec20 = String.Empty
            Else
                mUNECERec20 = SqlReader.GetString(3)
            End If
            If CloseReader Then SqlReader.Close()

            MyBase.SetObjectState(ObjectStateEnum.Active)
            MyBase.SetIsChanged(False)
            Me.ValidateMe()
            If IDChanged Then MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid = True Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            Dim Cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("Name", mName)
            Cmd.Parameters.AddWithValue("UnitNo", mUnitNo)
            ' InitMe and ClearMe start the code as "", so an untouched code is saved as an empty
            ' string.
            Cmd.Parameters.AddWithValue("UNECERec20", mUNECERec20)
            ' mID 0 means not yet stored; the OUTPUT clause returns the new UnitID, which becomes
            ' mID.
            If mID = 0 Then
                Cmd.CommandText = "Insert into Units (Name, UnitNo, UNECERec20) output inserted.UnitID Values (@Name, @UnitNo, @UNECERec20)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("UnitID", mID)
                Cmd.CommandText = "Update Units set Name=@Name, UnitNo=@UnitNo, UNECERec20=@UNECERec20 where UnitID=@UnitID"
                Cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            Throw New ComponentModel.WarningException("Enheten er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"

        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "UnitID"
        mName = String.Empty
        mUNECERec20 = String.Empty
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        ' ClearMe resets UnitNo to 0 as well, whereas InitMe leaves it at the field's default.
        mUnitNo = 0
        mUNECERec20 = String.Empty
        mError = "Navn kan ikke være blankt"
        MyBase.SetIsValid(False)
    End Sub

    Private mError As String
    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by Name with culture-sensitive String.CompareTo; obj must be a Unit or the cast
        ' throws.
        Return mName.CompareTo(CType(obj, Unit).mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region
End Class
