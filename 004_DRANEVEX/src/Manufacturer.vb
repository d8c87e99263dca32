' Data object for one Manufacturers row: number, name, commission and a link to a Country, using
' the ObjectBase hooks for fetch, save, delete and validation. Setting ManufacturerNo loads an
' existing manufacturer with that number if one exists. The Country object is created from the
' stored country ID on first use and is watched, so a change to the linked country's ID marks this
' manufacturer modified through LinkedIdChanged. FetchMe turns notifications off while it syncs
' that link and resets state, then sends one notification. Saving raises the shared SharedSaved
' event, and deletes blocked by foreign keys become localized warnings.
Imports PELLANOR

<ALTALIOClass("ManufacturerNo,Name", "Name", "Produsent", "Produsenter")>
Public Class Manufacturer
   Inherits ObjectBase
   Implements System.ComponentModel.IDataErrorInfo

   Sub New()
      Init()
   End Sub
   Sub New(ID As Integer)
      ' Init runs only when ID is 0 or no row matches. Otherwise FetchMe fills the fields from
      ' the database.
      If ID = 0 OrElse Not FetchMe(Nothing, "ManufacturerID=" & ID, True) Then Init()
   End Sub
   Sub New(Name As String)
      Init()
      Me.Name = Name
   End Sub

   ''' <summary>
   ''' Copies the original's private fields without calling Init or touching the database, and
   ''' marks the copy valid with no error text.
   ''' </summary>
   Sub New(Original As Manufacturer)
      mSqlId = "ManufacturerID"
      mError = String.Empty
      mIsValid = True
      mID = Original.mID
      mName = Original.mName
      mManufacturerNo = Original.mManufacturerNo
      mcommission = Original.mcommission
   End Sub

#Region "Properties"
   Private mManufacturerNo As Integer
   <ALTALIO(PropertyType.Integer, "", 70, "Produsentnr.")>
   Public Property ManufacturerNo As Integer
      Get
         Return mManufacturerNo
      End Get
      Set(value As Integer)
         ' The new number is stored first and then used to look for an existing manufacturer. A
         ' match loads that row over this object and skips the rest. Zero is not special here,
         ' so setting 0 also runs a lookup, as ManufacturerNo='0'.
         If ChangeProperty(mManufacturerNo, value) Then
            If Not FetchMe(Nothing, "ManufacturerNo='" & mManufacturerNo & "'", True) Then
               ValidateMe()
               OnPropertyChange("ManufacturerNo")
            End If
         End If
      End Set
   End Property
   Private mName As String
   <ALTALIO(PropertyType.Text, "", 150, "Produsentnavn")>
   Public Property Name As String
      Get
         Return mName
      End Get
      Set(value As String)
         If ChangeProperty(mName, value) Then
            ValidateMe()
            OnPropertyChange("Name")
         End If
      End Set
   End Property
   Private mcommission As Decimal
   <ALTALIO(PropertyType.Text, "", 100, "Provisjon")>
   Public Property commission As Decimal
      Get
         Return mcommission
      End Get
      Set(value As Decimal)
         If ChangeProperty(mcommission, value) Then
            OnPropertyChange("commission")
         End If
      End Set
   End Property


   ''' <summary>
   ''' mCountryId holds the stored key. mCountry is built from it only on the first read of
   ''' Country.
   ''' </summary>
   Private mCountry As Country 'Country  
   Private mCountryId As Integer 'ID to country 
   <ALTALIO(PropertyType.LinkLocked, "", 100, "Land")>
   Public ReadOnly Property Country As Country
      Get
         ' The IdChanged handler is attached once, when the Country object is created. From
         ' then on, changes to the linked country's ID reach LinkedIdChanged.
         If mCountry Is Nothing Then
            mCountry = New Country(mCountryId)
            AddHandler mCountry.IdChanged, AddressOf LinkedIdChanged
         End If
         Return mCountry
      End Get
   End Property

#End Region

#Region "Implementation"
   Protected Overrides Sub ClearMe()
      ' Assigning Nothing to Integer and Decimal fields gives 0. A Country that was already
      ' created is cleared rather than dropped, so its IdChanged subscription stays in place.
      mManufacturerNo = Nothing
      mName = String.Empty
      mcommission = Nothing
      mCountryId = Nothing
      If Not mCountry Is Nothing Then mCountry.Clear()
   End Sub

   Protected Overrides Sub DeleteMe()
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
      SqlComm.Parameters.AddWithValue("ManufacturerID", mID)
      SqlComm.CommandText = "Delete from Manufacturers where ManufacturerID=@ManufacturerID"
      Try
         SqlComm.ExecuteNonQuery()
      Catch ex As SqlClient.SqlException
         Select Case ex.Number
            ' Error 547 becomes a localized warning naming this manufacturer and the referring
            ' table. Other errors are rethrown, and Finally always closes the connection.
            Case 547 'Foreign key constraint
               Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Case Else
               Throw
         End Select
      Finally
         SqlCon.Close()
      End Try
   End Sub

   Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
      If SqlReader Is Nothing Then
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.CommandText = "Select ManufacturerID, ManufacturerNo, Name, Commission, CountryId from Manufacturers"
         If Filter <> "" Then
            SqlComm.CommandText = SqlComm.CommandText & " where " & Filter
         End If

         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         SqlReader = SqlComm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
      End If
      Dim IdChanged As Boolean
      If SqlReader.Read Then
         If Not mID = SqlReader.GetInt32(0) Then
            mID = SqlReader.GetInt32(0)
            IdChanged = True
         End If
         ' Database nulls map to 0 or an empty string, so these columns may be null, unlike in
         ' ProductLine.
         If SqlReader.IsDBNull(1) Then mManufacturerNo = 0 Else mManufacturerNo = SqlReader.GetInt32(1)
         If SqlReader.IsDBNull(2) Then mName = String.Empty Else mName = SqlReader.GetString(2)
         If SqlReader.IsDBNull(3) Then mcommission = 0 Else mcommission = SqlReader.GetDecimal(3)
         If SqlReader.IsDBNull(4) Then mCountryId = 0 Else mCountryId = SqlReader.GetInt32(4)

         If CloseReader Then SqlReader.Close()


         ' Notifications stay off while the linked Country is moved to the loaded ID and state
         ' is reset. Finally turns them back on even if a step throws, and one OnPropertyChange
         ' with an empty name follows.
         SetRaisePropertyChanged(False)
         Try
            If Not mCountry Is Nothing Then
               ' Only an already created Country is updated; otherwise it is built from
               ' mCountryId on next access. This runs before SetIsChanged(False) and the stable
               ' state. So if it reaches LinkedIdChanged, the modified marks set there are
               ' overwritten.
               mCountry.ID = mCountryId
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.ObjectStable)
            SetIsChanged(False)
            ValidateMe()
            If IdChanged Then OnIdChanged()
         Catch ex As Exception
            Throw
         Finally
            SetRaisePropertyChanged(True)
         End Try
         OnPropertyChange(String.Empty)
         Return True
      Else
         SqlReader.Close()
         Return False
      End If
   End Function

   Protected Overrides Sub InitMe()
      mSqlId = "ManufacturerID"
      mName = String.Empty
   End Sub

   Protected Overrides Sub SaveMe()
      If IsValid Then
         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.Parameters.AddWithValue("ManufacturerNo", mManufacturerNo)
         SqlComm.Parameters.AddWithValue("Name", mName)
         SqlComm.Parameters.AddWithValue("Commission", mcommission)
         SqlComm.Parameters.AddWithValue("CountryId", IsNullIDDB(mCountry, mCountryId))
         If mID = 0 Then
            SqlComm.CommandText = "Insert into Manufacturers (ManufacturerNo, Name, Commission, CountryId) output inserted.ManufacturerID values (@ManufacturerNo, @Name, @Commission, @CountryId)"
            ' New rows get their ManufacturerID from the OUTPUT clause. It becomes mID and is
            ' announced as an ID change and as a change of the ID property.
            ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
            OnIdChanged()
            OnPropertyChange("ID")
         Else
            SqlComm.Parameters.AddWithValue("ManufacturerID", mID)
            SqlComm.CommandText = "Update Manufacturers set ManufacturerNo=@ManufacturerNo, Name=@name, Commission=@Commission, CountryId=@CountryId where ManufacturerID=@ManufacturerID"
            SqlComm.ExecuteNonQuery()
         End If
         SqlCon.Close()
      Else
         'Kaste exception
         Throw New ComponentModel.WarningException("Det er en feil med produsent " & mManufacturerNo)
      End If
      Try
         ' Raised only after a write. Subscriber exceptions are swallowed, so the save still
         ' counts as done.
         RaiseEvent SharedSaved(Me, New SavedEventArgs)
      Catch ex As Exception
      End Try

   End Sub

   Protected Sub ValidateMe()
      mError = String.Empty
      ' Name is the only required field; number, commission and country are not checked. An
      ' empty name gives vbCrLf followed by "Produsentnavn kan ikke være blankt".
      If mName = String.Empty Then mError &= vbCrLf & "Produsentnavn kan ikke være blankt"
      If mError = String.Empty Then
         SetIsValid(True)
      Else
         SetIsValid(False)
      End If
   End Sub
   Private mError As String
#Region "IDataError"
   Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
      Get
         Return mError
      End Get
   End Property

   Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
      Get
         Return String.Empty
      End Get
   End Property
#End Region

   Public Overrides Function ToString() As String
      Return mName
   End Function

   ''' <summary>
   ''' Runs when the linked Country's ID changes. It flags this manufacturer as changed and
   ''' modified, so the new country link is part of the next save, then raises one notification
   ''' with an empty property name.
   ''' </summary>
   Protected Sub LinkedIdChanged(sender As Object, e As IdChangedEventArgs)
      SetIsChanged(True)
      SetObjectState(IObjectBase.ObjectStateEnum.ObjectModified)
      OnPropertyChange(String.Empty)
   End Sub
#End Region

   ''' <summary>
   ''' The event is Shared, so one subscription hears saves of every Manufacturer instance.
   ''' </summary>
   Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)


End Class
