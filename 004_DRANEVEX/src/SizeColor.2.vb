' Loads, saves and deletes one SizeColors row that ties an article to a size, a color or both, and
' exposes its stock figures and validation messages for data binding. Rows arrive through FetchMe,
' either by ID from the constructor or one at a time from a parent's open reader through fill.
' SaveMe inserts or updates the row and then stamps the resulting ID onto any loaded EAN entries.
' The linked Size, Color and EanNos objects are created lazily, and their change events feed back
' into this object's changed state and into ValidateMe. ValidateMe gathers messages in mRules, and
' CheckRules turns them into Error and the valid flag that SaveMe checks.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel

<ALTALIOClass("Color,Size,EanNoString,AvailableStock", , "Farge/Størrelse", "Farger/Størrelser")>
Public Class SizeColor
	Inherits ObjectBase
	Implements IDataErrorInfo
	Implements IChild

#Region "Declarations"
	Private mMinimumStock As Decimal
	Private mMaximumStock As Decimal
	Private mDiscontinued As Boolean
	Private mSupplierArtNo, mSizeInfo As String
	''' <summary>
	''' Stays Nothing until EanNos is first read; several methods test for Nothing and skip all EAN
	''' work when the list was never loaded.
	''' </summary>
	Private mEanNos As SmartList(Of EanNo)
	Private mStock As Decimal
	Private mAvailableStock As Decimal
	Private mPurchaseOrderCount As Decimal
	Private mOrderCount As Decimal
	''' <summary>
	''' FetchMe sets this to False so the next stock getter re-queries. ClearMe and RefreshStock set
	''' it to True so no further query runs until the next fetch.
	''' </summary>
	Private mStockFetched As Boolean
	Private mName As String
	''' <summary>
	''' The ID fields hold the keys read from the row, and the matching object fields are built from
	''' them on first access. FetchMe pushes new IDs into any objects that were already built.
	''' </summary>
	Private mArticleID As Integer
	Private mArticle As Article
	Private mSizeID As Integer
	Private mSize As Size
	Private mColorID As Integer
	Private mColor As ALTALIOColor
	Private mError As String
	''' <summary>
	''' Maps a rule key to its message. The keys used are "SizeColor", "Article", "EanNos" and
	''' "EanNoString", and the Item indexer reads them back.
	''' </summary>
	Private mRules As New Dictionary(Of String, String)
#End Region

#Region "Constructors"
	Public Sub New()
		Init()
	End Sub

	''' <summary>
	''' If no row matches the ID, FetchMe returns False and the object is initialised as a new,
	''' empty one instead.
	''' </summary>
	Public Sub New(ID As Integer)
		Dim rd As SqlDataReader = Nothing
		If Not FetchMe(rd, "SizeColorID=" & ID, True) Then
			Init()
		End If
	End Sub

	Public Sub New(Parent As Article)
		mArticle = Parent
		Init()
	End Sub
#End Region

#Region "Properties"
	<ALTALIOAttribute(PropertyType.List, "", 100, "Eannr", False, True, True)>
	Public ReadOnly Property EanNos As SmartList(Of EanNo)
		Get
			' The list is filled once, for this article and this row's ID. The handlers let list
			' edits mark this object changed and trigger revalidation, and edits at index 0
			' refresh EanNoString.
			If mEanNos Is Nothing Then
				mEanNos = New SmartList(Of EanNo)(mArticle, False)
				mEanNos.Fill("ArticleID=" & ISNullID(mArticle, mArticleID) & " and SizeColorID=" & mID)
				AddHandler CType(mEanNos, ALTALIO.BindingList(Of EanNo)).ListChanged, AddressOf EanNos_ListChanged
				AddHandler mEanNos.IsChangedChanged, AddressOf ListIsChanged
				AddHandler mEanNos.IsValidChanged, AddressOf ListIsValidChanged
			End If
			Return mEanNos
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Første EanNr")>
	Public Property EanNoString As String
		Get
			' Only the first EAN entry is shown here; further entries are reachable only through
			' EanNos.
			If EanNos.Count > 0 Then
				Return EanNos(0).lu
			Else
				Return String.Empty
			End If
		End Get
		Set(value As String)
			' When a first entry exists, a blank value removes it and any other value overwrites
			' it. When the list is empty, only a non-blank value adds a new entry.
			If EanNos.Count > 0 Then
				If String.IsNullOrEmpty(value.Trim()) Then
					EanNos.RemoveAt(0)
				Else
					EanNos(0).lu = value
				End If
			Else
				If value IsNot Nothing AndAlso value.Trim() <> String.Empty Then
					CType(EanNos, ALTALIO.BindingList(Of EanNo)).AddNew().lu = value
				End If
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Link, "", 100, "Str")>
	Public ReadOnly Property Size As Size
		Get
			' The IdChanged handler means that picking a different size marks this row changed and
			' revalidates it.
			If mSize Is Nothing Then
				mSize = New Size(mSizeID)
				AddHandler mSize.IdChanged, AddressOf LinkedIdChanged
			End If
			Return mSize
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Link, "", 100, "Vare", True)>
	Public ReadOnly Property Article As Article
		Get
			' Unlike Size and Color, no IdChanged handler is attached here.
			If mArticle Is Nothing Then
				mArticle = New Article(mArticleID)
			End If
			Return mArticle
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Link, "", 100, "Farge")>
	Public ReadOnly Property Color As ALTALIOColor
		Get
			If mColor Is Nothing Then
				mColor = New ALTALIOColor(mColorID)
				AddHandler mColor.IdChanged, AddressOf LinkedIdChanged
			End If
			Return mColor
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "n0", 50, "Saldo")>
	Public ReadOnly Property Stock As Decimal
		Get
			' Stock is fetched lazily. The article is then loaded from its ID if needed, because
			' the figure is reported only when that article has stock control; otherwise Nothing
			' is returned, which is 0 for a Decimal.
			If Not mStockFetched Then
				RefreshStock()
			End If
			If mArticle Is Nothing AndAlso mArticleID > 0 Then mArticle = New Article(mArticleID)
			If mArticle IsNot Nothing AndAlso mArticle.StockControl Then
				Return mStock
			Else
				Return Nothing
			End If
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "n0", 50, "I best.")>
	Public ReadOnly Property PurchaseOrderCount As Decimal
		Get
			If Not mStockFetched Then
				RefreshStock()
			End If
			Return mPurchaseOrderCount
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "n0", 50, "I ordre")>
	Public ReadOnly Property OrderCount As Decimal
		Get
			If Not mStockFetched Then
				RefreshStock()
			End If
			Return mOrderCount
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "n0", 80, "Disponibelt")>
	Public ReadOnly Property AvailableStock As Decimal
		Get
			If Not mStockFetched Then
				RefreshStock()
			End If
			' Uses the same article check as Stock, so the value is 0 for articles without stock
			' control.
			If mArticle Is Nothing AndAlso mArticleID > 0 Then mArticle = New Article(mArticleID)
			If mArticle IsNot Nothing AndAlso mArticle.StockControl Then
				Return mAvailableStock
			Else
				Return Nothing
			End If
		End Get
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Str.Info")>
	Public Property SizeInfo As String
		Get
			Return mSizeInfo
		End Get
		Set(value As String)
			' OnPropertyChange is raised only when ChangeProperty reports that the value actually
			' changed; the same pattern is used by the setters below.
			If ChangeProperty(mSizeInfo, value) Then
				OnPropertyChange("SizeInfo")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Lev. varenr")>
	Public Property SupplierArtNo As String
		Get
			Return mSupplierArtNo
		End Get
		Set(value As String)
			If ChangeProperty(mSupplierArtNo, value) Then
				OnPropertyChange("SupplierArtNo")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Utgått")>
	Public Property Discontinued As Boolean
		Get
			Return mDiscontinued
		End Get
		Set(value As Boolean)
			If ChangeProperty(mDiscontinued, value) Then
				OnPropertyChange("Discontinued")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Minimum lager")>
	Public Property MinimumStock As Decimal
		Get
			Return mMinimumStock
		End Get
		Set(value As Decimal)
			If ChangeProperty(mMinimumStock, value) Then
				OnPropertyChange("MinimumStock")
			End If
		End Set
	End Property

	<ALTALIOAttribute(PropertyType.Text, "", 100, "Maksimum lager")>
	Public Property MaximumStock As Decimal
		Get
			Return mMaximumStock
		End Get
		Set(value As Decimal)
			If ChangeProperty(mMaximumStock, value) Then
				OnPropertyChange("MaximumStock")
			End If
		End Set
	End Property
#End Region

#Region "Subs & Functions"
	''' <summary>
	''' Sends one query with six scalar subqueries on this row's ID. Column 0 sums purchase-order
	''' lines of line type 2, and column 1 sums order lines for the listed order types. Column 2
	''' sums ToRecieveAverage on purchase orders that are not fully received. Column 3 sums order
	''' lines that affect availability, excluding exempt locations. Columns 4 and 5 repeat the
	''' line-type-2 and order-line sums restricted to exempt locations.
	''' </summary>
	Protected Sub RefreshStock()
		If mID > 0 Then
			Dim sqlCmd As SqlCommand = SqlCon.CreateCommand
			sqlCmd.Parameters.AddWithValue("SizeColorId", mID)
			sqlCmd.CommandText = "Select (select sum([count]) from purchaseorderlines where SizeColorId=@SizeColorId and linetype=2), (select sum([count]) from orderlines inner join orders on orderlines.orderid=orders.orderid where SizeColorId=@SizeColorId and (OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0)) and (LineType=0 or LineType=3)), (select sum([ToRecieveAverage]) from purchaseorderlines inner join purchaseorders on purchaseorders.purchaseorderid=purchaseorderlines.purchaseorderid where ordertype=0 and AllRecieved=0 and SizeColorId=@SizeColorId and linetype<>2),(select sum([count]) from orderlines inner join orders on orderlines.orderid=orders.orderid left join OrderTemplates on Orders.OrderTemplateID=OrderTemplates.OrderTemplateID left join locations on orderlines.locationid=locations.locationid where (locations.ExemptAvailability is null or locations.ExemptAvailability=0) and (OrderType=0 or (OrderType=2 and isnull(invoiceno,0)=0 and (AffectsAvailability=1 or AffectsAvailability is null))) and (LineType=0 or Linetype=3) and SizeColorId=@SizeColorId), (select sum([count]) from purchaseorderlines left join locations on purchaseorderlines.locationid=locations.locationid where locations.ExemptAvailability=1 and SizeColorId=@SizeColorId and linetype=2), (select sum([count]) from orderlines inner join orders on orderlines.orderid=orders.orderid left join locations on orderlines.locationid=locations.locationid where locations.ExemptAvailability=1 and SizeColorId=@SizeColorId and (OrderType=1 or OrderType=3 or (OrderType=2 and InvoiceNo>0)) and (LineType=0 or LineType=3))"
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim mySqlReader As SqlDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
			' A sum over no rows returns NULL, and IsNull maps that to 0. For example, with column
			' 0 = 100 and column 1 = 30, Stock is 70; with column 3 = 10, column 4 = 5 and column
			' 5 = 2, AvailableStock is 70 - 10 - 5 + 2 = 57.
			If mySqlReader.Read Then
				'Utg fra faktiske produkter i reservert varebeholdning
				mStock = CDec(IsNull(mySqlReader(0), 0) - IsNull(mySqlReader(1), 0))
				'Trekker fra plukkede produkter ut fra varebeholdning, som fortsatt befinner seg på lager
				mAvailableStock = CDec(mStock - IsNull(mySqlReader(3), 0) - IsNull(mySqlReader(4), 0) + IsNull(mySqlReader(5), 0))
				mPurchaseOrderCount = CDec(IsNull(mySqlReader(2), 0))
				' OrderCount is the same column 3 amount that is subtracted from AvailableStock.
				mOrderCount = CDec(IsNull(mySqlReader(3), 0))
			End If
			mySqlReader.Close()
			SqlCon.Close()
		Else
			' A row not yet saved (mID 0) reports every figure as 0 without querying.
			mStock = Nothing
			mPurchaseOrderCount = Nothing
			mAvailableStock = Nothing
			mOrderCount = Nothing
		End If
		mStockFetched = True
	End Sub

	''' <summary>
	''' Only changes at index 0 matter, because EanNoString reflects the first entry. The check
	''' repeats the EanNoString rule from ValidateMe and then republishes the errors.
	''' </summary>
	Protected Sub EanNos_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
		If e.NewIndex = 0 Then
			OnPropertyChange("EanNoString")
			If mEanNos IsNot Nothing AndAlso mEanNos.Count > 0 Then
				If mEanNos(0).IsValid Then
					mRules.Remove("EanNoString")
				Else
					mRules.Item("EanNoString") = mEanNos(0).Error
				End If
			Else
				mRules.Remove("EanNoString")
			End If
			CheckRules()
		End If
	End Sub

	''' <summary>
	''' Only a change to the changed state is passed up; the list returning to unchanged does not
	''' reset this object.
	''' </summary>
	Protected Sub ListIsChanged(sender As Object, e As IsChangedChangedEventArgs)
		If e.NewState Then
			SetIsChanged(True)
			SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
		End If
	End Sub

	Protected Sub ListIsValidChanged(sender As Object, e As IsValidChangedEventArgs)
		ValidateMe()
	End Sub

	''' <summary>
	''' Raised when Size or Color gets a new ID. The SizeColor rule depends on those IDs, and the
	''' empty property name signals that every bound property may have changed.
	''' </summary>
	Protected Sub LinkedIdChanged(ByVal sender As System.Object, ByVal e As PELLANOR.IdChangedEventArgs)
		SetIsChanged(True)
		SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
		ValidateMe()
		OnPropertyChange(String.Empty)
	End Sub

	''' <summary>
	''' Linked objects are cleared in place rather than replaced, so their event handlers stay
	''' attached. The stock flag is set so that a cleared object reports zeros without querying.
	''' </summary>
	Protected Overrides Sub ClearMe()
		mSizeID = 0
		mColorID = 0
		mStockFetched = True
		mStock = Nothing
		mSupplierArtNo = String.Empty
		mAvailableStock = Nothing
		mSizeInfo = String.Empty
		mDiscontinued = False
		mOrderCount = Nothing
		mMaximumStock = Nothing
		mMinimumStock = Nothing
		mPurchaseOrderCount = Nothing
		mSizeInfo = String.Empty
		If mSize IsNot Nothing Then mSize.Clear()
		If mColor IsNot Nothing Then mColor.Clear()
		If mEanNos IsNot Nothing Then mEanNos.Clear()
		ValidateMe()
	End Sub

	''' <summary>
	''' EAN rows are deleted first because they reference this row by SizeColorID. The SizeColors
	''' delete is then committed through sqlMan.
	''' </summary>
	Protected Overrides Sub DeleteMe()
		Try
			Using sqlMan As New SqlManager(True)
				EanNos.DeleteAllOrNoneFromDb()
				Using sqlCmd = sqlMan.CreateCommand("delete from SizeColors where SizeColorID=@SizeColorID")
					sqlCmd.Parameters.AddWithValue("SizeColorID", mID)
					sqlCmd.ExecuteNonQuery()
					sqlMan.Commit()
				End Using
			End Using
		Catch ex As SqlException
			' Error 547 is rethrown as a warning built from the foreign-key resource text, this ID
			' and the table name taken from the message. Any other SqlException is rethrown
			' unchanged.
			If ex.Number = 547 Then
				Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
			End If
			Throw
		End Try
	End Sub

	''' <summary>
	''' Has two modes. With no reader, it builds and runs its own query from Filter. With a reader,
	''' it consumes only the next row, which is how fill loads children from a shared reader.
	''' </summary>
	Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
		If SqlReader Is Nothing Then
			Dim cmd As SqlCommand = SqlCon.CreateCommand
			cmd.CommandText = "Select SizeColors.SizeColorID, SizeColors.ArticleID, SizeColors.SizeID, SizeColors.ColorID, SizeColors.SizeInfo, SizeColors.SupplierArtNo, SizeColors.Discontinued, SizeColors.MinimumStock, SizeColors.MaximumStock from SizeColors left join Sizes on Sizes.SizeId=SizeColors.SizeId left join Colors on Colors.ColorId=SizeColors.ColorId"
			If Filter <> "" Then
				cmd.CommandText &= " where " & Filter
			End If
			' A filter that already contains "order by" suppresses the default color-then-size
			' ordering.
			If Not cmd.CommandText.ToLower.Contains("order by") Then
				cmd.CommandText &= " Order by Colors.Code, Colors.Name, Sizes.Code, Sizes.Name"
			End If
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		End If
		If SqlReader.Read Then
			mID = SqlReader.GetInt32(0)
			mArticleID = SqlReader.GetInt32(1)
			' NULL size or color keys become 0, the same value a new object starts with.
			If SqlReader.IsDBNull(2) Then
				mSizeID = Nothing
			Else
				mSizeID = SqlReader.GetInt32(2)
			End If
			If SqlReader.IsDBNull(3) Then
				mColorID = Nothing
			Else
				mColorID = SqlReader.GetInt32(3)
			End If
			mSizeInfo = If(SqlReader.IsDBNull(4), String.Empty, SqlReader.GetString(4))
			If SqlReader.IsDBNull(5) Then
				mSupplierArtNo = String.Empty
			Else
				mSupplierArtNo = SqlReader.GetString(5)
			End If
			If SqlReader.IsDBNull(6) Then
				mDiscontinued = False
			Else
				mDiscontinued = SqlReader.GetBoolean(6)
			End If
			mMinimumStock = SqlReader.GetDecimal(7)
			mMaximumStock = SqlReader.GetDecimal(8)
			' With CloseReader False, the shared reader stays open so the parent can read the next
			' child.
			If CloseReader Then SqlReader.Close()
			mStockFetched = False
			' The fetched state is marked unchanged before the linked objects are synced, so only
			' the article mismatch below can make it changed again.
			SetIsChanged(False)
			SetObjectState(IObjectBase.ObjectStateEnum.Untouched)
			If mColor IsNot Nothing Then mColor.ID = mColorID
			If mSize IsNot Nothing Then mSize.ID = mSizeID
			If mEanNos IsNot Nothing Then
				mEanNos.Fill("ArticleID=" & mArticleID & " and SizeColorID=" & mID)
			End If
			' If an already attached parent article carries a different ID, it is retargeted to
			' the stored one and the row counts as changed.
			If mArticle IsNot Nothing AndAlso mArticle.ID <> mArticleID Then
				mArticle.ID = mArticleID
				SetIsChanged(True)
				SetObjectState(IObjectBase.ObjectStateEnum.IsChanged)
			End If
			ValidateMe()
			OnIdChanged()
			OnPropertyChange(String.Empty)
			Return True
		Else
			' When no row is found, the reader is closed even if CloseReader is False, and the
			' constructor falls back to Init.
			SqlReader.Close()
			Return False
		End If
	End Function

	Protected Overrides Sub InitMe()
		mSqlId = "SizeColorID"
		mSizeInfo = String.Empty
		mSupplierArtNo = String.Empty
		' The rules run once so that a new object carries its validation state before any edit.
		ValidateMe()
	End Sub

	Protected Overrides Sub SaveMe()
		If IsValid Then
			' The row cannot be saved until its owning article has an ID, whether that comes from
			' the attached object or from mArticleID.
			If ISNullID(mArticle, mArticleID) = 0 Then
				Throw New ComponentModel.WarningException("Varen som eier Størrelse/Farge kombinasjon har ingen ID")
			End If
			If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
			Dim cmd As SqlCommand = SqlCon.CreateCommand
			cmd.Parameters.AddWithValue("ArticleID", ISNullID(mArticle, mArticleID))
			cmd.Parameters.AddWithValue("SizeID", IsNullIDDB(mSize, mSizeID))
			cmd.Parameters.AddWithValue("ColorID", IsNullIDDB(mColor, mColorID))
			cmd.Parameters.AddWithValue("SizeInfo", mSizeInfo)
			cmd.Parameters.AddWithValue("SupplierArtNo", mSupplierArtNo)
			cmd.Parameters.AddWithValue("Discontinued", mDiscontinued)
			cmd.Parameters.AddWithValue("MinimumStock", mMinimumStock)
			cmd.Parameters.AddWithValue("MaximumStock", mMaximumStock)
			If mID = 0 Then
				' The OUTPUT clause returns the new key in the same statement; OnIdChanged is
				' raised only on insert, because an update keeps the ID.
				cmd.CommandText = "Insert into SizeColors (ArticleID, SizeID, ColorID, SizeInfo, SupplierArtNo, Discontinued, MinimumStock, MaximumStock) output inserted.SizeColorID Values (@ArticleID, @SizeID, @ColorID, @SizeInfo, @SupplierArtNo, @Discontinued, @MinimumStock, @MaximumStock)"
				ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar()))
				OnIdChanged()
			Else
				cmd.Parameters.AddWithValue("SizeColorID", mID)
				cmd.CommandText = "Update SizeColors set ArticleID=@ArticleID, SizeID=@SizeID, ColorID=@ColorID, SizeInfo=@SizeInfo, SupplierArtNo=@SupplierArtNo, Discontinued=@Discontinued, MinimumStock=@MinimumStock, MaximumStock=@MaximumStock where SizeColorID=@SizeColorID"
				cmd.ExecuteNonQuery()
			End If
			SqlCon.Close()
		Else
			Throw New ComponentModel.WarningException("Størrelse/Farge kombinasjon er ikke gyldig" & vbNewLine & mError)
		End If
		' After saving, each loaded EAN entry receives this row's ID, which matters after an
		' insert, and the list then accepts its changes.
		If mEanNos IsNot Nothing Then
			For Each eanNoItem As EanNo In mEanNos
				eanNoItem.SizeColorID = ID
			Next
			mEanNos.AcceptChanges()
		End If
	End Sub

	Private Sub ValidateMe()
		' A row needs at least a size or a color; either one alone satisfies the rule.
		If ISNullID(mSize, mSizeID) = 0 AndAlso ISNullID(mColor, mColorID) = 0 Then
			mRules.Item("SizeColor") = "Både farge og størrelse kan ikke være blank"
		Else
			mRules.Remove("SizeColor")
		End If
		If mArticle Is Nothing AndAlso mArticleID = 0 Then
			mRules.Item("Article") = "Er ikke koblet til er vare!"
		Else
			mRules.Remove("Article")
		End If
		' An unloaded EAN list counts as valid.
		If mEanNos Is Nothing OrElse mEanNos.IsValid Then
			mRules.Remove("EanNos")
		Else
			mRules.Item("EanNos") = "Eannr listen har en feil"
		End If
		If mEanNos IsNot Nothing AndAlso mEanNos.Count > 0 Then
			If mEanNos(0).IsValid Then
				mRules.Remove("EanNoString")
			Else
				mRules.Item("EanNoString") = mEanNos(0).Error
			End If
		Else
			mRules.Remove("EanNoString")
		End If
		CheckRules()
	End Sub

	''' <summary>
	''' Messages are joined with line breaks, for example two rules give two lines in Error. The
	''' Error change is raised only when the text differs, while the valid flag is set on every
	''' call.
	''' </summary>
	Private Sub CheckRules()
		If mRules.Count > 0 Then
			Dim strArray(mRules.Count) As String
			mRules.Values.CopyTo(strArray, 0)
			Dim strError As String = Join(strArray, vbNewLine)
			If mError <> strError Then
				mError = strError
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
#End Region

#Region "IDataErrorInfo"
	ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
		Get
			Return mError
		End Get
	End Property

	''' <summary>
	''' Returns the stored message for a rule key and an empty string for any name with no rule.
	''' </summary>
	Default ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
		Get
			If mRules.ContainsKey(columnName) Then
				Return mRules.Item(columnName)
			Else
				Return String.Empty
			End If
		End Get
	End Property
#End Region

	''' <summary>
	''' The ArticleID filter is used only when Reader is Nothing; otherwise the next row is read
	''' from the parent's reader, which is left open.
	''' </summary>
	Public Function fill(ByRef Reader As SqlClient.SqlDataReader, Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
		Return FetchMe(Reader, "ArticleID=" & Parent.ID, False)
	End Function

	Public Overrides Function ToString() As String
		' Returns the color name followed by the size name when a color is set, either as an
		' object with an ID or as a stored ID; otherwise only the size name.
		If mColor IsNot Nothing AndAlso mColor.ID > 0 OrElse mColorID > 0 Then
			Return Color.Name & " " & Size.Name
		Else
			Return Size.Name
		End If
	End Function

End Class
