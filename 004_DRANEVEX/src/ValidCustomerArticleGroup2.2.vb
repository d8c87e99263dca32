' Maps one row of the ValidCustomerArticleGroup2s table, which pairs a customer ID with an
' article-group-2 ID, onto an ObjectBase-derived object that loads, saves and deletes itself
' through SqlCon. The base class drives the overridden InitMe, ClearMe, FetchMe, SaveMe and
' DeleteMe hooks. Every path that changes the two IDs calls ValidateMe, which keeps mError and the
' base IsValid flag in step, and SaveMe refuses to write while IsValid is false.
Imports PELLANOR

<ALTALIOClassAttribute("ID", "ID")>
Public Class ValidCustomerArticleGroup2
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region "Internal variables"
    ''' <summary>
    ''' Holds the joined validation messages; an empty string is what ValidateMe treats as valid.
    ''' </summary>
    Private mError As String
    Private mCustomerID As Integer
    Private mArticleGroup2ID As Integer
#End Region

#Region "Constructor and Init"
    Public Sub New()
        MyBase.Init()
    End Sub
#End Region

#Region "Properties"

#Region "CustomerID"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Kunde ID")>
    Public Property CustomerID() As Integer
        Get
            Return mCustomerID
        End Get
        Set(ByVal Value As Integer)
            ' Validation and change notification run only when ChangeProperty reports True for the
            ' new value.
            If MyBase.ChangeProperty(mCustomerID, Value) = True Then
                ValidateMe()
                OnPropertyChange("CustomerID")
            End If
        End Set
    End Property
#End Region

#Region "ArticleGroup2ID"
    <ALTALIOAttribute(PropertyType.Text, "", 100, "Varegruppe2 ID")>
    Public Property ArticleGroup2ID() As Integer
        Get
            Return mArticleGroup2ID
        End Get
        Set(ByVal Value As Integer)
            If MyBase.ChangeProperty(mArticleGroup2ID, Value) = True Then
                ValidateMe()
                OnPropertyChange("ArticleGroup2ID")
            End If
        End Set
    End Property
#End Region

#End Region

#Region "Methods"
    ''' <summary>
    ''' Both IDs go back to 0, which ValidateMe treats as blank, so a cleared object stays invalid
    ''' until both are set again.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mCustomerID = 0
        mArticleGroup2ID = 0
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
        sqlCmd.Parameters.AddWithValue("ValidCustomerArticleGroup2ID", mID)
        sqlCmd.CommandText = "Delete from ValidCustomerArticleGroup2s where ValidCustomerArticleGroup2ID=@ValidCustomerArticleGroup2ID"

        ' An already open connection is reused; the Finally block closes it whether the delete
        ' succeeds or throws.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Try
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, paired here with the foreign-key
            ' message, and the blocking table name is parsed from the error text; other SQL errors
            ' are rethrown with their original stack.
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, PELLANOR.Database.GetTableNameFromError(ex.Message)))

            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, it runs its own select, and a non-empty Filter is appended
    ''' verbatim as the where clause. With a caller's reader, it reads that reader's next row, so
    ''' one reader can fill several objects in turn. It returns False and closes the reader once no
    ''' row remains.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            sqlCmd.CommandText = "Select ValidCustomerArticleGroup2ID, CustomerID, ArticleGroup2ID from ValidCustomerArticleGroup2s"
            If Filter <> "" Then sqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CommandBehavior.CloseConnection makes closing the reader also close SqlCon.
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            ' Null columns come through IsNull with 0 as the fallback, which ValidateMe then
            ' reports as blank.
            mCustomerID = IsNull(SqlReader.Item(1), 0)
            mArticleGroup2ID = IsNull(SqlReader.Item(2), 0)
            ' With CloseReader False, the reader stays open for the caller's next FetchMe on the
            ' same reader.
            If CloseReader Then SqlReader.Close()

            ' The object is marked unchanged and existing before validation and notifications run,
            ' so listeners see a clean stored object; the empty property name in the final
            ' notification covers all properties.
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.State_Exists)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Sets the key column name; ValidateMe then marks a fresh object invalid, since both IDs
        ' start at 0.
        mSqlId = "ValidCustomerArticleGroup2ID"
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid = True Then
            Dim sqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand()
            sqlCmd.Parameters.AddWithValue("CustomerID", mCustomerID)
            sqlCmd.Parameters.AddWithValue("ArticleGroup2ID", mArticleGroup2ID)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' An mID of 0 means the row was never stored, so it is inserted; otherwise the
            ' existing row is updated by its key.
            If mID = 0 Then
                sqlCmd.CommandText = "Insert into ValidCustomerArticleGroup2s (CustomerID, ArticleGroup2ID) values (@CustomerID, @ArticleGroup2ID)"

                sqlCmd.ExecuteNonQuery()
                OnIdChanged()
            Else
                sqlCmd.Parameters.AddWithValue("ValidCustomerArticleGroup2ID", mID)
                sqlCmd.CommandText = "Update ValidCustomerArticleGroup2s set CustomerID=@CustomerID, ArticleGroup2ID=@ArticleGroup2ID where ValidCustomerArticleGroup2ID=@ValidCustomerArticleGroup2ID"

                sqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New System.ComponentModel.WarningException("Gyldig varegruppe er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' For example, CustomerID 0 with ArticleGroup2ID 5 leaves only the customer message and
    ''' IsValid False, while two nonzero IDs leave mError empty and IsValid True.
    ''' </summary>
    Private Sub ValidateMe()
        mError = String.Empty
        If mCustomerID = 0 Then
            mError = "Kundenr kan ikke være blankt"
        End If
        If mArticleGroup2ID = 0 Then
            mError &= "Varegruppe2 kan ikke være blank"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Every column returns an empty string, so per-field errors are never reported; only Error
    ''' carries messages.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region
End Class
