' Represents one EAN number row in the EanNos table, linked to an article and optionally to a
' size/colour, and plugs into the base class through FetchMe, SaveMe, DeleteMe, InitMe and
' ClearMe. Changing the number first queries the table for another row with the same value, then
' records or clears validation messages. Validation messages live in mRules, and CheckRules joins
' them into mError and sets IsValid, so every rule change must end in CheckRules. Shared helpers
' build WHERE clauses that match GTIN-13 values with or without a leading zero, and Exists uses
' them.
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient

<ALTALIOClass("EanNo", "EanNo", "Eannr.", "Eannr.")> Public Class EanNo
    Inherits ObjectBase
    Implements IDataErrorInfo, IChild

#Region " Fields "
    ''' <summary>
    ''' When set, the parent object takes part in validation and saving alongside mParentID, and
    ''' FetchMe uses it to move a loaded row to this parent.
    ''' </summary>
    Private mParent As Article
    Private mParentID As Integer
    Private mSizeColorID As Integer
    Private mSizeColor As SizeColor
    Private mEanNo As String
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Creates a new EanNo Object
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Fetches an existing EanNo from the database
    ''' </summary>
    ''' <param name="ID">ID of EanNo</param>
    Public Sub New(ByVal ID As Integer)
        ' A zero ID and a failed fetch both leave a freshly initialised object, so the constructor
        ' alone does not reveal whether the row existed.
        If ID = 0 OrElse Not Fetch("EanNoID=" & ID) Then Init()
    End Sub

    ''' <summary>
    ''' Creates a new EanNo Object with the given parent
    ''' </summary>
    ''' <param name="Parent">Parent object</param>
    Public Sub New(ByVal Parent As Article)
        ' The parent is assigned before Init, so it is already in place when initialisation runs.
        mParent = Parent
        Init()
    End Sub

#End Region

#Region " Properties "
    <ALTALIOAttribute(PropertyType.Normal, "", 100, "EanNo")> _
    Public Property lu() As String
        Get
            Return mEanNo
        End Get
        Set(ByVal Value As String)
            ' Value is trimmed before comparing, so a change of padding alone is not a change;
            ' Value must not be Nothing because Trim is called on it.
            If ChangeProperty(mEanNo, Value.Trim) Then
                If mEanNo <> String.Empty Then
                    Dim Con As New SqlClient.SqlConnection(Database.CurrentDatabase)
                    ' The row's own ID is excluded; for an unsaved object mID is 0, so every
                    ' existing row is checked.
                    Dim Cmd As New SqlClient.SqlCommand("Select EanNoId from EanNos where EanNoId<>@EanNoId and EanNo=@EanNo", Con)
                    Cmd.Parameters.AddWithValue("EanNoId", mID)
                    Cmd.Parameters.AddWithValue("EanNo", mEanNo)
                    Con.Open()
                    ' ExecuteScalar returns the EanNoId of a conflicting row, or Nothing when
                    ' there is none, which converts to 0; if row 42 holds the same number, Rows is
                    ' 42 and the test below is true.
                    Dim Rows As Integer = Cmd.ExecuteScalar
                    Con.Close()
                    If Rows > 0 Then
                        ' Only the EanNo message is replaced and CheckRules republishes it without
                        ' calling ValidateMe, so the Parent rule keeps its current state.
                        mRules("EanNo") = "Det finnes en annen vare med dette EanNr."
                        CheckRules()
                    Else
                        ' A non-empty number makes ValidateMe remove the EanNo rule, clearing any
                        ' earlier duplicate message.
                        ValidateMe()
                    End If
                Else
                    ValidateMe()
                End If
                OnPropertyChange("EanNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Parent, "", 100, "Vare", True)> _
    Public ReadOnly Property Article() As Article
        Get
            ' Loaded lazily from mParentID when no parent object was given, then cached.
            If mParent Is Nothing Then
                mParent = New Article(mParentID)
            End If
            Return CType(mParent, Article)
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Lookup, "", 100, "Frg/Str ID")> _
    Public Property SizeColorID() As Integer
        Get
            Return ISNullID(mSizeColor, mSizeColorID)
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mSizeColorID, Value) Then
                ' An already loaded SizeColor object gets the new ID written into it in place
                ' rather than being reloaded.
                If mSizeColor IsNot Nothing Then
                    mSizeColor.ID = mSizeColorID
                End If
                OnPropertyChange("SizeColorID")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Parent, "", 100, "Frg/Str", True)> _
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            ' Built from mSizeColorID on first access and cached afterwards.
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorID)
            End If
            Return mSizeColor
        End Get
    End Property


#End Region

#Region " Methods "
    Protected Overrides Sub DeleteMe()
        Try
            Using SqlMgr As New SqlManager(False)
                Using Cmd As SqlCommand = SqlMgr.CreateCommand("delete from EanNos where EanNoID=@EanNoID")
                    Cmd.Parameters.AddWithValue("EanNoID", mID)
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As SqlException
            ' Error 547 is rethrown as a WarningException built from the foreign-key resource
            ' text, the number and the table named in the server message; any other SQL error
            ' propagates unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mEanNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Either runs its own query with Filter appended verbatim after WHERE, or reads the next row
    ''' from a reader the caller supplies, as fill does.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.CommandText = "Select EanNoID, EanNo, ArticleID, SizeColorID from EanNos with (NOLOCK)"

            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            mID = SqlReader(0)
            mEanNo = IsNull(SqlReader(1), String.Empty)
            mParentID = IsNull(SqlReader(2), 0)
            mSizeColorID = IsNull(SqlReader(3), 0)
            ' Caller-supplied readers stay open when CloseReader is False, so further rows can be
            ' read from the same reader.
            If CloseReader Then SqlReader.Close()
            SetIsChanged(False)
            SetObjectState(IObjectBase.ObjectStateEnum.Alive)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            ' A row loaded under a different parent is moved to that parent: with parent ID 7 and
            ' stored ArticleID 3, mParentID becomes 7, the size/colour is reset to 0 and the
            ' object is marked Changed so the next save writes the move.
            If mParent IsNot Nothing AndAlso mParent.ID <> mParentID Then
                mParentID = mParent.ID
                mSizeColorID = 0
                SetIsChanged(True)
                SetObjectState(IObjectBase.ObjectStateEnum.Changed)
            End If
            Return True
        Else
            ' With no row the reader is closed even when the caller supplied it.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' The same condition also raises the Parent rule in ValidateMe.
            If mParent Is Nothing AndAlso mParentID = 0 Then Throw New WarningException("Eanno er ikke knyttet til noen artikkel")
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Cmd As SqlCommand = SqlCon.CreateCommand
            Cmd.Parameters.AddWithValue("EanNo", mEanNo)
            Cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mParent, mParentID))
            Cmd.Parameters.AddWithValue("SizeColorID", IsNullIDDB(Nothing, mSizeColorID))

            ' An mID of 0 means the row was never saved, so it is inserted and the OUTPUT clause
            ' returns the new identity, which becomes mID.
            If mID = 0 Then
                Cmd.CommandText = "Insert into EanNos (EanNo, ArticleID, SizeColorID) output inserted.EanNoId Values (@EanNo, @ArticleID, @SizeColorID)"
                Try
                    ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                Catch ex As SqlException
                    If ex.Number = 2627 Then
                        ' Each failure path closes the connection before rethrowing, since the
                        ' Close at the end of the method is skipped by a throw; error 2627 gets
                        ' its own message, other errors carry the server text.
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
                ' Raised only after the insert succeeded and mID holds the new key.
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
            ' The warning lists the current joined rule messages from mError.
            Throw New WarningException("Eannr er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        ' mSqlId gives the base class the key column name used for this table.
        mSqlId = "EanNoID"
        mEanNo = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mEanNo = String.Empty
        ValidateMe()
    End Sub

    Protected Sub ValidateMe()
        ' Two independent rules are kept: a number is required, and a parent object or non-zero
        ' parent ID is required.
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
#End Region

#Region " IDataErrorInfo Members "

    ''' <summary>
    ''' Keyed by rule name ("EanNo", "Parent"), so each rule holds at most one message at a time.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)
    Private mError As String

    Private Sub CheckRules()
        ' With both rules set, the two messages are joined with CRLF; Error is raised only when
        ' the joined text differs, while validity is set on every call.
        If mRules.Count > 0 Then
            Dim Values(mRules.Count - 1) As String
            mRules.Values.CopyTo(Values, 0)
            Dim NewError As String = Join(Values, vbCrLf)
            If mError <> NewError Then
                mError = NewError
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

    ''' <summary>
    ''' Per-column messages are always empty; all messages are exposed through Error only.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
        Return mEanNo
    End Function

    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' Passes CloseReader False so a shared reader stays open; the ArticleID filter is only
        ' used when Reader is Nothing.
        Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
    End Function

    'Sets the parent without forcing property change on parent
    Public Sub SetArticle(ByVal Article As Article)
        ' Refreshes the Parent rule through ValidateMe without raising a property change on the
        ' parent.
        mParent = Article
        ValidateMe()
    End Sub

    ''' <summary>
    ''' A valid 13-digit value starting with 0 matches both itself and its 12-digit form, and a
    ''' 12-digit value that validates once a 0 is prefixed matches both forms too.
    ''' </summary>
    Public Shared Function GetGTIN13WhereClause(value As String) As String
        If PELLANOR.Ean.IsGTIN13(value) Then
            If value.StartsWith("0") Then ' Find with or without padding 0
                Return "EanNo in ('" & value & "','" & value.Substring(1) & "')"
            Else
                Return "EanNo='" & value & "'"
            End If
        ElseIf value.Length = 12 AndAlso PELLANOR.Ean.IsGTIN13("0" & value) Then
            Return "EanNo in ('" & value & "','0" & value & "')"
        Else
            ' Values in neither form are matched exactly, with single quotes doubled inside the
            ' literal.
            Return "EanNo ='" & value.Replace("'", "''") & "'"
        End If
    End Function

    ''' <summary>
    ''' Each input adds one or two literals: more than one gives an IN list, exactly one gives an
    ''' equality, and an empty list gives "EanNo is null".
    ''' </summary>
    Public Shared Function GetGTIN13WhereClause(values As List(Of String)) As String
        Dim lst As New System.Collections.Generic.List(Of String)
        For Each gs1 As String In values
            If PELLANOR.Ean.IsGTIN13(gs1) Then
                If gs1.StartsWith("0") Then ' Find with or without padding 0
                    lst.Add(gs1)
                    lst.Add(gs1.Substring(1))
                Else
                    lst.Add(gs1)
                End If
            ElseIf gs1.Length = 12 AndAlso PELLANOR.Ean.IsGTIN13("0" & gs1) Then
                lst.Add(gs1)
                lst.Add("0" & gs1)
            Else
                lst.Add(gs1.Replace("'", "''"))
            End If
        Next
        If lst.Count > 1 Then
            Return "EanNo in ('" & Join(lst.ToArray, "','") & "')"
        ElseIf lst.Count > 0 Then
            Return "EanNo='" & lst(0) & "'"
        Else
            Return "EanNo is null"
        End If
    End Function
    Public Shared Function Exists(gs1 As String) As Boolean
        Using db As New System.Data.SqlClient.SqlConnection(Database.CurrentDatabase)
            ' The clause is wrapped in CASE WHEN EXISTS, so the scalar is 1 or 0 and converts to
            ' True or False.
            Dim cmd As New SqlClient.SqlCommand("select case when exists (select 1 from Eannos where " & GetGTIN13WhereClause(gs1) & ") then 1 else 0 end", db)
            db.Open()
            Return cmd.ExecuteScalar
        End Using
    End Function
End Class
