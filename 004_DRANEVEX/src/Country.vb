' Holds one country record in memory and persists it to the Countries table. Rows are read through
' FetchMe, written through SaveMe and removed through DeleteMe, all of which open the shared
' SqlCon themselves. Every path that changes Name, and every load or reset, calls ValidateMe,
' which keeps mRules, mError and the base validity flag in step. The Error and Item properties
' then hand those messages to bound controls.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR


<PELLANOR.ALTALIOClassAttribute("Name,Alpha2,Alpha3,Numeric", "Name")> _
Public Class Country
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    Public Sub New()
        MyBase.New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' Falls back to a blank object when ID is zero or when no row matches, so the caller
        ' always gets a usable instance.
        If Not (ID <> 0 AndAlso FetchMe(Nothing, "CountryId=" & ID, True)) Then MyBase.Init()
    End Sub
    Public Sub New(ByVal Name As String)
        MyBase.New()
        MyBase.Init()
        ' Assigns the field directly, so the value is not cut to 50 characters and raises no
        ' change event; it must not be Nothing, because ValidateMe reads its Length.
        mName = Name
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Copies the field values one by one and sets the key column, error text and validity flag
    ''' itself rather than calling Init.
    ''' </summary>
    Public Sub New(ByVal Original As Country)
        MyBase.New()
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

#Region " Properties "

    Private mName As String
    <PELLANOR.ALTALIOAttribute(, , 100, "Landnavn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' The value is cut to 50 characters before comparison, so "Norway" is stored as is but
            ' a 60-character name keeps only its first 50. Validation reruns only when the stored
            ' value actually changes.
            If MyBase.ChangeProperty(mName, Microsoft.VisualBasic.Left(Value, 50)) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    Private mAlpha2 As String
    <PELLANOR.ALTALIOAttribute(, , 60, "Alfa-2")> _
    Public Property Alpha2() As String
        Get
            Return mAlpha2
        End Get
        Set(ByVal Value As String)
            If MyBase.ChangeProperty(mAlpha2, Microsoft.VisualBasic.Left(Value, 2)) Then
                MyBase.OnPropertyChange("Alpha2")
            End If
        End Set
    End Property

    Private mAlpha3 As String
    <PELLANOR.ALTALIOAttribute(, , 60, "Alfa-3")> _
    Public Property Alpha3() As String
        Get
            Return mAlpha3
        End Get
        Set(ByVal Value As String)
            If MyBase.ChangeProperty(mAlpha3, Microsoft.VisualBasic.Left(Value, 3)) Then
                MyBase.OnPropertyChange("Alpha3")
            End If
        End Set
    End Property

    Private mNumeric As Integer
    <PELLANOR.ALTALIOAttribute(, "000", 75, "Numerisk")> _
    Public Property Numeric() As Integer
        Get
            Return mNumeric
        End Get
        Set(ByVal value As Integer)
            If MyBase.ChangeProperty(mNumeric, value) Then
                MyBase.OnPropertyChange("Numeric")
            End If
        End Set
    End Property

    Private mAskGB As Boolean
    <PELLANOR.ALTALIOAttribute(, , 75, "Spør om i GB")>
    Public Property AskGB() As Boolean
        Get
            Return mAskGB
        End Get
        Set(ByVal value As Boolean)
            If MyBase.ChangeProperty(mAskGB, value) Then
                MyBase.OnPropertyChange("AskGB")
            End If
        End Set
    End Property

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Returns the name, so lists and combo boxes show the country name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

#End Region

#Region " Internal methods "

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mAlpha2 = String.Empty
        mAlpha3 = String.Empty
        mNumeric = 0
        mAskGB = False
        ' Revalidates after clearing, so a cleared object reports the blank-name error.
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("CountryId", mID)
        SqlCmd.CommandText = "delete from Countries where CountryId=@CountryId"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch sqlEx As SqlException
            ' SQL Server error 547 is a constraint violation, here a row elsewhere still pointing
            ' at this country; it becomes a warning naming the country and the referencing table.
            If sqlEx.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(sqlEx.Message)))
            Else
                Throw
            End If
        Finally
            ' Closes the connection whether or not the delete succeeded.
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' Opens its own reader only when the caller passes none. A caller that passes a reader
        ' with CloseReader False can call this repeatedly to load one object per row.
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select CountryId, Name, Alpha2, Alpha3, Numeric, AskGB from Countries"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mName = SqlReader.GetString(1)
            mAlpha2 = SqlReader.GetString(2)
            mAlpha3 = SqlReader.GetString(3)
            mNumeric = SqlReader.GetInt32(4)
            ' A NULL in AskGB loads as False.
            mAskGB = Not SqlReader.IsDBNull(5) AndAlso SqlReader.GetBoolean(5)
            If CloseReader Then SqlReader.Close()
            ' Sets state, clears the changed flag and validates before raising events, so
            ' listeners see a consistent loaded object.
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Loaded)
            MyBase.SetIsChanged(False)
            ValidateMe()

            ' Raise on changed 
            MyBase.OnIdChanged()
            ' Passes an empty property name, which by the usual change-notification convention
            ' means every property changed.
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' Closes the reader even if the caller asked to keep it open, because no row remains.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        ' Names the key column that the base class uses.
        mSqlId = "CountryId"
        mName = String.Empty
        mAlpha2 = String.Empty
        mAlpha3 = String.Empty
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Name", mName)
            SqlCmd.Parameters.AddWithValue("Alpha2", mAlpha2)
            SqlCmd.Parameters.AddWithValue("Alpha3", mAlpha3)
            SqlCmd.Parameters.AddWithValue("Numeric", mNumeric)
            SqlCmd.Parameters.AddWithValue("AskGB", mAskGB)


            ' A zero ID means the row is new. The OUTPUT clause returns the generated CountryId,
            ' which ExecuteScalar reads back into mID.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into Countries (Name, Alpha2, Alpha3, Numeric, AskGB) output inserted.CountryId values (@Name, @Alpha2, @Alpha3, @Numeric, @AskGB)"
                MyBase.ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                MyBase.OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("CountryId", mID)
                SqlCmd.CommandText = "Update Countries set Name=@Name, Alpha2=@Alpha2, Alpha3=@Alpha3, Numeric=@Numeric, AskGB=@AskGB where CountryId=@CountryId"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' An invalid object is never written; the caller receives a warning instead.
            Throw New WarningException("Landdefinisjonen er ikke gyldig")
        End If
    End Sub

#End Region

#Region " Validation "

    Private mError As String
    Private mRules As New System.Collections.Generic.Dictionary(Of String, String)

    Protected Sub ValidateMe()
        If Me.mName.Length = 0 Then
            mRules("Name") = "Navn kan ikke være blankt. "
        Else
            mRules.Remove("Name")
        End If

        If mRules.Count > 0 Then
            ' listen of broken rules is copied to a string array
            Dim lTempArray(mRules.Count) As String
            mRules.Values.CopyTo(lTempArray, 0)
            ' Joining the array to a string makes an easy way to get a 
            ' string with a newline after each broken rule
            Dim LError As String = Join(lTempArray, vbNewLine)
            ' Raises the Error change only when the text differs, avoiding repeated refreshes of
            ' bound controls.
            If mError <> LError Then
                mError = LError
                MyBase.OnPropertyChange("Error")
            End If
            MyBase.SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                MyBase.OnPropertyChange("Error")
            End If
            MyBase.SetIsValid(True)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the message for the named property, or an empty string when that property breaks no
    ''' rule.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

#End Region

End Class
