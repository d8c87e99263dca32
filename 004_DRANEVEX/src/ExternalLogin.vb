' Keeps one e-mail address from the ExternalLogins table and follows the same cycle as the other
' data objects. FetchMe loads a row through the shared SqlCon, the Email setter revalidates,
' SaveMe inserts or updates only when the address is valid, and DeleteMe removes the row. Validity
' is a single message in mError rather than a set of per-property rules.
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("Email", "Email", "Ekstern tilgang", "Eksterne tilganger")>
Public Class ExternalLogin
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo
  Implements IComparable
  Private mEmail As String
  Private mError As String
  Public Sub New()
    MyBase.Init()
  End Sub
  Public Sub New(ByVal ID As Integer)
    If ID = 0 OrElse Not FetchMe(Nothing, "ExternalLoginId=" & ID, True) Then
      MyBase.Init()
    End If
  End Sub

  ''' <summary>
  ''' Starts from the empty defaults and then sets Email through the property, so the address is
  ''' validated like any edit.
  ''' </summary>
  Public Sub New(ByVal Email As String)
    MyBase.Init()
    Me.Email = Email
  End Sub

  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "E-post")>
  Public Property Email() As String
    Get
      Return mEmail
    End Get
    Set(ByVal Value As String)
      If ChangeProperty(mEmail, Value) Then
        OnPropertyChange("Email")
        ValidateMe()
      End If
    End Set
  End Property

  Protected Overrides Sub DeleteMe()
    Dim SqlComm As SqlClient.SqlCommand
    SqlComm = SqlCon.CreateCommand
    SqlComm.Parameters.AddWithValue("ExternalLoginId", mID)
    SqlComm.CommandText = "Delete from ExternalLogins where ExternalLoginId=@ExternalLoginId"

    If SqlCon.State = ConnectionState.Closed Then
      SqlCon.Open()
    End If
    Try
      SqlComm.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' Error 547, a constraint conflict, becomes a WarningException naming the address and the
      ' referencing table; all other SQL errors are rethrown unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Email, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' With no reader it queries ExternalLogins with Filter as the raw where clause and returns the
  ''' reader through ByRef; with a reader it takes the next row.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim SqlComm As SqlClient.SqlCommand
    Dim IDChanged As Boolean

    If SqlReader Is Nothing Then
      SqlComm = SqlCon.CreateCommand

      SqlComm.CommandText = "Select ExternalLoginId, Email from ExternalLogins"
      If Filter <> "" Then
        SqlComm.CommandText += " where " & Filter
      End If

      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If

      SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
      If mID <> SqlReader.GetInt32(0) Then
        mID = SqlReader.GetInt32(0)
        IDChanged = True
      End If
      mEmail = IsNull(SqlReader.Item(1), String.Empty)
      If CloseReader Then SqlReader.Close()
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.State_Original)
      SetIsChanged(False)
      ValidateMe()

      If IDChanged Then OnIdChanged()
      OnPropertyChange("")

      Return True
    Else
      SqlReader.Close()
      Return False
    End If
  End Function

  Protected Overrides Sub SaveMe()
    Dim SqlComm As SqlClient.SqlCommand

    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlComm = SqlCon.CreateCommand

      SqlComm.Parameters.AddWithValue("Email", mEmail)

      If mID = 0 Then 'New
        SqlComm.CommandText = "Insert into ExternalLogins (Email) output inserted.ExternalLoginId" & _
        " Values (@Email)"
        ' The new ExternalLoginId comes back through OUTPUT inserted and becomes mID, so the next
        ' save updates instead of inserting.
        ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
        OnPropertyChange("ID")
        OnIdChanged()
      Else
        SqlComm.Parameters.AddWithValue("ExternalLoginId", mID)
        SqlComm.CommandText = "Update ExternalLogins set Email=@Email" & _
           " where ExternalLoginId=@ExternalLoginId"
        SqlComm.ExecuteNonQuery()
      End If

      SqlCon.Close()
    Else
      Throw New WarningException("Ekstern tilgang er ikke gyldig" & vbCrLf & mError)
    End If
  End Sub

  Protected Sub ValidateMe()
    mError = String.Empty
    If mEmail.Length <= 0 Then
      mError = "E-post kan ikke være blank"
    ElseIf Not Text.RegularExpressions.Regex.Match(mEmail, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*").Success Then
      mError = "E-post er ugyldig"
    End If

    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Protected Overrides Sub InitMe()
    mSqlId = "ExternalLoginId"
    mEmail = String.Empty
    ValidateMe()
  End Sub

  Protected Overrides Sub ClearMe()
    mEmail = String.Empty
    ValidateMe()
  End Sub

  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property
  ''' <summary>
  ''' Always empty because no per-column messages are kept, so bound views see the problem only
  ''' through Error.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' Orders by address with String.CompareTo, which compares culture-sensitively; obj must be an
  ''' ExternalLogin.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Return mEmail.CompareTo(CType(obj, ExternalLogin).mEmail)
  End Function

  Public Overrides Function ToString() As String
    Return mEmail
  End Function
End Class
