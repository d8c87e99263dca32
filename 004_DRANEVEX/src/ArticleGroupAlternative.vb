' Stores one named option with a price change for an article group, a MainGroup, in the
' ArticleGroupAlternatives table. The parent is known either as an object given to the constructor
' or only by the ArticleGroupID read from the row, and ArticleGroup loads the object on demand
' from that ID. Rows are loaded singly through the ID constructor or in sequence through fill over
' a shared reader, and they are saved only when valid and tied to a parent that already has its
' own ID.
Imports System.ComponentModel
<PELLANOR.ALTALIOClass("Alternative,PriceChange", "Alternative", "Varegr.alternativ", "Varegr.alternativer")>
Public Class ArticleGroupAlternative
  Inherits PELLANOR.ObjectBase
  Implements IDataErrorInfo
  Implements PELLANOR.IChild
  Private mParent As MainGroup
  Private mParentID As Integer
  Private mAlternative As String
  Private mPriceChange As Decimal
  Private mError As String

  Public Sub New()
    MyBase.Init()
  End Sub

  Public Sub New(ByVal ID As Integer)
    If ID = 0 OrElse Not Fetch("ArticleGroupAlternativeID=" & ID) Then
      MyBase.Init()
    End If
  End Sub
  Public Sub New(ByVal Parent As MainGroup)
    mParent = Parent
    MyBase.Init()
  End Sub
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Alternativ")>
  Public Property Alternative() As String
    Get
      Return mAlternative
    End Get
    Set(ByVal Value As String)
      ' Here ValidateMe runs before the change event, so listeners already see the new validity.
      If ChangeProperty(mAlternative, Value) Then
        ValidateMe()
        OnPropertyChange("Alternative")
      End If
    End Set
  End Property
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "", 100, "Prisendring")>
  Public Property PriceChange() As Decimal
    Get
      Return mPriceChange
    End Get
    Set(ByVal Value As Decimal)
      ' PriceChange has no rule, so any decimal, zero or negative, is accepted without
      ' revalidation.
      If ChangeProperty(mPriceChange, Value) Then
        OnPropertyChange("PriceChange")
      End If
    End Set
  End Property
  <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectReference, "", 100, "Varegruppe")>
  Public ReadOnly Property ArticleGroup() As MainGroup
    Get
      ' Loads the parent from mParentID on first read and keeps it; this also gives SaveMe the
      ' parent object it requires.
      If mParent Is Nothing Then
        mParent = New MainGroup(mParentID)
      End If
      Return mParent
    End Get
  End Property

  Protected Overrides Sub DeleteMe()
    If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
    Dim SqlComm As SqlClient.SqlCommand
    SqlComm = SqlCon.CreateCommand
    SqlComm.Parameters.AddWithValue("ArticleGroupAlternativeID", mID)
    SqlComm.CommandText = "delete from ArticleGroupAlternatives where ArticleGroupAlternativeID=@ArticleGroupAlternativeID"
    Try
      SqlComm.ExecuteNonQuery()
    Catch ex As SqlClient.SqlException
      ' A constraint conflict, error 547, becomes a WarningException naming the option text and
      ' the referencing table.
      If ex.Number = 547 Then
        Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAlternative, PELLANOR.Database.GetTableNameFromError(ex.Message)))
      Else
        Throw
      End If
    Finally
      SqlCon.Close()
    End Try
  End Sub

  Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
    Dim SqlComm As SqlClient.SqlCommand

    If SqlReader Is Nothing Then
      SqlComm = SqlCon.CreateCommand
      SqlComm.CommandText = "Select ArticleGroupAlternativeID, Alternative, PriceChange, ArticleGroupID from ArticleGroupAlternatives"
      If Filter <> "" Then
        SqlComm.CommandText += " where " & Filter
      End If
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
    End If

    If SqlReader.Read Then
      mID = SqlReader.Item(0)
      mAlternative = IsNull(SqlReader.Item(1), String.Empty)
      mPriceChange = IsNull(SqlReader.Item(2), 0)
      mParentID = IsNull(SqlReader.Item(3), 0)
      If CloseReader Then SqlReader.Close()
      SetIsChanged(False)
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.State_Original)
      ValidateMe()
      ' Unlike the other objects, this raises OnIdChanged on every successful read, whether or not
      ' the key changed.
      OnIdChanged()
      OnPropertyChange("")
      ' When the object already holds a parent whose ID differs from the stored ArticleGroupID, it
      ' adopts the parent's ID and is marked changed. For example, a row stored under group 4 but
      ' held by group 7 is saved under group 7.
      If mParent IsNot Nothing Then
        If mParent.ID <> mParentID Then
          mParentID = mParent.ID
          SetIsChanged(True)
          SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.State_Changed)
        End If
      End If
      Return True
    Else
      SqlReader.Close()
      Return False
    End If
  End Function


  Protected Overrides Sub SaveMe()
    Dim SqlComm As SqlClient.SqlCommand
    If IsValid Then
      ' A parent object is required even when mParentID is known, and reading ArticleGroup first
      ' supplies one. A parent with ID 0 has no row of its own yet, so this row cannot reference
      ' it.
      If mParent Is Nothing Then Throw New WarningException("Alternativet er ikke knyttet til noe varegruppe!")
      If mParent.ID = 0 Then Throw New WarningException("Varegruppa har ingen ID")

      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      SqlComm = SqlCon.CreateCommand
      SqlComm.Parameters.AddWithValue("Alternative", mAlternative)
      SqlComm.Parameters.AddWithValue("PriceChange", mPriceChange)
      SqlComm.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mParent, mParentID))

      If mID = 0 Then
        SqlComm.CommandText = "Insert into ArticleGroupAlternatives (Alternative, PriceChange, ArticleGroupID) output inserted.ArticleGroupAlternativeID " & _
               "Values (@Alternative, @PriceChange, @ArticleGroupID)"
        ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
        OnIdChanged()
      Else
        SqlComm.Parameters.AddWithValue("ArticleGroupAlternativeID", mID)
        SqlComm.CommandText = "Update ArticleGroupAlternatives set Alternative=@Alternative, PriceChange=@PriceChange, ArticleGroupID=@ArticleGroupID" & _
               " where ArticleGroupAlternativeID=@ArticleGroupAlternativeID"
        SqlComm.ExecuteNonQuery()
      End If
      SqlCon.Close()
    Else
      Throw New WarningException("Alternativet er ikke gyldig" & vbCrLf & mError)
    End If
  End Sub
  Protected Overrides Sub InitMe()
    mSqlId = "ArticleGroupAlternativeID"
    mAlternative = String.Empty
    ValidateMe()
  End Sub

  Protected Overrides Sub ClearMe()
    mAlternative = String.Empty
    mPriceChange = 0.0
    ValidateMe()
  End Sub

  Protected Sub ValidateMe()
    mError = String.Empty
    ' Both messages can apply, and they are appended with nothing between them.
    If mAlternative = String.Empty Then mError = "Må angi tekst"
    If mParent Is Nothing AndAlso mParentID = 0 Then
      mError += "Hører ikke til noen varegruppe!"
    End If
    If mError = String.Empty Then
      SetIsValid(True)
    Else
      SetIsValid(False)
    End If
  End Sub

  Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
    Get
      Return mError
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
    Get
      Return String.Empty
    End Get
  End Property

  ''' <summary>
  ''' With Reader Nothing it queries all options of Parent's ID and returns the reader through
  ''' ByRef; with an open reader it ignores the filter and reads the next row. CloseReader False
  ''' keeps the reader open for the following siblings. Parent is used only in the filter and is not
  ''' stored.
  ''' </summary>
  Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
    Return FetchMe(Reader, "ArticleGroupID=" & Parent.ID, False)
  End Function
End Class
