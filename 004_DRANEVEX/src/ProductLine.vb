' Data object for one ProductLines row: ID, number and name, built on the ObjectBase hooks. An
' object can start blank, from a database ID, or from a name. Setting ProductLineNo looks for an
' existing line with that number and loads it. If none exists, the number is kept for a new line,
' unless DenyCreate forbids that. Name is the only required field and is checked by ValidateMe
' after edits and fetches. Saving inserts or updates and then raises the shared SharedSaved event.
' Deleting turns a foreign-key refusal into a localized warning.
Option Explicit On
Option Strict On
Imports PELLANOR

<ALTALIOClass("ProductLineNo,Name", "Name", "Produktserie", "Produktserier")>
Public Class ProductLine
   Inherits ObjectBase
   Implements System.ComponentModel.IDataErrorInfo

   Public Sub New()
      Init()
   End Sub
   Public Sub New(ID As Integer)
      ' Init runs only when ID is 0 or no row matches. A found row is loaded straight into the
      ' fields by FetchMe.
      If ID = 0 OrElse Not FetchMe(Nothing, "ProductLineID=" & ID, True) Then Init()

   End Sub
   Public Sub New(Name As String)
      Init()
      ' The name goes through the property, so validation and change notification run.
      Me.Name = Name
   End Sub

#Region "Properties"
   Private mProductLineNo As Integer
   <ALTALIO(PropertyType.Integer, "", 100, "Produktserienr.")>
   Public Property ProductLineNo As Integer
      Get
         Return mProductLineNo
      End Get
      Set(value As Integer)
         ' Setting 12 when a row with ProductLineNo 12 exists loads that whole row. When no
         ' such row exists, 12 is stored on this object. Setting 0 skips the lookup.
         If mProductLineNo <> value Then
            If value = 0 OrElse Not FetchMe(Nothing, "ProductLineNo=" & value, True) Then
               'Feteched ikke noen. Kan opprettes
               If value <> 0 AndAlso DenyCreate Then
                  ' With DenyCreate set, a nonzero number with no matching row is an error
                  ' instead of the start of a new line.
                  Throw New ComponentModel.WarningException(GetClassName() & " ikke funnet")
               End If
               ChangeProperty(mProductLineNo, value)
               OnPropertyChange("ProductLineNo")
            End If
         End If
      End Set
   End Property
   Private mName As String
   <ALTALIO(PropertyType.Text, "", 150, "Produktserienavn")>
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
#End Region

#Region "Implementation"
   Protected Overrides Sub ClearMe()
      mProductLineNo = 0
      mName = String.Empty
   End Sub

   Protected Overrides Sub DeleteMe()
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
      SqlComm.Parameters.AddWithValue("ProductLineID", mID)
      SqlComm.CommandText = "Delete from ProductLines where ProductLineID=@ProductLineID"
      Try
         SqlComm.ExecuteNonQuery()
      Catch ex As SqlClient.SqlException
         ' Error 547 becomes a user warning naming this line and the table that refers to it.
         ' All other SQL errors are rethrown unchanged, and Finally closes the connection in
         ' every case.
         Select Case ex.Number
            Case 547 'Foreign key constraint
               Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, Database.GetTableNameFromError(ex.Message)))
            Case Else
               Throw
         End Select
      Finally
         SqlCon.Close()
      End Try
   End Sub

   ''' <summary>
   ''' With no reader, this queries ProductLines with the optional filter. With a reader passed
   ''' in, it only reads that reader's next row.
   ''' </summary>
   Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
      If SqlReader Is Nothing Then
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.CommandText = "Select ProductLineID, ProductLineNo, Name from ProductLines"
         If Filter <> "" Then
            SqlComm.CommandText = SqlComm.CommandText & " where " & Filter
         End If

         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         SqlReader = SqlComm.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
      End If
      Dim IdChanged As Boolean
      If SqlReader.Read Then
         ' OnIdChanged fires only when the loaded ID differs from the current one, so
         ' refetching the same row does not signal a new identity.
         If Not mID = SqlReader.GetInt32(0) Then
            mID = SqlReader.GetInt32(0)
            IdChanged = True
         End If
         ' GetInt32 and GetString throw on database nulls, so ProductLineNo and Name must be
         ' non-null in every row read here.
         mProductLineNo = SqlReader.GetInt32(1)
         mName = SqlReader.GetString(2)

         If CloseReader Then SqlReader.Close()

         SetObjectState(IObjectBase.ObjectStateEnum.ObjectStable)
         SetIsChanged(False)
         ValidateMe()
         If IdChanged Then OnIdChanged()
         OnPropertyChange(String.Empty)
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
         Dim SqlComm As SqlClient.SqlCommand = SqlCon.CreateCommand
         SqlComm.Parameters.AddWithValue("ProductLineNo", mProductLineNo)
         SqlComm.Parameters.AddWithValue("Name", mName)

         If mID = 0 Then
            SqlComm.CommandText = "Insert into ProductLines (ProductLineNo, Name) output inserted.ProductLineID values (@ProductLineNo, @Name)"
            ' The OUTPUT clause returns the new ProductLineID. It becomes mID and is announced
            ' both as an ID change and as a change of the ID property.
            ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
            OnIdChanged()
            OnPropertyChange("ID")
         Else
            SqlComm.Parameters.AddWithValue("ProductLineID", mID)
            SqlComm.CommandText = "Update ProductLines set ProductLineNo=@ProductLineNo, Name=@name where ProductLineID=@ProductLineID"
            SqlComm.ExecuteNonQuery()
         End If
         SqlCon.Close()
      Else
         'Kaste exception
         Throw New ComponentModel.WarningException("Det er en feil med produktserien " & mProductLineNo)
      End If
      ' SharedSaved is raised only after a write, because an invalid object throws before
      ' reaching it. Subscriber exceptions are swallowed, so a failing handler cannot make a
      ' finished save look failed.
      Try
         RaiseEvent SharedSaved(Me, New SavedEventArgs)
      Catch ex As Exception
      End Try
   End Sub

   Protected Sub ValidateMe()
      mError = String.Empty
      ' Only Name is checked, so ProductLineNo 0 is allowed. The message starts with a line
      ' break: an empty name gives vbCrLf followed by "Produktserienavn kan ikke være blankt".
      If mName = String.Empty Then mError &= vbCrLf & "Produktserienavn kan ikke være blankt"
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

   ''' <summary>
   ''' Returns the name, so lists and combo boxes bound to the object display it.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return mName
   End Function
#End Region

   ''' <summary>
   ''' The event is Shared, so one subscription hears saves of every ProductLine instance. The
   ''' sender is the saved object.
   ''' </summary>
   Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)

End Class
