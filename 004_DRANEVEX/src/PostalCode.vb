' Loads, edits, validates, saves and deletes one row of the PostalCodes table. The row is held in
' private fields that the ObjectBase hooks InitMe, ClearMe, FetchMe, SaveMe and DeleteMe read and
' write. Setting the postal code first tries to load an existing row with that code, so entering a
' known code fills in post office, municipality and county. ValidateMe keeps mError and the valid
' flag in step after edits and fetches, and SaveMe writes nothing unless that flag is set.
' Commands use the base class connection, opening it when it is closed and closing it afterwards.
Imports PELLANOR


Public Class PostalCode
   Inherits ObjectBase
   Implements ComponentModel.IDataErrorInfo

#Region "Properties"
   Private mPostalCode As String
   <ALTALIO(PropertyType.Integer, "", 60, "PostNr")>
   Public Property nf As String
      Get
         Return mPostalCode
      End Get
      Set(value As String)
         ' Trim runs before the comparison, so " 0150 " and "0150" count as the same code. The
         ' value must not be Nothing, since Trim is called on it.
         If ChangeProperty(mPostalCode, value.Trim) Then
            ' Apostrophes are doubled because the code sits inside a quoted SQL literal: O'X
            ' becomes PostalCode='O''X'. If a row matches, that row is loaded and the setter
            ' does nothing more.
            If Not Fetch("PostalCode='" & mPostalCode.Replace("'", "''") & "'") Then
               ' No row matched. An object that already holds a stored row (mID above 0) goes
               ' to Clear. A new object keeps the typed code and is revalidated.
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
   Private mPostOffice As String
   <ALTALIO(PropertyType.Text, "", 100, "Poststed")>
   Public Property PostOffice As String
      Get
         Return mPostOffice
      End Get
      Set(value As String)
         If ChangeProperty(mPostOffice, value) Then
            OnPropertyChange("PostOffice")
            ValidateMe()
         End If
      End Set
   End Property


   Private mCountyName As String
   <ALTALIO(PropertyType.Text, "", 100, "Fylke")>
   Public Property CountyName As String
      Get
         Return mCountyName
      End Get
      Set(value As String)
         If ChangeProperty(mCountyName, value) Then
            OnPropertyChange("CountyName")
         End If
      End Set
   End Property


   Private mMunicipalityName As String
   <ALTALIO(PropertyType.Text, "", 100, "Kommune")>
   Public Property MunicipalityName As String
      Get
         Return mMunicipalityName
      End Get
      Set(value As String)
         If ChangeProperty(mMunicipalityName, value) Then
            OnPropertyChange("MunicipalityName")
         End If
      End Set
   End Property

#End Region


   Sub New()
      Init()
   End Sub


#Region "Implementation"
   Protected Overrides Sub ClearMe()
      mPostalCode = String.Empty
      mPostOffice = String.Empty
      mCountyName = String.Empty
      mMunicipalityName = String.Empty
      ' ClearMe and InitMe both leave the object invalid with a generic message, because both
      ' required fields are now empty.
      mError = "Må fylle ut Postnr og sted"
      SetIsValid(False)
   End Sub

   Protected Overrides Sub DeleteMe()
      If SqlCon.State = ConnectionState.Closed Then
         SqlCon.Open()
      End If
      Dim Sqlcomm As SqlClient.SqlCommand = SqlCon.CreateCommand
      Sqlcomm.Parameters.AddWithValue("PostalCodeID", mID)
      Sqlcomm.CommandText = DELETESQL
      Sqlcomm.ExecuteNonQuery()
      SqlCon.Close()
   End Sub

   ''' <summary>
   ''' With no reader, this runs SELECTSQL with the optional filter appended after "where". A
   ''' caller can instead pass an open reader to load its next row. CloseConnection makes closing
   ''' the reader also close SqlCon.
   ''' </summary>
   Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
      If SqlReader Is Nothing Then
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.CommandText = SELECTSQL
         If Filter <> "" Then
            SqlComm.CommandText = SqlComm.CommandText & " where " & Filter
         End If
         If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
         End If
         SqlReader = SqlComm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
      End If
      If SqlReader.Read Then
         ' Columns are read by position and must follow SELECTSQL's order: municipality is
         ' column 3 and county is column 4. IsNull turns database nulls into empty strings.
         mID = SqlReader.Item(0)
         mPostalCode = IsNull(SqlReader.Item(1), String.Empty)
         mPostOffice = IsNull(SqlReader.Item(2), String.Empty)
         mMunicipalityName = IsNull(SqlReader.Item(3), String.Empty)
         mCountyName = IsNull(SqlReader.Item(4), String.Empty)
         ' With CloseReader False the reader stays open, so the caller can pass it back for
         ' further rows. When no row is left, it is closed anyway.
         If CloseReader Then
            SqlReader.Close()
         End If

         ' Validation runs before the change flag is cleared and the stable state is set, so a
         ' freshly loaded row starts out unchanged. Notifications go out only after every field
         ' has been filled.
         ValidateMe()
         SetIsChanged(False)
         SetObjectState(IObjectBase.ObjectStateEnum.ObjectStable)
         OnIdChanged()
         OnPropertyChange(String.Empty)
         Return True
      Else
         SqlReader.Close()
         Return False
      End If
   End Function

   Protected Overrides Sub InitMe()
      mPostalCode = String.Empty
      mPostOffice = String.Empty
      mCountyName = String.Empty
      mMunicipalityName = String.Empty
      mError = "Må fylle ut Postnr og sted"
      mIsValid = False
   End Sub

   Protected Overrides Sub SaveMe()
      If IsValid Then
         If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
         End If
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.Parameters.AddWithValue("PostalCode", mPostalCode)
         SqlComm.Parameters.AddWithValue("PostOffice", mPostOffice)
         SqlComm.Parameters.AddWithValue("MunicipalityName", mMunicipalityName)
         SqlComm.Parameters.AddWithValue("CountyName", mCountyName)
         ' mID 0 means the row was never saved. The insert returns the new PostalCodeID through
         ' its OUTPUT clause, which ExecuteScalar reads. Otherwise the existing row is updated
         ' by ID.
         If mID = 0 Then
            SqlComm.CommandText = INSERTSQL
            ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
            OnIdChanged()
         Else
            SqlComm.Parameters.AddWithValue("PostalCodeID", mID)
            SqlComm.CommandText = UPDATESQL
            SqlComm.ExecuteNonQuery()
         End If
         SqlCon.Close()
      Else
         ' An invalid object is never written. The warning carries mError, so with both fields
         ' empty it shows two lines.
         Throw New ComponentModel.WarningException("Postnr er ikke gyldig " & vbCrLf & mError)
      End If
   End Sub

   Private Const SELECTSQL As String = "Select PostalCodeID, PostalCode, PostOffice, MunicipalityName, CountyName from PostalCodes"
   Private Const UPDATESQL As String = "Update PostalCodes set PostalCode=@PostalCode, PostOffice=@PostOffice, MunicipalityName=@MunicipalityName, CountyName=@CountyName where PostalCodeID=@PostalCodeID"
   Private Const INSERTSQL As String = "Insert into PostalCodes (PostalCode, PostOffice, MunicipalityName, CountyName) output inserted.PostalCodeID values (@PostalCode, @PostOffice, @MunicipalityName, @CountyName)"
   Private Const DELETESQL As String = "delete from PostalCodes where PostalCodeID=@PostalCodeID"
#End Region

#Region "Validation"
   ''' <summary>
   ''' Only postal code and post office are required. With both empty, the result is "Må fylle ut
   ''' PostNr", a line break, then "Må fylle ut poststed".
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
   Private mError As String
   Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
      Get
         Return mError
      End Get
   End Property

   ''' <summary>
   ''' Per-column errors are always empty, so bindings see only the object-level Error text.
   ''' </summary>
   Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
      Get
         Return String.Empty
      End Get
   End Property
#End Region

End Class
