' Represents one row of the PostalCodes table; typing a postal code looks up the matching row and
' loads it. A new or cleared object starts invalid with a fill-in message. ValidateMe requires
' both code and post office before SaveMe will insert or update. FetchMe reads a row from its own
' query or from a caller's reader and resets change tracking.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
Public Class PostalCode
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

    Private mPostalCode As String
    Private mPostOffice As String
    Private mCountyName As String
    Private mMunicipalityName As String
    Private mError As String

    Public Sub New()
        Init()
    End Sub

    <ALTALIOAttribute(PropertyType.[Integer], "", 60, "PostNr")>
    Public Overloads Property PostalCode() As String
        Get
            Return mPostalCode
        End Get
        Set(ByVal value As String)
            ' Input is trimmed before it is stored and compared; Nothing is not accepted, since
            ' Trim is called on it.
            If ChangeProperty(mPostalCode, value.Trim) Then
                ' Single quotes are doubled for the SQL literal. When no row has this code, an
                ' object holding a stored row (mID > 0) is cleared rather than renamed: a loaded
                ' 0150 retyped as 9999 with no match ends blank. A new object keeps the typed code
                ' and is revalidated.
                If Not Fetch("PostalCode='" & mPostalCode.Replace("'", "''") & "'") Then
                    If mID > 0 Then
                        Clear()
                    Else
                        OnPropertyChange("PostalCode")
                        ValidateMe()
                    End If
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.[String], "", 100, "Poststed")>
    Public Property PostOffice() As String
        Get
            Return mPostOffice
        End Get
        Set(ByVal value As String)
            ' Of the remaining fields, only the post office affects validity; county and
            ' municipality changes skip ValidateMe.
            If ChangeProperty(mPostOffice, value) Then
                OnPropertyChange("PostOffice")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.[String], "", 100, "Fylke")>
    Public Property CountyName() As String
        Get
            Return mCountyName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mCountyName, value) Then

                OnPropertyChange("CountyName")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.[String], "", 100, "Kommune")>
    Public Property MunicipalityName() As String
        Get
            Return mMunicipalityName
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMunicipalityName, value) Then

                OnPropertyChange("MunicipalityName")
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mPostalCode = ""
        mPostOffice = ""
        mCountyName = ""
        mMunicipalityName = ""
        ' Clearing leaves the object invalid with a fill-in message; mID is not reset here.
        mError = "Må fylle ut Postnr og sted"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlDel As SqlCommand = SqlCon.CreateCommand
        SqlDel.Parameters.AddWithValue("PostalCodeID", mID)
        SqlDel.CommandText = "delete from PostalCodes where PostalCodeID=@PostalCodeID"
        SqlDel.ExecuteNonQuery()
        SqlCon.Close()

    End Sub

    ''' <summary>
    ''' OnIdChanged is raised on every successful read, whether or not the ID differs.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim SqlFetch As SqlCommand = SqlCon.CreateCommand
            SqlFetch.CommandText = "Select PostalCodeID, PostalCode, PostOffice, MunicipalityName, CountyName from PostalCodes"
            If Filter <> "" Then
                SqlFetch.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlFetch.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' Columns are read by position in the select list, where MunicipalityName comes before
            ' CountyName.
            mID = SqlReader(0)
            mPostalCode = IsNull(SqlReader(1), "")
            mPostOffice = IsNull(SqlReader(2), "")
            mMunicipalityName = IsNull(SqlReader(3), "")
            mCountyName = IsNull(SqlReader(4), "")

            If CloseReader Then SqlReader.Close()
            ' Validation runs before the change flag and state are reset, so a loaded row with a
            ' blank post office stays invalid.
            ValidateMe()
            SetIsChanged(False)
            SetObjectState(ObjectStateEnum.Undefined)
            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gives the same starting state as ClearMe, but sets the validity field directly.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mPostalCode = ""
        mPostOffice = ""
        mCountyName = ""
        mMunicipalityName = ""
        mError = "Må fylle ut Postnr og sted"
        mIsValid = False
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("PostalCode", mPostalCode)
            SqlCmd.Parameters.AddWithValue("PostOffice", mPostOffice)
            SqlCmd.Parameters.AddWithValue("MunicipalityName", mMunicipalityName)
            SqlCmd.Parameters.AddWithValue("CountyName", mCountyName)
            ' OUTPUT inserted.PostalCodeID returns the new identity through ExecuteScalar.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into PostalCodes (PostalCode, PostOffice, MunicipalityName, CountyName) " & _
                    "output inserted.PostalCodeID " & _
                    "values (@PostalCode, @PostOffice, @MunicipalityName, @CountyName)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("PostalCodeID", mID)
                SqlCmd.CommandText = "Update PostalCodes set PostalCode=@PostalCode, PostOffice=@PostOffice, MunicipalityName=@MunicipalityName, " & _
                    "CountyName=@CountyName where PostalCodeID=@PostalCodeID"
                SqlCmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            ' The accumulated validation messages are appended to the warning.
            Throw New WarningException("Postnr er ikke gyldig " & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Code 0150 with an empty post office leaves only the post-office message and marks the object
    ''' invalid; with both empty, the two messages are joined by a line break.
    ''' </summary>
    Public Sub ValidateMe()
        mError = String.Empty
        If mPostalCode = String.Empty Then mError = "Må fylle ut PostNr" & vbCrLf
        If mPostOffice = String.Empty Then mError &= "Må fylle ut poststed"
        If mError <> String.Empty Then
            SetIsValid(False)
        Else
            SetIsValid(True)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are always empty; only Error carries messages.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

End Class
