' Holds one customer discount rule stored as a row in the CustomerDiscounts table, and loads,
' inserts, updates and deletes that row through SqlCon and the ObjectBase persistence hooks. Each
' foreign key is kept twice: as a raw ID read from the row, and as a related object created only
' when its property is first read. SaveMe hands both forms to IsNullIDDB. Related objects report
' ID changes back through ChildrenIdChanged, which marks the discount as changed. HasDiscount
' tests whether the rule applies to a given article and quantity, and saves and deletes are
' announced to class-wide listeners through shared events.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClass("CustomerGroup,Customer.CustomerNo,Customer.Name,ArticleGroup,Article.ArticleNo,Article.Name,Discount,PriceType,PriceAdjustment,ValidUntil")>
Public Class CustomerDiscount
    Inherits ObjectBase
    Implements IDataErrorInfo
    ''' <summary>
    ''' These events are Shared and Shadows, so they belong to the class rather than an instance and
    ''' hide base-class events of the same names; a handler subscribed here hears about every
    ''' CustomerDiscount saved or deleted, with the instance as sender.
    ''' </summary>
    Public Shared Shadows Event SharedDelete As EventHandler(Of DeletedEventArgs)
    Public Shared Shadows Event SharedSaved As EventHandler(Of SavedEventArgs)

#Region "Properties"
    ''' <summary>
    ''' Nothing means the rule has no expiry; see HasDiscount.
    ''' </summary>
    Private mValidUntil As Date?
    Private mCustomerGroup As CustomerGroup
    ''' <summary>
    ''' The ID fields hold foreign keys as read from the row, where 0 means no restriction; the
    ''' matching object fields stay Nothing until their property is first read.
    ''' </summary>
    Private mCustomerGroupID As Integer
    Private mCustomer As Customer
    Private mCustomerID As Integer
    Private mArticleGroup As MainGroup
    Private mArticleGroupID As Integer
    Private mArticleGroup2 As ArticleGroup2
    Private mArticleGroup2ID As Integer
    Private mArticle As Article
    Private mArticleID As Integer
    Private mDiscount As Decimal
    Private mError As String
    Private mPriceType As CustDiscPriceType
    Private mPriceAdjustment As Decimal
    Private mManufacturerId As Integer
    Private mManufacturer As Manufacturer
    ''' <summary>
    ''' Minimum quantity the rule needs; HasDiscount compares it with the absolute ordered quantity.
    ''' </summary>
    Private mCount As Decimal

    <ALTALIOAttribute(PropertyType.Related, "", 100, "Kunde")>
    Public ReadOnly Property Customer() As Customer
        Get
            ' Created lazily from the stored ID, and its IdChanged is subscribed so that
            ' re-pointing the customer marks this discount changed; the other related properties
            ' follow the same pattern.
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                mCustomer.SetDenyCreate(True)
                AddHandler mCustomer.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCustomer
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Related, "", 100, "Kundegruppe")>
    Public ReadOnly Property CustomerGroup() As CustomerGroup
        Get
            If mCustomerGroup Is Nothing Then
                mCustomerGroup = New CustomerGroup(mCustomerGroupID)
                mCustomerGroup.SetDenyCreate(True)
                AddHandler mCustomerGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCustomerGroup
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Related, "", 100, "Varegruppe")>
    Public ReadOnly Property ArticleGroup() As MainGroup
        Get
            If mArticleGroup Is Nothing Then
                mArticleGroup = New MainGroup(mArticleGroupID)
                mArticleGroup.SetDenyCreate(True)
                AddHandler mArticleGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticleGroup
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Related, "", 100, "Varegruppe2")>
    Public ReadOnly Property ArticleGroup2() As ArticleGroup2
        Get
            If mArticleGroup2 Is Nothing Then
                mArticleGroup2 = New ArticleGroup2(mArticleGroup2ID)
                mArticleGroup2.SetDenyCreate(True)
                AddHandler mArticleGroup2.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticleGroup2
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Related, "", 100, "Vare")>
    Public ReadOnly Property Article() As Article
        Get
            If mArticle Is Nothing Then
                mArticle = New Article(mArticleID)
                mArticle.SetDenyCreate(True)
                AddHandler mArticle.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mArticle
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Value, "", 100, "Rabatt%")>
    Public Property Discount() As Decimal
        Get
            Return mDiscount
        End Get
        Set(ByVal value As Decimal)
            ' Change notification is raised only when ChangeProperty reports that the value was
            ' changed.
            If ChangeProperty(Of Decimal)(mDiscount, value) Then
                OnPropertyChange("Discount")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Value, "", 100, "Pristype")>
    Public Property PriceType() As CustDiscPriceType
        Get
            Return mPriceType
        End Get
        Set(ByVal value As CustDiscPriceType)
            If ChangeProperty(Of CustDiscPriceType)(mPriceType, value) Then
                OnPropertyChange("PriceType")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.Value, "", 100, "Prisjustering%")>
    Public Property PriceAdjustment() As Decimal
        Get
            Return mPriceAdjustment
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(Of Decimal)(mPriceAdjustment, value) Then
                OnPropertyChange("PriceAdjustment")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Value, "g", 100, "Gyldig til")>
    Public Property ValidUntil() As Date?
        Get
            Return mValidUntil
        End Get
        Set(ByVal value As Date?)
            If ChangeProperty(Of Date?)(mValidUntil, value) Then
                OnPropertyChange("ValidUntil")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Related, "", 100, "Produsent")>
    Public ReadOnly Property Manufacturer() As Manufacturer
        Get
            If mManufacturer Is Nothing Then
                mManufacturer = New Manufacturer(mManufacturerId)
                mManufacturer.SetDenyCreate(True)
                AddHandler mManufacturer.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mManufacturer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Value, "", 100, "Antall")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(Of Decimal)(mCount, value) Then
                OnPropertyChange("Count")
            End If
        End Set
    End Property
#End Region

#Region "Construct/Initialize"
    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' An ID of 0 skips the query entirely; both that case and a missing row fall back to Init,
        ' leaving a blank object.
        If ID = 0 OrElse Not FetchMe(Nothing, "CustomerDiscountID=" & ID, True) Then
            MyBase.Init()
        End If
    End Sub
#End Region

#Region "Persistence"

#Region "DeleteMe"
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim cmd As SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("CustomerDiscountID", mID)
        cmd.CommandText = "delete from CustomerDiscounts where CustomerDiscountID=@CustomerDiscountID"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict, here another table still referencing
            ' this row; it is turned into a WarningException naming the customer number and the
            ' referencing table taken from the error text. Reading Customer creates the related
            ' object if it was not loaded yet.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Customer.CustomerNo, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection is closed whether or not the delete succeeded.
            SqlCon.Close()
        End Try

        ' Handler exceptions are swallowed so a throwing subscriber cannot make a completed delete
        ' look failed.
        Try
            RaiseEvent SharedDelete(Me, New DeletedEventArgs())
        Catch
        End Try
    End Sub
#End Region

#Region "FetchMe"
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in, a one-off query is built; a caller walking many rows passes
        ' its own open reader with CloseReader False, and each call consumes one row.
        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select CustomerDiscountID, CustomerID, Discount, CustomerGroupID, ArticleGroupID, ArticleID, PriceType, PriceAdjustment, ValidUntil, ManufacturerId, Count, ArticleGroup2ID from CustomerDiscounts"
            ' Filter is inserted verbatim as SQL after WHERE; an empty filter selects every row,
            ' of which only the first is read here.
            If Filter <> "" Then cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Columns are read by ordinal, so their order must match the SELECT list above; IsNull
            ' substitutes 0 for database nulls.
            mID = SqlReader(0)
            mCustomerID = IsNull(SqlReader(1), 0)
            mDiscount = IsNull(SqlReader(2), 0)
            mCustomerGroupID = IsNull(SqlReader(3), 0)
            mArticleGroupID = IsNull(SqlReader(4), 0)
            mArticleID = IsNull(SqlReader(5), 0)
            ' PriceType is stored as an integer and converted to the enum.
            mPriceType = CInt(IsNull(SqlReader(6), 0))
            mPriceAdjustment = IsNull(SqlReader(7), 0)
            ' A NULL column becomes Nothing, meaning no expiry.
            mValidUntil = CType(IsNull(SqlReader(8), Nothing), Date?)
            mManufacturerId = IsNull(SqlReader(9), 0)
            mCount = IsNull(SqlReader(10), 0)
            mArticleGroup2ID = IsNull(SqlReader(11), 0)
            If CloseReader Then SqlReader.Close()
            ' Related objects that were already loaded are re-pointed at the fetched IDs; this
            ' happens before the state reset below, so any change flagged through
            ' ChildrenIdChanged during the sync is cleared again.
            If Not mCustomer Is Nothing Then mCustomer.ID = mCustomerID
            If Not mCustomerGroup Is Nothing Then mCustomerGroup.ID = mCustomerGroupID
            If Not mArticleGroup Is Nothing Then mArticleGroup.ID = mArticleGroupID
            If Not mArticleGroup2 Is Nothing Then mArticleGroup2.ID = mArticleGroup2ID
            If Not mArticle Is Nothing Then mArticle.ID = mArticleID
            If Not mManufacturer Is Nothing Then mManufacturer.ID = mManufacturerId
            ' A freshly fetched object counts as unchanged; listeners are then told the ID changed
            ' and, through the empty property name, that every property may have changed.
            SetObjectState(IObjectBase.ObjectStateEnum.unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row: the reader is closed, and with CloseConnection the connection too, and False
            ' makes the constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function
#End Region

#Region "InitMe"
    Protected Overrides Sub InitMe()
        ' Names the key column for the base class.
        mSqlId = "CustomerDiscountID"
        ValidateMe()
    End Sub
#End Region

#Region "ClearMe"
    Protected Overrides Sub ClearMe()
        mCustomerID = 0
        mCustomerGroupID = 0
        mPriceType = CustDiscPriceType.DiscountOnly
        mPriceAdjustment = 0
        mArticleGroupID = 0
        mArticleID = 0
        mCount = 0
        mValidUntil = Nothing
        mManufacturerId = 0
        mArticleGroup2ID = 0

        ' Loaded related objects are cleared in place rather than dropped, so the same instances,
        ' with this object's IdChanged handler still attached, remain in use.
        If Not mCustomer Is Nothing Then mCustomer.Clear()
        If Not mCustomerGroup Is Nothing Then mCustomerGroup.Clear()
        If Not mArticleGroup Is Nothing Then mArticleGroup.Clear()
        If Not mArticleGroup2 Is Nothing Then mArticleGroup2.Clear()
        If Not mArticle Is Nothing Then mArticle.Clear()
        If Not mManufacturer Is Nothing Then mManufacturer.Clear()
        mDiscount = 0
        ValidateMe()
    End Sub
#End Region

#Region "SaveMe"
    Protected Overrides Sub SaveMe()
        ' An invalid object is refused with a WarningException carrying mError, and nothing is
        ' written.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            ' Each foreign key passes both the cached object and the raw ID to IsNullIDDB, because
            ' ChildrenIdChanged never copies a related object's new ID back into the field, so the
            ' field can be stale once the object exists.
            cmd.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
            cmd.Parameters.AddWithValue("Discount", mDiscount)
            cmd.Parameters.AddWithValue("CustomerGroupID", IsNullIDDB(mCustomerGroup, mCustomerGroupID))
            cmd.Parameters.AddWithValue("ArticleGroupID", IsNullIDDB(mArticleGroup, mArticleGroupID))
            cmd.Parameters.AddWithValue("ArticleID", IsNullIDDB(mArticle, mArticleID))
            cmd.Parameters.AddWithValue("PriceType", mPriceType)
            cmd.Parameters.AddWithValue("PriceAdjustment", mPriceAdjustment)
            ' NothingToDBNull stores a missing expiry as NULL.
            cmd.Parameters.AddWithValue("ValidUntil", NothingToDBNull(mValidUntil))
            cmd.Parameters.AddWithValue("ManufacturerId", IsNullIDDB(mManufacturer, mManufacturerId))
            cmd.Parameters.AddWithValue("Count", mCount)
            cmd.Parameters.AddWithValue("ArticleGroup2ID", IsNullIDDB(mArticleGroup2, mArticleGroup2ID))

            ' mID 0 marks a row not yet in the database.
            If mID = 0 Then
                cmd.CommandText =
                    "Insert into CustomerDiscounts (CustomerID, Discount, CustomerGroupID, ArticleGroupID, ArticleID, PriceType, PriceAdjustment, ValidUntil, ManufacturerId, Count, ArticleGroup2ID) " &
                    "output inserted.CustomerDiscountID " &
                    "Values (@CustomerID, @Discount, @CustomerGroupID, @ArticleGroupID, @ArticleID, @PriceType, @PriceAdjustment, @ValidUntil, @ManufacturerId, @Count, @ArticleGroup2ID)"
                ' OUTPUT inserted.CustomerDiscountID returns the key generated by the insert as a
                ' single value, which ExecuteScalar reads and ChangeProperty stores in mID before
                ' listeners hear of the new ID.
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                ' The key parameter is added only for updates, since on insert the database
                ' assigns it.
                cmd.Parameters.AddWithValue("CustomerDiscountID", mID)
                cmd.CommandText = "Update CustomerDiscounts set " &
                                        "CustomerID=@CustomerID, " &
                                        "Discount=@Discount, " &
                                        "CustomerGroupID=@CustomerGroupID, " &
                                        "ArticleGroupID=@ArticleGroupID, " &
                                        "ArticleID=@ArticleID, " &
                                        "PriceType=@PriceType, " &
                                        "PriceAdjustment=@PriceAdjustment, " &
                                        "ValidUntil=@ValidUntil, " &
                                        "ManufacturerId=@ManufacturerId, " &
                                        "Count=@Count, " &
                                        "ArticleGroup2ID=@ArticleGroup2ID " &
                                        "where CustomerDiscountID=@CustomerDiscountID"
                cmd.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Kunderabatten er ikke gyldig" & vbCrLf & mError)
        End If

        ' As in DeleteMe, subscriber exceptions are ignored once the save has gone through.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch
        End Try

    End Sub
#End Region

#Region "Validate"
    Private Sub ValidateMe()
        ' No check between this reset and the test adds text, so SetIsValid(True) is the branch
        ' taken and mError stays empty.
        mError = String.Empty
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region "EventHandlers"
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' A related object changing its ID marks this discount changed and refreshes validity and
        ' bound views, while the stored ID field is left untouched.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.changed)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
#End Region

#End Region

#Region "IDataerror Implementation"
    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so no per-field errors are reported; only Error
    ''' carries text.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

    ''' <summary>
    ''' A zero restriction ID means any, so each of the four article tests passes when that
    ''' restriction is unset or equals the article's main group, second group, manufacturer or ID.
    ''' Example: a rule with ArticleGroupID 5, Count 10 and no ValidUntil matches an article in main
    ''' group 5 ordered at -12, since |-12| = 12 ≥ 10, but not at 8, and never matches an article in
    ''' group 7. Customer and customer group are not tested here.
    ''' </summary>
    Public Function HasDiscount(ByVal Article As Article, ByVal Count As Decimal) As Boolean
        ' ValidUntil is compared with the current date and time, so a value stored at midnight
        ' stops matching from that instant on.
        If (Not (ISNullID(mArticleGroup, mArticleGroupID) <> 0 AndAlso Article.MainGroup.ID <> ISNullID(mArticleGroup, mArticleGroupID))) AndAlso
           (Not (ISNullID(mArticleGroup2, mArticleGroup2ID) <> 0 AndAlso Article.ArticleGroup2.ID <> ISNullID(mArticleGroup2, mArticleGroup2ID))) AndAlso
           (Not (ISNullID(mManufacturer, mManufacturerId) <> 0 AndAlso Article.Manufacturer.ID <> ISNullID(mManufacturer, mManufacturerId))) AndAlso
           (Not (ISNullID(mArticle, mArticleID) <> 0 AndAlso Article.ID <> ISNullID(mArticle, mArticleID))) AndAlso
           Math.Abs(Count) >= mCount AndAlso
           (Not ValidUntil.HasValue OrElse ValidUntil.Value >= Now) Then
            Return True
        End If
        Return False
    End Function

End Class
