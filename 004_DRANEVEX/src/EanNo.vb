' Manages one barcode number row in the EanNos table, linked to an article and optionally to a
' colour/size variant. The number, the parent article's ID and the variant ID are held in fields
' that FetchMe fills, SaveMe writes and DeleteMe removes by the ID. Every change runs through
' ValidateMe and CheckRules, which keep the mRules dictionary, the Error text and IsValid in step,
' and SaveMe refuses to write while any rule is open. The shared GetGTIN13WhereClause functions
' build filters that match a number with or without a leading zero, and Exists uses them.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("EanNo", "EanNo", "Eannr.", "Eannr.")>
Public Class EanNo
    Inherits ObjectBase
    Implements IDataErrorInfo, IChild

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 skips the database. If Fetch finds no row, the object starts empty the same way
    ''' New() does.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("EanNoID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' The parent is set before Init, so the "Parent" rule is already satisfied when ValidateMe
    ''' first runs.
    ''' </summary>
    Public Sub New(ByVal Parent As Article)
        mParent = Parent
        Init()
    End Sub
#End Region

#Region "Properties"
    <ALTALIOAttribute(PropertyType.pString, , , "EanNo")>
    Public Property Eannr() As String
        Get
            Return mEanNo
        End Get
        Set(ByVal Value As String)
            ' Value must not be Nothing, since it is trimmed before comparing. Nothing below runs
            ' unless ChangeProperty reports a change.
            If ChangeProperty(mEanNo, Value.Trim) Then
                If mEanNo <> String.Empty Then
                    Dim SqlCon As New SqlConnection(Database.CurrentDatabase)
                    ' Excludes this object's own row, so a saved row does not count as its own
                    ' duplicate. For a new object mID is 0 and every row is compared.
                    Dim Cmd As New SqlCommand("Select EanNoId from EanNos where EanNoId<>@EanNoId and EanNo=@EanNo", SqlCon)
                    Cmd.Parameters.AddWithValue("EanNoId", mID)
                    Cmd.Parameters.AddWithValue("EanNo", mEanNo)
                    SqlCon.Open()
                    ' ExecuteScalar returns Nothing when no other row has the number, and that
                    ' converts to 0.
                    Dim tmpId As Integer = Cmd.ExecuteScalar
                    SqlCon.Close()
                    If tmpId > 0 Then
                        ' Only CheckRules runs here, so the "Parent" rule is left as it was. The
                        ' duplicate message stays until a later non-empty, unique value makes
                        ' ValidateMe remove the "EanNo" rule.
                        mRules("EanNo") = "Det finnes en annen vare med dette EanNr."
                        CheckRules()
                    Else
                        ValidateMe()
                    End If
                Else
                    ValidateMe()
                End If
                OnPropertyChange("EanNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.pObject, , , "Vare", True)>
    Public ReadOnly Property Article() As Article
        Get
            ' Loads the article lazily from mParentID. With an ID of 0 this still builds an
            ' Article.
            If mParent Is Nothing Then
                mParent = New Article(mParentID)
            End If
            Return mParent
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.pInteger, , , "Frg/Str ID")>
    Public Property SizeColorID() As Integer
        Get
            Return ISNullID(mSizeColor, mSizeColorID)
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mSizeColorID, Value) Then
                ' Keeps an already loaded SizeColor object pointing at the new ID.
                If mSizeColor IsNot Nothing Then mSizeColor.ID = mSizeColorID
                OnPropertyChange("SizeColorID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.pObject, , , "Frg/Str", True)>
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorID)
            End If
            Return mSizeColor
        End Get
    End Property

#End Region

#Region "DB"
    Protected Overrides Sub DeleteMe()
        Try
            Using SqlMgr As New PELLANOR.SqlManager(False)
                Using Cmd = SqlMgr.CreateCommand("delete from EanNos where EanNoID=@EanNoID")
                    Cmd.Parameters.AddWithValue("EanNoID", mID)
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException naming
            ' this number and the table taken from the error text.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mEanNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        ' With no reader supplied, the method opens its own query. CommandBehavior.CloseConnection
        ' makes closing the reader close SqlCon as well.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select EanNoID, EanNo, ArticleID, SizeColorID from EanNos with (NOLOCK)"
            If Filter <> "" Then
                Cmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then   'Dette betyr at den fant vare (om filter er riktig, kan ikke være mere enn en)
            mID = SqlReader(0)
            mEanNo = IsNull(SqlReader(1), String.Empty)
            mParentID = IsNull(SqlReader(2), 0)
            mSizeColorID = IsNull(SqlReader(3), 0)
            ' A caller-supplied reader, as from fill, stays open so the next rows can be read.
            ' When no row is found, however, the reader is always closed.
            If CloseReader Then SqlReader.Close()
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Saved)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            ' If this object was created for a different article than the stored row, it is moved
            ' to that article. The variant is cleared and the object is marked Changed, so the
            ' next save rewrites the row.
            If mParent IsNot Nothing Then
                If mParent.ID <> mParentID Then
                    mParentID = mParent.ID
                    mSizeColorID = 0
                    SetIsChanged(True)
                    SetObjectState(IObjectBase.ObjectStateEnum.Changed)
                End If
            End If
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' This repeats the "Parent" rule as a clear message, in case the object is saved while
            ' detached.
            If mParent Is Nothing AndAlso mParentID = 0 Then
                Throw New WarningException("Eanno er ikke knyttet til noen artikkel")
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("EanNo", mEanNo)
            Cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mParent, mParentID))
            ' Only the stored ID is written. A SizeColor object that was loaded but not assigned
            ' through SizeColorID is ignored.
            Cmd.Parameters.AddWithValue("SizeColorID", IsNullIDDB(Nothing, mSizeColorID))
            If mID = 0 Then
                ' OUTPUT inserted.EanNoId returns the new identity in the same round trip. That
                ' value becomes mID, so later saves take the Update branch.
                Cmd.CommandText = "Insert into EanNos (EanNo, ArticleID, SizeColorID) output inserted.EanNoId Values (@EanNo, @ArticleID, @SizeColorID)"
                Try
                    ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                Catch ex As SqlException
                    ' SQL Server error 2627 is a unique key violation, reported as the number
                    ' already existing. Every failure path closes SqlCon before throwing, so the
                    ' shared connection is not left open.
                    If ex.Number = 2627 Then
                        SqlCon.Close()
                        Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & "Det finnes et med samme nr fra før")
                    Else
                        SqlCon.Close()
                        Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & ex.Message)
                    End If
                Catch ex As Exception
                    SqlCon.Close()
                    Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & ex.Message)
                End Try
                OnIdChanged()
            Else
                Cmd.Parameters.AddWithValue("EanNoID", mID)
                Cmd.CommandText = "Update EanNos set EanNo=@EanNo, ArticleID=@ArticleID, SizeColorID=@SizeColorID where EanNoID=@EanNoID"
                Try
                    Cmd.ExecuteNonQuery()
                Catch ex As SqlException
                    If ex.Number = 2627 Then
                        SqlCon.Close()
                        Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & "Det finnes et med samme nr fra før")
                    Else
                        SqlCon.Close()
                        Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & ex.Message)
                    End If
                Catch ex As Exception
                    SqlCon.Close()
                    Throw New WarningException("Kunne ikke lagre eannummer (" & mEanNo & ") " & vbCrLf & ex.Message)
                End Try
            End If
            SqlCon.Close()
        Else
            ' mError holds the joined rule messages from CheckRules.
            Throw New WarningException("Eannr er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub
#End Region

#Region "Locals"
    Protected Overrides Sub InitMe()
        ' Gives the base class the name of the key column.
        mSqlID = "EanNoID"
        mEanNo = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Clears only the number. The parent and the variant are kept.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mEanNo = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Rebuilds the two standing rules from the current fields and then refreshes the error state.
    ''' A duplicate message set by the Eannr setter is overwritten here whenever the number is
    ''' non-empty.
    ''' </summary>
    Protected Sub ValidateMe()
        If mEanNo.Length = 0 Then
            mRules("EanNo") = "Må angi EANnr"
        Else
            mRules.Remove("EanNo")
        End If
        If mParent Is Nothing AndAlso mParentID = 0 Then
            mRules("Parent") = "Hører ikke til noen artikkel!"
        Else
            mRules.Remove("Parent")
        End If
        CheckRules()
    End Sub

    Private Sub CheckRules()
        If mRules.Count > 0 Then
            ' Joins the messages with line breaks; two open rules give two lines. The Error change
            ' event fires only when the text actually differs.
            Dim tmparr(mRules.Count - 1) As String
            mRules.Values.CopyTo(tmparr, 0)
            Dim tmpstr As String = Join(tmparr, vbCrLf)
            If mError <> tmpstr Then
                mError = tmpstr
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub
#End Region

#Region "Interfaces"
    Private mError As String
    Private ReadOnly mRules As New Dictionary(Of String, String)

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty, so bindings see the messages only through Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

#Region "Private and Protected Variables"
    Private mParent As Article
    Private mParentID As Integer
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    Private mEanNo As String
#End Region

    Public Overrides Function ToString() As String
        Return mEanNo
    End Function

    Public Function fill(ByRef Reader As SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        ' The filter is only used when Reader is Nothing. With a shared reader, the next row is
        ' taken as it comes.
        Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
    End Function

    Public Sub SetArticle(Article As Article)
        ' Only the object reference changes. mParentID keeps its old value until FetchMe or a save
        ' replaces it.
        mParent = Article
        ValidateMe()
    End Sub

    Public Shared Function GetGTIN13WhereClause(value As String) As String
        ' Example: if a 13-character value "0X" passes IsGTIN13, the filter is "EanNo in
        ' ('0X','X')". If the value does not start with zero, only an exact match is used.
        If Ean.IsGTIN13(value) Then
            If value.StartsWith("0") Then
                Return "EanNo in ('" & value & "','" & value.Substring(1) & "')"
            Else
                Return "EanNo='" & value & "'"
            End If
        Else
            ' Example: for a 12-character value X where "0X" passes IsGTIN13, the filter is "EanNo
            ' in ('X','0X')". Every other value is matched exactly, with single quotes doubled.
            If value.Length = 12 AndAlso Ean.IsGTIN13("0" & value) Then 'we need to check if it's missing a leading 0
                Return "EanNo in ('" & value & "','0" & value & "')"
            Else
                Return "EanNo ='" & value.Replace("'", "''") & "'"
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies the same expansion to each value and collects all variants into one IN list. A
    ''' single remaining value gives an equality test, and an empty list gives "EanNo is null".
    ''' </summary>
    Public Shared Function GetGTIN13WhereClause(values As List(Of String)) As String
        Dim temp As New List(Of String)
        For Each value In values
            If Ean.IsGTIN13(value) Then
                If value.StartsWith("0") Then
                    temp.Add(value)
                    temp.Add(value.Substring(1))
                Else
                    temp.Add(value)
                End If
            Else
                If value.Length = 12 AndAlso Ean.IsGTIN13("0" & value) Then
                    temp.Add(value)
                    temp.Add("0" & value)
                Else
                    temp.Add(value.Replace("'", "''"))
                End If
            End If
        Next
        If temp.Count > 1 Then
            Return "EanNo in ('" & Join(temp.ToArray, "','") & "')"
        ElseIf temp.Count > 0 Then
            Return "EanNo='" & temp(0) & "'"
        Else
            Return "EanNo is null"
        End If
    End Function
    Public Shared Function Exists(gs1 As String) As Boolean
        Using SqlCon As New SqlConnection(Database.CurrentDatabase)
            ' CASE WHEN EXISTS yields 1 or 0. The result is converted to the Boolean return value.
            Dim Cmd As New SqlCommand("select case when exists (select 1 from Eannos where " & GetGTIN13WhereClause(gs1) & ") then 1 else 0 end", SqlCon)
            SqlCon.Open()
            Return Cmd.ExecuteScalar
        End Using
    End Function

End Class
