' Maps one row of the Departments table onto a bindable business object built on
' PELLANOR.ObjectBase, which drives the InitMe, ClearMe, FetchMe, SaveMe and DeleteMe overrides
' here. The constructors either load a row by ID through FetchMe or start a blank object. Property
' setters record changes through ChangeProperty, rerun ValidateMe and raise change notifications.
' ValidateMe sets both IsValid, which SaveMe checks before writing, and the Error text exposed
' through IDataErrorInfo. Saving inserts when mID is zero and updates otherwise, taking the new
' key back from the insert.
Imports System.ComponentModel
Imports System.Data.SqlClient
<PELLANOR.ALTALIOClassAttribute("DepartmentNo,Name", "Name")> _
Public Class Department
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' A nonzero ID is tried as DepartmentID. When a row is found, FetchMe has already filled the
    ''' fields and Init is skipped; otherwise (ID zero or no match) the object starts blank.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID Then
            If FetchMe(Nothing, "DepartmentID=" & ID, True) Then Exit Sub
        End If
        MyBase.Init()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.Init()
        Me.Name = Name
    End Sub
    Private mDepartmentNo As Integer
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Int, "", 70, "Avd.Nr.")> _
           Public Property DepartmentNo() As Integer
        Get
            Return mDepartmentNo
        End Get
        Set(ByVal value As Integer)
            If mDepartmentNo <> value Then
                ' Looks for an existing department with the new number. If one exists, FetchMe
                ' loads that row into this object, so entering a known number switches to that
                ' department instead of creating a second one with the same number.
                If FetchMe(Nothing, "DepartmentNo=" & value, True) Then
                    ' There is another Department with this department no
                Else
                    ' No existing row: when creating is denied, the object is cleared and the
                    ' number is dropped. When a record is already loaded (mID nonzero), the object
                    ' is cleared before the new number is applied, so the number is not written
                    ' onto the loaded department.
                    If DenyCreate Then Clear() : Exit Property
                    If mID Then Clear()
                    MyBase.ChangeProperty(mDepartmentNo, value)
                    MyBase.OnPropertyChange("DepartmentNo")
                    ValidateMe()
                End If
            End If
        End Set
    End Property

    Private mName As String
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "", 150, "Navn")> _
           Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' ValidateMe runs before the notification so that listeners reading IsValid or Error
            ' see the state for the new name.
            If MyBase.ChangeProperty(mName, value) Then
                ValidateMe()
                MyBase.OnPropertyChange("Name")
            End If
        End Set
    End Property


    Protected Overrides Sub ClearMe()
        mDepartmentNo = 0
        mName = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("DepartmentID", mID)

        Cmd.CommandText = "Delete from Departments where DepartmentID=@DepartmentID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict; here a row elsewhere still refers to
            ' this department. It becomes a WarningException naming the department number and the
            ' table taken from the error text.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mDepartmentNo, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' With no reader passed in, a query is built and opened, and the ByRef parameter hands the new
    ''' reader back. A caller can instead pass an open reader and call repeatedly with CloseReader
    ''' False, loading one row per call.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select DepartmentID, DepartmentNo, Name from Departments"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read() Then

            mID = SqlReader.GetInt32(0)
            mDepartmentNo = SqlReader.GetInt32(1)
            mName = SqlReader.GetString(2)

            If CloseReader Then SqlReader.Close()

            ' A freshly loaded row counts as unchanged original data, and the empty property name
            ' announces the whole object as changed.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Original)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row left: the reader is closed, which also closes its connection, and the fields
            ' keep their previous values.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column for the base class. mName starts empty rather than Nothing so that
        ' ValidateMe and ToString work with a real string.
        mSqlId = "DepartmentID"
        mName = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            Cmd.Parameters.AddWithValue("DepartmentNo", mDepartmentNo)
            Cmd.Parameters.AddWithValue("Name", mName)
            ' A nonzero mID means the row already exists and is updated in place.
            If mID Then
                ' Update
                Cmd.Parameters.AddWithValue("DepartmentID", mID)
                Cmd.CommandText = "Update Departments set DepartmentNo=@DepartmentNo, Name=@name where DepartmentID=@DepartmentID"
                Cmd.ExecuteNonQuery()
            Else
                ' New Record
                Cmd.CommandText = "Insert into Departments (DepartmentNo, Name) output inserted.DepartmentID values (@DepartmentNo, @Name)"
                ' The insert's OUTPUT clause returns the generated DepartmentID, which becomes
                ' this object's ID, so later saves update instead of inserting again.
                MyBase.ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                MyBase.OnIdChanged()
                MyBase.OnPropertyChange("ID")
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med avdeling " & mDepartmentNo)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' Messages accumulate. Number 0 with a blank name gives the number message, then a line
        ' break, then the name message. A valid number with a blank name leaves the text starting
        ' with the line break.
        If mDepartmentNo <= 0 Then mError = "Avdelingsnr må være et positivt tall"
        If mName = String.Empty Then
            mError &= vbNewLine & "Navn kan ikke være blankt"
        End If
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Private mError As String
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' No per-column errors are reported; all validation text goes through Error.
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Any display that calls ToString shows the department by its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
