' Keeps one stock location record (a name, an availability-exemption flag and a GLN text) in step
' with the Locations table. A location starts empty through Init, is loaded by ID through FetchMe,
' or is started from a name. Property setters track edits, SaveMe inserts or updates the row, and
' DeleteMe removes it. Name is the only validated field, and CompareTo lets lists of locations be
' sorted by name.
Imports System.Data.SqlClient
Imports System.ComponentModel

<PELLANOR.ALTALIOClass("ID,Name,ExemptAvailability", "Name")>
Public Class Location
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo, IComparable

  Public Sub New()
    Init()
  End Sub

  Public Sub New(ID As Integer)
    ' ID = Nothing is ID = 0 for an Integer; that value, or an ID with no matching row, leaves an
    ' empty record from Init. New(3) filters on "LocationID=3" and closes the reader after the one
    ' row.
    If ID = Nothing OrElse Not FetchMe(Nothing, "LocationID" & "=" & ID, True) Then Init()
  End Sub

  Public Sub New(Name As String)
    Init()
    ' Assigning through the property rather than mName sends the name through the setter's change
    ' tracking and validation.
    Me.Name = Name
  End Sub

  Private mName As String
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.All, "", 150, "Navn")>
  Public Property Name As String
    Get
      Return mName
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mName, value) Then
        ValidateMe()
        OnPropertyChange("Name")
      End If
    End Set
  End Property

  Private mExemptAvailability As Boolean
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.All, "", 150, "Unntas fra disponibel")>
  Public Property ExemptAvailability As Boolean
    Get
      Return mExemptAvailability
    End Get
    Set(ByVal value As Boolean)
      If ChangeProperty(mExemptAvailability, value) Then
        OnPropertyChange("ExemptAvailability")
      End If
    End Set
  End Property

  Private mGln As String
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.All, "", 150, "GLN")>
  Public Property Gln As String
    Get
      Return mGln
    End Get
    Set(ByVal value As String)
      If ChangeProperty(mGln, value) Then
        OnPropertyChange("Gln")
      End If
    End Set
  End Property

  Protected Overrides Sub ClearMe()
    mName = String.Empty
    mExemptAvailability = False
    mGln = String.Empty
  End Sub

  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then
      SqlCon.Open()
    End If
    Dim cmd As SqlCommand = SqlCon.CreateCommand
    cmd.Parameters.AddWithValue("LocationID", mID)
    cmd.CommandText = "Delete from Locations where LocationID=@LocationID"
    Try
      cmd.ExecuteNonQuery()
    Catch ex As SqlException
      ' Error 547 is SQL Server's constraint conflict, such as a row elsewhere still pointing at
      ' this location. It is rethrown as a WarningException with the ID and the table named in the
      ' error text; other SQL errors pass through unchanged.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                      mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Without a reader, opens one over Locations with the optional filter;
  ''' CommandBehavior.CloseConnection closes SqlCon together with the reader. Because the reader is
  ''' ByRef, a caller can keep passing it with CloseReader False to read rows one per call, and
  ''' False comes back once no row is left.
  ''' </summary>
  Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
    If SqlReader Is Nothing Then
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.CommandText = "Select LocationID, Name, ExemptAvailability, Gln from Locations"
      If Filter <> "" Then
        cmd.CommandText &= " where " & Filter
      End If
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End If
    If SqlReader.Read Then
      mID = SqlReader.GetInt32(0)
      mName = SqlReader.GetString(1)
      ' ExemptAvailability and Gln may be NULL in the table and load as False and an empty string.
      ' An empty Gln is then written back as an empty string on the next save.
      If SqlReader.IsDBNull(2) Then
        mExemptAvailability = False
      Else
        mExemptAvailability = SqlReader.GetBoolean(2)
      End If
      If SqlReader.IsDBNull(3) Then
        mGln = String.Empty
      Else
        mGln = SqlReader.GetString(3)
      End If

      If CloseReader Then SqlReader.Close()
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.OK)
      SetIsChanged(False)
      ValidateMe()
      OnIdChanged()
      ' Every field was replaced, so the change notice carries an empty name instead of a single
      ' property.
      OnPropertyChange(String.Empty)
      Return True
    Else
      SqlReader.Close()
      Return False
    End If
  End Function

  Protected Overrides Sub InitMe()
    mSqlId = "LocationID"
    mName = String.Empty
    mGln = String.Empty
  End Sub

  Protected Overrides Sub SaveMe()
    If IsValid Then
      If SqlCon.State = ConnectionState.Closed Then
        SqlCon.Open()
      End If
      Dim cmd As SqlCommand = SqlCon.CreateCommand
      cmd.Parameters.AddWithValue("Name", mName)
      cmd.Parameters.AddWithValue("ExemptAvailability", mExemptAvailability)
      cmd.Parameters.AddWithValue("Gln", mGln)
      ' mID 0 means never saved; the insert's OUTPUT clause hands back the new identity, which
      ' ChangeProperty stores in mID before ID listeners are told.
      If mID = 0 Then
        cmd.CommandText = "Insert into Locations (Name, ExemptAvailability, Gln) output inserted.LocationID values (@Name, @ExemptAvailability, @Gln)"
        ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
        OnIdChanged()
        OnPropertyChange("ID")
      Else
        cmd.Parameters.AddWithValue("LocationID", mID)
        cmd.CommandText = "Update Locations set Name=@name, ExemptAvailability=@ExemptAvailability, Gln=@Gln where LocationID=@LocationID"
        cmd.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      ' Reached when IsValid is false, as ValidateMe leaves it for a blank Name; the message
      ' carries the ID, not mError.
      Throw New WarningException("Det er en feil med lager " & mID)
    End If
  End Sub

  Private mError As String
  ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  ''' <summary>
  ''' Gives no per-column message; the blank-name error is exposed only through Error.
  ''' </summary>
  ReadOnly Property [Item](columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  Protected Sub ValidateMe()
    mError = String.Empty
    If mName = String.Empty Then
      mError = "Navn kan ikke være blankt"
    End If
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Overrides Function ToString() As String
    Return mName
  End Function

  ''' <summary>
  ''' Orders by Name using String.CompareTo, which compares culture-sensitively, so sorting a list
  ''' of locations puts them in name order.
  ''' </summary>
  Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
    Dim Other As Location = obj
    Return mName.CompareTo(Other.mName)
  End Function

End Class
