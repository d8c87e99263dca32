' Maps one row of the CustomerDiscounts table to an object with lazy-loaded links to a customer,
' customer group, main and second article group, article and manufacturer. FetchMe reads a row
' into plain ID fields. The linked objects are built only when their properties are first read,
' and when one of them later changes its ID, ChildrenIdChanged marks the discount as changed.
' SaveMe inserts or updates the row depending on whether mID is zero, and DeleteMe removes it.
' Both raise shared events that listeners receive for every instance, and HasDiscount tests an
' article and quantity against the stored filters, minimum count and expiry.
Imports System.ComponentModel
Imports PELLANOR

<PELLANOR.ALTALIOClassAttribute("CustomerGroup,Customer.CustomerNo,Customer.Name,ArticleGroup,Article.ArticleNo,Article.Name,Discount,PriceType,PriceAdjustment,ValidUntil")>
Public Class CustomerDiscount
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

    ''' <summary>
    ''' Shared events are raised by every instance, so one subscription hears about every saved or
    ''' deleted discount; exceptions thrown by handlers are swallowed after the database work is
    ''' done.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of PELLANOR.DeletedEventArgs)
    Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

    ''' <summary>
    ''' Nothing here means the discount never expires, which is how HasDiscount treats a missing
    ''' value.
    ''' </summary>
    Private mValidUntil As Date?

#Region " Instance variables "
    'Change to add table fields as property
    Private mCustomerGroup As CustomerGroup
    ''' <summary>
    ''' Each child object is paired with an ID field: FetchMe fills only the ID, and the object
    ''' exists only after its property is first read, so both must be kept in step.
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
    ''' Minimum quantity; HasDiscount compares it against the absolute purchase quantity, so zero
    ''' admits any quantity.
    ''' </summary>
    Private mCount As Decimal
#End Region

#Region " Constructors / Finalize "
    Public Sub New()
        MyBase.New()
        Init()
    End Sub
    ''' <summary>
    ''' An ID of zero, or an ID with no matching row, leaves the object freshly initialised instead
    ''' of throwing.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        If ID = 0 OrElse FetchMe(Nothing, "CustomerDiscountID=" & ID, True) = False Then
            Init()
        End If
    End Sub
#End Region

#Region " Public properties "

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Kunde")> _
    Public ReadOnly Property Customer() As Customer
        Get
            ' The child is created from the stored ID on first access, marked with
            ' SetDenyCreate(True), and hooked to ChildrenIdChanged so that picking another
            ' customer through it flags this discount as changed.
            If mCustomer Is Nothing Then
                mCustomer = New Customer(mCustomerID)
                mCustomer.SetDenyCreate(True)
                AddHandler mCustomer.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mCustomer
        End Get
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Kundegruppe")> _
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
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Varegruppe")> _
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
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Varegruppe2")> _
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
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Vare")> _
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

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DecimalValue, , 100, "Rabatt%")> _
    Public Property Discount() As Decimal
        Get
            Return mDiscount
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mDiscount, Value) Then OnPropertyChange("Discount")
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DecimalValue, , 100, "Pristype")> _
    Public Property PriceType() As CustDiscPriceType
        Get
            Return mPriceType
        End Get
        Set(ByVal Value As CustDiscPriceType)
            If ChangeProperty(mPriceType, Value) Then OnPropertyChange("PriceType")
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DecimalValue, , 100, "Prisjustering%")> _
    Public Property PriceAdjustment() As Decimal
        Get
            Return mPriceAdjustment
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mPriceAdjustment, Value) Then OnPropertyChange("PriceAdjustment")
        End Set
    End Property
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DecimalValue, "g", 100, "Gyldig til")> _
    Public Property ValidUntil() As Date?
        Get
            Return mValidUntil
        End Get
        Set(value As Date?)
            If ChangeProperty(mValidUntil, value) Then OnPropertyChange("ValidUntil")
        End Set
    End Property

    ''' <summary>
    ''' Built lazily and wired up the same way as the other linked objects, so FetchMe and ClearMe
    ''' must also handle mManufacturer.
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Component, , 100, "Produsent")>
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

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.DecimalValue, , 100, "Antall")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(value As Decimal)
            If ChangeProperty(mCount, value) Then OnPropertyChange("Count")
        End Set
    End Property

#End Region

#Region " Protected methods "
    'Delete object from database
    Protected Overrides Sub DeleteMe()
        ' The connection is opened only if closed and is always closed in the Finally, whether or
        ' not the delete succeeds.
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
        Sql.Parameters.AddWithValue("CustomerDiscountID", mID)
        Sql.CommandText = "delete from CustomerDiscounts where CustomerDiscountID=@CustomerDiscountID"
        Try
            Sql.ExecuteNonQuery()
        Catch sqlError As SqlClient.SqlException
            ' SQL Server error 547 is a constraint violation; it becomes a WarningException naming
            ' the customer number and the referencing table. Reading Me.Customer here may create
            ' the Customer child on the spot.
            If sqlError.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.Customer.CustomerNo, PELLANOR.Database.GetTableNameFromError(sqlError.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try

        Try
            ' Reached only when the delete did not throw, so listeners are told only about rows
            ' that were actually removed.
            RaiseEvent SharedDelete(Me, New PELLANOR.DeletedEventArgs())
        Catch ex As Exception
        End Try
    End Sub

    'Fetch object form database with filter 
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' A caller may pass an open reader and call repeatedly with CloseReader False to walk
        ' several rows; with Nothing, a new query is built and Filter is appended verbatim after
        ' "where".
        If SqlReader Is Nothing Then
            Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
            Sql.CommandText = "Select CustomerDiscountID, CustomerID, Discount, CustomerGroupID, ArticleGroupID, ArticleID, PriceType, PriceAdjustment, ValidUntil, ManufacturerId, Count, ArticleGroup2ID from CustomerDiscounts"
            If Filter <> "" Then Sql.CommandText = Sql.CommandText + " where " + Filter
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            ' CloseConnection makes closing the reader also close SqlCon, which is why the success
            ' path has no explicit close.
            SqlReader = Sql.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' Ordinals 0 to 11 follow the select list above; adding a column means changing both
            ' places in the same order.
            mID = SqlReader(0)
            mCustomerID = ObjectBase.IsNull(SqlReader(1), 0)
            mDiscount = ObjectBase.IsNull(SqlReader(2), 0)
            mCustomerGroupID = ObjectBase.IsNull(SqlReader(3), 0)
            mArticleGroupID = ObjectBase.IsNull(SqlReader(4), 0)
            mArticleID = ObjectBase.IsNull(SqlReader(5), 0)
            mPriceType = ObjectBase.IsNull(SqlReader(6), 0)
            mPriceAdjustment = ObjectBase.IsNull(SqlReader(7), 0)
            mValidUntil = ObjectBase.IsNull(SqlReader(8), Nothing)
            mManufacturerId = ObjectBase.IsNull(SqlReader(9), 0)
            mCount = ObjectBase.IsNull(SqlReader(10), 0)
            mArticleGroup2ID = ObjectBase.IsNull(SqlReader(11), 0)
            If CloseReader Then SqlReader.Close()
            ' Children that were already loaded are pointed at the new row's IDs, so bound
            ' controls follow the newly fetched record instead of keeping stale links.
            If mCustomer IsNot Nothing Then mCustomer.ID = mCustomerID
            If mCustomerGroup IsNot Nothing Then mCustomerGroup.ID = mCustomerGroupID
            If mArticleGroup IsNot Nothing Then mArticleGroup.ID = mArticleGroupID
            If mArticleGroup2 IsNot Nothing Then mArticleGroup2.ID = mArticleGroup2ID
            If mArticle IsNot Nothing Then mArticle.ID = mArticleID
            If mManufacturer IsNot Nothing Then mManufacturer.ID = mManufacturerId
            ' State is reset to Ok and unchanged before the notifications, so listeners see a
            ' clean, freshly loaded object.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Ok)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed regardless of CloseReader, which ends a caller's
            ' row-by-row loop and, through CloseConnection, releases the connection.
            SqlReader.Close()
            Return False
        End If
    End Function

    'Init object variables
    Protected Overrides Sub InitMe()
        ' Tells the base class which column holds the primary key.
        mSqlId = "CustomerDiscountID"
        ValidateMe()
    End Sub
    'Clear object variables
    Protected Overrides Sub ClearMe()
        mCustomerID = 0
        mCustomerGroupID = 0
        mPriceType = 0
        mPriceAdjustment = 0
        mArticleGroupID = 0
        mArticleID = 0
        mCount = 0
        mValidUntil = Nothing
        mManufacturerId = 0
        mArticleGroup2ID = 0
        'Clear all dependent objects to avoid databinding
        If mCustomer IsNot Nothing Then mCustomer.Clear()
        If mCustomerGroup IsNot Nothing Then mCustomerGroup.Clear()
        If mArticleGroup IsNot Nothing Then mArticleGroup.Clear()
        If mArticleGroup2 IsNot Nothing Then mArticleGroup2.Clear()
        If mArticle IsNot Nothing Then mArticle.Clear()
        If mManufacturer IsNot Nothing Then mManufacturer.Clear()
        mDiscount = 0
        ValidateMe()
    End Sub

    'Save object in database
    Protected Overrides Sub SaveMe()
        ' A failed validation throws before anything is written and before SharedSaved is raised.
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            Dim Sql As SqlClient.SqlCommand = SqlCon.CreateCommand
            ' All parameters are added once and shared by both the insert and the update; only the
            ' update adds CustomerDiscountID.
            Sql.Parameters.AddWithValue("CustomerID", ObjectBase.IsNullIDDB(mCustomer, mCustomerID))
            Sql.Parameters.AddWithValue("Discount", mDiscount)
            Sql.Parameters.AddWithValue("CustomerGroupID", ObjectBase.IsNullIDDB(mCustomerGroup, mCustomerGroupID))
            Sql.Parameters.AddWithValue("ArticleGroupID", ObjectBase.IsNullIDDB(mArticleGroup, mArticleGroupID))
            Sql.Parameters.AddWithValue("ArticleID", ObjectBase.IsNullIDDB(mArticle, mArticleID))
            Sql.Parameters.AddWithValue("PriceType", mPriceType)
            Sql.Parameters.AddWithValue("PriceAdjustment", mPriceAdjustment)
            ' A missing expiry date is written as database NULL instead of a date value.
            Sql.Parameters.AddWithValue("ValidUntil", NothingToDBNull(mValidUntil))
            Sql.Parameters.AddWithValue("ManufacturerId", ObjectBase.IsNullIDDB(mManufacturer, mManufacturerId))
            Sql.Parameters.AddWithValue("Count", mCount)
            Sql.Parameters.AddWithValue("ArticleGroup2ID", ObjectBase.IsNullIDDB(mArticleGroup2, mArticleGroup2ID))

            If mID = 0 Then
                ' OUTPUT inserted.CustomerDiscountID returns the new key in the same round trip,
                ' so ExecuteScalar yields it without a second query.
                Sql.CommandText = "Insert into CustomerDiscounts (CustomerID, Discount, CustomerGroupID, ArticleGroupID, ArticleID, PriceType, PriceAdjustment, ValidUntil, ManufacturerId, Count, ArticleGroup2ID) " & _
                    "output inserted.CustomerDiscountID " & _
                    "Values (@CustomerID, @Discount, @CustomerGroupID, @ArticleGroupID, @ArticleID, @PriceType, @PriceAdjustment, @ValidUntil, @ManufacturerId, @Count, @ArticleGroup2ID)"
                ChangeProperty(mID, Convert.ToInt32(Sql.ExecuteScalar))
                ' Raised after mID is set, so listeners of IdChanged see the real key of the new
                ' row.
                OnIdChanged()
            Else
                Sql.Parameters.AddWithValue("CustomerDiscountID", mID)
                Sql.CommandText = "Update CustomerDiscounts set CustomerID=@CustomerID, Discount=@Discount, CustomerGroupID=@CustomerGroupID, ArticleGroupID=@ArticleGroupID, ArticleID=@ArticleID, PriceType=@PriceType, PriceAdjustment=@PriceAdjustment, ValidUntil=@ValidUntil, ManufacturerId=@ManufacturerId, Count=@Count, ArticleGroup2ID=@ArticleGroup2ID" + _
                    " where CustomerDiscountID=@CustomerDiscountID"
                Sql.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Kunderabatten er ikke gyldig" & vbNewLine & mError)
        End If
        Try
            RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Private methods "
    Private Sub ValidateMe()
        ' mError is emptied before it is tested, so every call ends in SetIsValid(True); a rule
        ' added between these lines would set mError to make SaveMe refuse and to fill the Error
        ' property.
        mError = String.Empty
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region " Event handlers "

    ''' <summary>
    ''' A linked object changing its ID marks this discount as changed and in the Saving state.
    ''' SaveMe hands the child object to IsNullIDDB along with its stored ID, and nothing here
    ''' copies the new ID into the field.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Saving)
        ValidateMe()
        OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region " Implements IDataErrorInfo "

    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Every column reports an empty string, so bound controls never show per-field errors; only
    ''' Error carries a message.
    ''' </summary>
    ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

#Region " Public methods "
    ''' <summary>
    ''' Each filter is read through ISNullID from the child object and its stored ID, and a zero
    ''' result means the filter is unset and matches any article. Customer and customer group are
    ''' not compared. Example: manufacturer 5, minimum count 10, no expiry, all other filters zero;
    ''' an article from manufacturer 5 with Count -12 qualifies (Abs is 12), while Count 4 fails.
    ''' </summary>
    Public Function HasDiscount(ByVal Article As Article, ByVal Count As Decimal) As Boolean
        If ObjectBase.ISNullID(Me.mArticleGroup, Me.mArticleGroupID) = 0 OrElse _
            Article.MainGroup.ID = ObjectBase.ISNullID(Me.mArticleGroup, Me.mArticleGroupID) Then
            If ObjectBase.ISNullID(Me.mArticleGroup2, Me.mArticleGroup2ID) = 0 OrElse _
                Article.ArticleGroup2.ID = ObjectBase.ISNullID(Me.mArticleGroup2, Me.mArticleGroup2ID) Then
                If ObjectBase.ISNullID(Me.mManufacturer, Me.mManufacturerId) = 0 OrElse _
                    Article.Manufacturer.ID = ObjectBase.ISNullID(Me.mManufacturer, Me.mManufacturerId) Then
                    If ObjectBase.ISNullID(Me.mArticle, Me.mArticleID) = 0 OrElse _
                        Article.ID = ObjectBase.ISNullID(Me.mArticle, Me.mArticleID) Then
                        If Math.Abs(Count) >= Me.mCount Then
                            ' Now includes the time of day, so a ValidUntil stored at midnight has
                            ' already passed for checks made later that same day.
                            If Not Me.ValidUntil.HasValue OrElse Me.ValidUntil >= Now Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Any filter that does not match, a quantity below the minimum, or a past expiry falls
        ' through to False.
        Return False
    End Function
#End Region
End Class
