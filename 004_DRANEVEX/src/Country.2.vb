' Represents a country row in the Countries table, with its name, two- and three-letter codes,
' numeric code and an AskGB flag, and loads, inserts, updates and deletes it through SqlCon.
' Setters cut values to column length, record them through ChangeProperty and raise change
' notifications. Changing Name re-runs ValidateMe, whose rule dictionary feeds both IDataErrorInfo
' and IsValid. SaveMe refuses to write while the object is invalid. FetchMe either runs its own
' query or reads the next row from a reader the caller supplies.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("Name,Alpha2,Alpha3,Numeric", "Name")>
Public Class Country
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mName As String
    Private mAlpha2 As String
    Private mAlpha3 As String
    Private mNumeric As Integer
    Private mAskGB As Boolean
    Private mError As String
    ''' <summary>
    ''' Maps a property name to its current validation message. An entry exists only while that
    ''' property breaks a rule, so any entry makes the object invalid.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ID As Integer)
        ' ID zero, or an ID that matches no row, falls back to Init. FetchMe closes its own reader
        ' here, which also closes the connection.
        If ID = 0 OrElse Not FetchMe(Nothing, "CountryId=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub

    Public Sub New(Name As String)
        MyBase.Init()
        ' Set directly rather than through Name, so the value is not cut to 50 characters and no
        ' change notification is raised.
        mName = Name
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Copies the ID and every stored column, and sets the key column name and validity itself
    ''' instead of calling Init. mRules is not copied.
    ''' </summary>
    Public Sub New(Original As Country)
        mSqlId = "CountryId"
        mError = String.Empty
        mIsValid = True
        mID = Original.mID
        mName = Original.mName
        mAlpha2 = Original.mAlpha2
        mAlpha3 = Original.mAlpha3
        mNumeric = Original.mNumeric
        mAskGB = Original.mAskGB
    End Sub

    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Landnavn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' For example, a 60-character value keeps its first 50. Notification and revalidation
            ' run only when ChangeProperty reports a change.
            If ChangeProperty(mName, Left(value, 50)) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 60, "Alfa-2")>
    Public Property Alpha2 As String
        Get
            Return mAlpha2
        End Get
        Set(value As String)
            ' For example, "NOR" is stored as "NO". Unlike Name, this does not trigger validation.
            If ChangeProperty(mAlpha2, Left(value, 2)) Then
                OnPropertyChange("Alpha2")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 60, "Alfa-3")>
    Public Property Alpha3 As String
        Get
            Return mAlpha3
        End Get
        Set(value As String)
            If ChangeProperty(mAlpha3, Left(value, 3)) Then
                OnPropertyChange("Alpha3")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "000", 75, "Numerisk")>
    Public Property Numeric As Integer
        Get
            Return mNumeric
        End Get
        Set(value As Integer)
            If ChangeProperty(mNumeric, value) Then
                OnPropertyChange("Numeric")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 75, "Spør om i GB")>
    Public Property AskGB As Boolean
        Get
            Return mAskGB
        End Get
        Set(value As Boolean)
            If ChangeProperty(mAskGB, value) Then
                OnPropertyChange("AskGB")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mAlpha2 = String.Empty
        mAlpha3 = String.Empty
        mNumeric = 0
        mAskGB = False
        ' Leaves Name blank, so the object ends up invalid.
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        ' Opens the connection only if it is closed. The Finally block closes it again whether the
        ' delete succeeds or throws.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Sql As SqlCommand = SqlCon.CreateCommand
        Sql.Parameters.AddWithValue("CountryId", mID)
        Sql.CommandText = "delete from Countries where CountryId=@CountryId"
        Try
            Sql.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException naming
            ' this country and the table taken from the message. Any other SQL error is rethrown
            ' unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.Name, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader, this builds the select, appends the filter as a where clause and opens a
    ''' reader that closes the connection when it closes. ByRef hands that reader back, so with
    ''' CloseReader False the caller can load further rows into other objects.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Sql As SqlCommand = SqlCon.CreateCommand
            Sql.CommandText = "Select CountryId, Name, Alpha2, Alpha3, Numeric, AskGB from Countries"
            If Filter <> "" Then
                Sql.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = Sql.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            mAlpha2 = SqlReader.GetString(2)
            mAlpha3 = SqlReader.GetString(3)
            mNumeric = SqlReader.GetInt32(4)
            ' A NULL AskGB reads as False. The other columns are read without null checks.
            mAskGB = Not SqlReader.IsDBNull(5) AndAlso SqlReader.GetBoolean(5)
            If CloseReader Then SqlReader.Close()
            ' The fields now match the stored row, so the object is marked unchanged before
            ' validation and the notifications run.
            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed whatever CloseReader says.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        ' Blanking the strings keeps ValidateMe's Length check off Nothing. A new object starts
        ' invalid because Name is empty.
        mSqlId = "CountryId"
        mName = String.Empty
        mAlpha2 = String.Empty
        mAlpha3 = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim Sql As SqlCommand = SqlCon.CreateCommand
            Sql.Parameters.AddWithValue("Name", mName)
            Sql.Parameters.AddWithValue("Alpha2", mAlpha2)
            Sql.Parameters.AddWithValue("Alpha3", mAlpha3)
            Sql.Parameters.AddWithValue("Numeric", mNumeric)
            Sql.Parameters.AddWithValue("AskGB", mAskGB)
            ' ID zero means the row is not stored yet. The OUTPUT clause makes ExecuteScalar
            ' return the new CountryId.
            If mID = 0 Then
                Sql.CommandText = "Insert into Countries (Name, Alpha2, Alpha3, Numeric, AskGB) output inserted.CountryId values (@Name, @Alpha2, @Alpha3, @Numeric, @AskGB)"
                ChangeProperty(mID, Convert.ToInt32(Sql.ExecuteScalar))
                OnIdChanged()
            Else
                Sql.Parameters.AddWithValue("CountryId", mID)
                Sql.CommandText = "Update Countries set Name=@Name, Alpha2=@Alpha2, Alpha3=@Alpha3, Numeric=@Numeric, AskGB=@AskGB where CountryId=@CountryId"
                Sql.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' Thrown before any database access.
            Throw New WarningException("Landdefinisjonen er ikke gyldig")
        End If
    End Sub

    Protected Sub ValidateMe()
        ' The only rule is a non-empty Name. mName must not be Nothing.
        If mName.Length = 0 Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If

        If mRules.Count > 0 Then
            Dim arr(mRules.Count) As String
            mRules.Values.CopyTo(arr, 0)
            ' Joins the messages with line breaks. The Error notification is raised only when this
            ' text differs from the stored one.
            Dim sError As String = Join(arr, vbCrLf)
            If mError <> sError Then
                mError = sError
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

    Public Overrides Function ToString() As String
        ' Lists and bound controls therefore show the country name.
        Return Name
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' For example, "Name" returns the blank-name message while Name is empty, and "Alpha2"
            ' always returns an empty string.
            If mRules.ContainsKey(columnName) Then Return mRules.Item(columnName)
            Return String.Empty
        End Get
    End Property
End Class
