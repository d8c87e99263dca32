' Records how many pieces of one cash denomination were counted in a day's takings, stored in SQL
' Server table SelviFenCashCounts under a SelviFen parent. The parent is known either as an
' object, given to the constructor, or as the SelviFenID read by FetchMe. A parent loads its
' lines by calling fill repeatedly with the same reader variable, which FetchMe opens on the first
' call and closes after the last row. SaveMe inserts when mID is 0 and updates otherwise, taking
' the new key from the INSERT's OUTPUT clause.
Option Explicit On
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient

<ALTALIOClassAttribute("Denomination,Count", "Demonination")> _
Public Class SelviFenCashCount
Inherits ObjectBase
Implements IChild

#Region "Declarationer"
   ''' <summary>
   ''' Only the constructor sets mParent and only FetchMe sets mParentID; SaveMe passes both to
   ''' IsNullIDDB to get the SelviFenID it writes.
   ''' </summary>
   Private mParent As SelviFen
   Private mParentID As Integer
   Private mCount As Integer
   Private mDenomination As Decimal
   Private mError As String
#End Region

#Region "Constructors"
  Public Sub New()
    MyBase.Init()
  End Sub

   Public Sub New(ByVal Parent As ObjectBase)
      ' CType throws InvalidCastException when Parent is an ObjectBase that is not a SelviFen.
      mParent = CType(Parent, SelviFen)
      MyBase.Init()
   End Sub
#End Region

#Region "Properties"
   <ALTALIOAttribute(PropertyType.NORMAL, "", 100, "Antall")> _
   Public Property Count() As Integer
      Get
         Return mCount
      End Get
      Set(ByVal value As Integer)
         If ChangeProperty(mCount, value) Then OnPropertyChange("Count")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.NORMAL, "n", 70, "Valør")> _
   Public Property Denomination() As Decimal
      Get
         Return mDenomination
      End Get
      Set(ByVal value As Decimal)
         If ChangeProperty(mDenomination, value) Then OnPropertyChange("Denomination")
      End Set
   End Property
#End Region

#Region "Me methods"
   Protected Overrides Sub ClearMe()
      ' The parent link is left untouched, so a cleared line still belongs to the same takings.
      mCount = 0
      mDenomination = 0
   End Sub
	
   Protected Overrides Sub DeleteMe()
      If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
      Dim cmdDelete As SqlCommand = SqlCon.CreateCommand
      cmdDelete.Parameters.AddWithValue("SelviFenCashCountID", mID)
      cmdDelete.CommandText = "Delete from SelviFenCashCounts where SelviFenCashCountID=@SelviFenCashCountID"
      Try
         cmdDelete.ExecuteNonQuery()
      Catch sqlError As SqlException
         ' Constraint error 547 becomes a WarningException that shows the denomination and the
         ' blocking table; other errors are rethrown.
         If sqlError.Number = 547 Then 'ref
            Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Denomination, Database.GetTableNameFromError(sqlError.Message)))
         Else
            Throw
         End If
      Finally
         SqlCon.Close()
      End Try
   End Sub

   Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
      If SqlReader Is Nothing Then
         Dim cmd As SqlCommand = SqlCon.CreateCommand
         cmd.CommandText = "Select SelviFenCashCountID, SelviFenID, Denomination, [Count] " & _
                           "from SelviFenCashCounts"
         If Filter <> "" Then cmd.CommandText += " where " & Filter
         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
         ' also closes SqlCon.
         SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
      End If

      If SqlReader.Read() Then
         mID = CType(SqlReader(0), Int32)
         mParentID = CType(IsNull(SqlReader(1), 0), Int32)
         ' NULL columns become 0; the ordinals follow the column order of the SELECT.
         mDenomination = CType(IsNull(SqlReader(2), 0), Decimal)
         mCount = CType(IsNull(SqlReader(3), 0), Int32)

         ' fill passes False here, leaving the reader open on the remaining rows for the next
         ' call.
         If CloseReader Then SqlReader.Close()
         SetObjectState(IObjectBase.ObjectStateEnum.fetched)
         SetIsChanged(False)
         OnPropertyChange(String.Empty)
         Return True
      Else
         SqlReader.Close()
         Return False
      End If
   End Function
	
   Protected Overrides Sub InitMe()
      MyBase.mSqlId = "SelviFenCashCountID"
   End Sub

   Protected Overrides Sub SaveMe()
      If IsValid Then
         Dim cmdInsert As SqlCommand = SqlCon.CreateCommand
         cmdInsert.Parameters.AddWithValue("SelviFenID", IsNullIDDB(mParent, mParentID))
         cmdInsert.Parameters.AddWithValue("Denomination", mDenomination)
         cmdInsert.Parameters.AddWithValue("Count", mCount)
			
         If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
         ' A zero ID means the line has never been saved; the OUTPUT clause hands back the
         ' generated key, which ChangeProperty stores before OnIdChanged notifies listeners.
         If mID = 0 Then
            cmdInsert.CommandText = "Insert into SelviFenCashCounts (SelviFenID, Denomination, Count) output inserted.SelviFenCashCountID " & _
                                    "values (@SelviFenID, @Denomination, @Count)"
            ChangeProperty(mID, Convert.ToInt32(cmdInsert.ExecuteScalar()))
            OnIdChanged()
         Else
            cmdInsert.Parameters.AddWithValue("SelviFenCashCountID", mID)
            cmdInsert.CommandText = "Update SelviFenCashCounts set SelviFenID=@SelviFenID, Denomination=@Denomination, [Count]=@Count " & _
                                    "where SelviFenCashCountID=@SelviFenCashCountID"
            cmdInsert.ExecuteNonQuery()
         End If
			
         SqlCon.Close()
      Else
         Throw New ComponentModel.WarningException("Myntantallet er ikke gyldig" & vbCrLf & mError)
      End If
   End Sub

   Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.Fill

      If Parent Is Nothing Then Throw New Exception("Oppgjør ikke angitt")

      ' The filter is built from the parent's ID, for example "SelviFenID=42". The first call
      ' creates the reader and stores it in Reader, later calls read one more row each, and False
      ' marks the end, when the reader has been closed.
      Return FetchMe(Reader, "SelviFenID=" & Parent.ID, False)
   End Function

   Protected Sub ValidateMe()
      mError = String.Empty
      ' A line is valid only when it has a parent object or a nonzero parent ID.
      If mParent Is Nothing AndAlso mParentID = 0 Then mError += "Må tilhøre et oppgjør"

      If mError = String.Empty Then
         SetIsValid(True)
      Else
         SetIsValid(False)
      End If
   End Sub
#End Region


End Class
