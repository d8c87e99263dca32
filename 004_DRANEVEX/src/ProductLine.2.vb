' Maps one row of the ProductLines table to an editable object on ObjectBase. Setting
' ProductLineNo first searches for an existing line with that number and loads it. An unknown
' number is either accepted for a new line or rejected when DenyCreate is set. Saves insert and
' take the returned identity or update by ID, and each successful save raises SharedSaved.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ProductLineNo,Name", "Name", "Produktserie", "Produktserier")>
Public Class ProductLine
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mProductLineNo As Int32
    Private mName As String
    Private mError As String

    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Int32)
        ' ID 0, or an ID with no matching row, gives a blank object from Init.
        If ID = 0 OrElse Not FetchMe(Nothing, "ProductLineID=" & ID, True) Then
            Init()
        End If

    End Sub

    Public Sub New(ByVal Name As String)
        Init()
        Me.Name = Name
    End Sub

    <ALTALIOAttribute(PropertyType.[Integer], "", 100, "Produktserienr.")>
    Public Property ProductLineNo() As Int32
        Get
            Return mProductLineNo
        End Get
        Set(ByVal value As Int32)
            If mProductLineNo <> value Then
                If value = 0 OrElse Not FetchMe(Nothing, "ProductLineNo=" & value, True) Then
                    If value <> 0 AndAlso DenyCreate Then
                        Throw New WarningException(GetClassName & " ikke funnet")
                    Else
                        ChangeProperty(mProductLineNo, value)
                        OnPropertyChange("ProductLineNo")
                    End If
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.[String], "", 150, "Produktserienavn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mName, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mProductLineNo = 0
        mName = String.Empty
    End Sub

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ProductLineID", mID)
        SqlCmd.CommandText = "Delete from ProductLines where ProductLineID=@ProductLineID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' Error 547 is reported as a warning naming the line and the referencing table;
                ' other SQL errors are rethrown, and the connection closes in Finally.
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Given a caller's reader and CloseReader False, this consumes one row and leaves the reader
    ''' open. Without a reader, the one opened here closes its connection when it is closed.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim SqlFetch As SqlCommand = SqlCon.CreateCommand
            SqlFetch.CommandText = "Select ProductLineID, ProductLineNo, Name from ProductLines"
            If Filter <> "" Then SqlFetch.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        Dim IDChanged As Boolean

        If SqlReader.Read Then
            If mID <> SqlReader.GetInt32(0) Then
                mID = SqlReader.GetInt32(0)
                IDChanged = True
            End If
            ' Both columns are read without null checks, so every row must have a non-null
            ' ProductLineNo and Name.
            mProductLineNo = SqlReader.GetInt32(1)
            mName = SqlReader.GetString(2)
            If CloseReader Then SqlReader.Close()
            SetObjectState(ObjectStateEnum.Undefined)
            SetIsChanged(False)
            ValidateMe()
            ' OnIdChanged fires only when the loaded ID differs from the previous one.
            If IDChanged Then OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "ProductLineID"
        mName = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()

        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("ProductLineNo", mProductLineNo)
            SqlCmd.Parameters.AddWithValue("Name", mName)
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into ProductLines (ProductLineNo, Name) " & _
                    "output inserted.ProductLineID " & _
                    "values (@ProductLineNo, @Name)"
                ' The new identity comes back through OUTPUT inserted.ProductLineID and becomes
                ' mID before the ID notifications.
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnIdChanged()
                OnPropertyChange("ID")
            Else
                SqlCmd.Parameters.AddWithValue("ProductLineID", mID)
                SqlCmd.CommandText = "Update ProductLines set ProductLineNo=@ProductLineNo, Name=@name where ProductLineID=@ProductLineID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med produktserien " & mProductLineNo)
        End If
        Try
            ' SharedSaved is Shared, so listeners hear every ProductLine save. The row is already
            ' written when handlers run, and their exceptions are swallowed.
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception
            'do not send events
        End Try


    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' A blank name is the only failing rule; its message starts with a line break.
        If mName = String.Empty Then mError &= vbCrLf & "Produktserienavn kan ikke være blankt"
        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

End Class
