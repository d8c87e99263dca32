' Holds one posting group: a VAT-liable flag, a standard and an alternative VAT rate with their
' sales accounts, a free (zero-rate) sales account and code, and extra posting lines. The group is
' loaded from and saved to the PostingGroups table. Shared and instance helpers convert between
' net and VAT-inclusive prices on three VAT bases (sales amount, cost, contribution). Instance
' lookups map a VAT percentage to an account, a VAT account or a VAT ID, first by exact match
' against the group's own rates and then by the nearest rate in the VAT setup. Most setters re-run
' ValidateMe, which rebuilds the per-field messages exposed through IDataErrorInfo and the
' validity flag that SaveMe checks. Vat children and the posting-line list are loaded lazily and
' report changes back through event handlers.
Option Explicit On
Imports System.Data.SqlClient
Imports PELLANOR

''' <summary>
''' CompareTo and ToString both go by mName, so sorting and display of groups follow the name.
''' </summary>
<ALTALIOClass("ID,Name,VatTax,Vat1,Account,FreeAccount,FreeVatCode,Vat2,Account2,PredefinedBasicID", "Name", "Hovedgruppe", "Hovedgrupper")> _
Public Class PostingGroup
    Inherits PELLANOR.ObjectBase
    Implements System.ComponentModel.IDataErrorInfo, IComparable

#Region " Class Variables "

    Dim mName As String
    Dim mVatTax As Boolean
    ''' <summary>
    ''' The Vat objects are resolved lazily by the Vat1/Vat2 getters, while the ID fields hold the
    ''' stored keys, so validation and saving can work without loading the objects.
    ''' </summary>
    Dim mVat1 As Vat
    Dim mVat1ID As Integer
    Dim mAccount As Integer
    Dim mVat2 As Vat
    Dim mVat2ID As Integer
    Dim mAccount2 As Integer
    Dim mFreeAccount As Integer
    Dim mFreeVatCode As String
    ''' <summary>
    ''' Created on first access through PostingGroupLines; while it is Nothing, fetch, clear, save
    ''' and validation skip the lines.
    ''' </summary>
    Dim mPostingGroupLines As PELLANOR.SmartList(Of PostingGroupLine)
    Dim mPredefinedBasicID As String
    Dim mError As String
    ''' <summary>
    ''' Validation messages keyed by property name, with the Vat1 rule keyed as Vat1.ID; the Item
    ''' indexer reads this dictionary directly and CheckRules joins its values into mError.
    ''' </summary>
    Dim mRules As New Dictionary(Of String, String)

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()

        Init()
    End Sub

    ''' <summary>
    ''' Loads the row by ID; when ID is 0 or FetchMe finds no matching row, Init runs instead, so a
    ''' missing row yields a fresh group rather than an exception.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.New()

        If ID = 0 OrElse Not FetchMe(CType(Nothing, SqlDataReader), "PostingGroupID=" & ID) Then
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Copies the scalar fields and gives the copy its own Vat objects, either copied from the
    ''' original's loaded ones or built from the cache when it is defined. Posting lines are not
    ''' copied, so the copy builds a new list on first access.
    ''' </summary>
    Public Sub New(ByVal Original As PostingGroup)
        mSqlId = "PostingGroupID"
        mError = String.Empty
        mIsValid = True

        mID = Original.mID
        mName = Original.mName
        mVatTax = Original.mVatTax
        mVat1ID = Original.mVat1ID
        mAccount = Original.mAccount
        mVat2ID = Original.mVat2ID
        mAccount2 = Original.mAccount2
        mFreeAccount = Original.mFreeAccount
        mFreeVatCode = Original.mFreeVatCode
        mPredefinedBasicID = Original.mPredefinedBasicID

        If Original.mVat1 IsNot Nothing Then
            'Copy constructor
            mVat1 = New Vat(Original.Vat1)
        ElseIf PELLANOR.Cache(Of Vat).IsDefined Then
            'Create oject from cache if defined
            If mVat1ID > 0 Then
                mVat1 = New Vat(PELLANOR.Cache(Of Vat).GetID(mVat1ID))
            End If
        End If

        If Original.mVat2 IsNot Nothing Then
            'Copy constructor
            mVat2 = New Vat(Original.Vat2)
        ElseIf PELLANOR.Cache(Of Vat).IsDefined Then
            'Create oject from cache if defined
            If mVat2ID > 0 Then
                mVat2 = New Vat(PELLANOR.Cache(Of Vat).GetID(mVat2ID))
            End If
        End If

    End Sub

#End Region

#Region " Properties "

    <ALTALIOAttribute(PropertyType.Text, , 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mName
        End Get

        Set(ByVal Value As String)
            ' The change event and revalidation run only when ChangeProperty reports that the
            ' value differed, so assigning the same value does nothing.
            If ChangeProperty(mName, Value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 50, "Pliktig")> _
    Public Property VatTax() As Boolean
        Get
            Return mVatTax
        End Get

        Set(ByVal Value As Boolean)
            If ChangeProperty(mVatTax, Value) Then
                OnPropertyChange("VatTax")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, , 100, "Mva")> _
    Public ReadOnly Property Vat1() As Vat
        Get
            ' The first read resolves the Vat from the cache by mVat1ID and subscribes to its
            ' IdChanged, so a later change of that Vat's ID marks this group changed and
            ' revalidates it.
            If mVat1 Is Nothing Then
                mVat1 = PELLANOR.Cache(Of Vat).GetID(mVat1ID)
                AddHandler mVat1.IdChanged, New EventHandler(Of PELLANOR.IdChangedEventArgs)(AddressOf ChildrenIdChanged)
            End If

            Return mVat1
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 75, "Salgskonto")> Public Property Account() As Integer
        Get
            Return mAccount
        End Get

        Set(ByVal Value As Integer)
            If ChangeProperty(mAccount, Value) Then
                OnPropertyChange("Account")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Integer, , 100, "Alternativ mva")> _
    Public ReadOnly Property Vat2() As Vat
        Get
            ' Same lazy load and subscription as Vat1, using mVat2ID.
            If mVat2 Is Nothing Then
                mVat2 = PELLANOR.Cache(Of Vat).GetID(mVat2ID)
                AddHandler mVat2.IdChanged, New EventHandler(Of PELLANOR.IdChangedEventArgs)(AddressOf ChildrenIdChanged)
            End If

            Return mVat2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 75, "Alternativ salgskonto")> _
    Public Property Account2() As Integer
        Get
            Return mAccount2
        End Get

        Set(ByVal Value As Integer)
            If ChangeProperty(mAccount2, Value) Then
                OnPropertyChange("Account2")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 75, "Fri salgskonto")> Public Property FreeAccount() As Integer
        Get
            Return mFreeAccount
        End Get

        Set(ByVal Value As Integer)
            If ChangeProperty(mFreeAccount, Value) Then
                OnPropertyChange("FreeAccount")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 75, "Fri mva kode")> Public Property FreeVatCode() As String
        Get
            Return mFreeVatCode
        End Get

        Set(ByVal Value As String)
            ' FreeVatCode and PredefinedBasicID have no validation rule, so no ValidateMe call
            ' follows their change.
            If ChangeProperty(mFreeVatCode, Value) Then
                OnPropertyChange("FreeVatCode")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.List, , 100, "Ekstraføringer")> _
    Public Overloads ReadOnly Property PostingGroupLines() As PELLANOR.SmartList(Of PostingGroupLine)
        Get
            ' The list is created with this group as owner, and its change and validity events are
            ' forwarded so that editing a line marks the group changed and feeds the
            ' PostingGroupLines rule.
            If mPostingGroupLines Is Nothing Then
                mPostingGroupLines = New PELLANOR.SmartList(Of PostingGroupLine)(Me)

                AddHandler mPostingGroupLines.IsChangedChanged, AddressOf PostingGroupLinesIsChanged
                AddHandler mPostingGroupLines.IsValidChanged, AddressOf PostingGroupLinesIsValid
            End If

            Return mPostingGroupLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, , 100, "Kode i SAF-T fil")> Public Property PredefinedBasicID() As String
        Get
            Return mPredefinedBasicID
        End Get

        Set(ByVal Value As String)
            If ChangeProperty(mPredefinedBasicID, Value) Then
                OnPropertyChange("PredefinedBasicID")
            End If
        End Set
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds VAT computed on the base chosen by Vatbase; e.g. net 100, cost 60, 25%: SalesAmount
    ''' gives 125, Cost gives 115, and Contribution (base 40) gives 110.
    ''' </summary>
    Public Shared Function ToVatPrice(ByVal NetPrice As Decimal, ByVal VatPercentage As Decimal, ByVal Vatbase As VatBase, ByVal Cost As Decimal) As Decimal
        Return NetPrice + GetVatBase(NetPrice, Cost, Vatbase) * VatPercentage / 100D
    End Function

    ''' <summary>
    ''' Takes the rate from the group via GetPercentage, so if either the caller's flag or the
    ''' group's VatTax is off, the net price comes back unchanged.
    ''' </summary>
    Public Function ToVatPrice(ByVal NetPrice As Decimal, ByVal VatTax As Boolean, ByVal ReducedTax As Boolean, ByVal VatBase As VatBase, ByVal Cost As Decimal) As Decimal
        Return NetPrice + GetVatAmount(NetPrice, VatTax, ReducedTax, VatBase, Cost)
    End Function

    ''' <summary>
    ''' Inverts ToVatPrice for the group's own rate. With 25% and cost 60: SalesAmount gives
    ''' 125*100/125=100; Cost gives 115-60*25/100=100; Contribution gives
    ''' (100*110+25*60)/125=12500/125=100.
    ''' </summary>
    Public Function ToNetPrice(ByVal Price As Decimal, ByVal VatTax As Boolean, ByVal ReducedTax As Boolean, ByVal VatBase As VatBase, ByVal Cost As Decimal) As Decimal
        ' Straffer for hvis prisen settes med MVA eller salgskost
        ' Om salgskosten og salgsbeløpet sier motsatt i forhold til hverandre umuliggjør det beregningene
        Dim _NetPrice As Decimal

        Dim _Percentage = GetPercentage(VatTax, ReducedTax)

        Select Case VatBase
            Case VatBase.SalesAmount
                _NetPrice = (100 * Price) / (100 + _Percentage)
            Case VatBase.Cost
                _NetPrice = Price - (Cost * _Percentage) / 100
            Case VatBase.Contribution
                ' When the cost exceeds the price in magnitude, the contribution base counts as
                ' zero, mirroring GetVatBase, so no VAT is removed and the price is returned as it
                ' is.
                If System.Math.Abs(Cost) > System.Math.Abs(Price) Then
                    _NetPrice = Price
                Else
                    _NetPrice = ((100 * Price) + (_Percentage * Cost)) / (100 + _Percentage)
                End If
        End Select

        Return _NetPrice
    End Function

    ''' <summary>
    ''' Same inversion with an explicit percentage; the formulas and the contribution guard match
    ''' the instance overload.
    ''' </summary>
    Public Shared Function ToNetPrice(price As Decimal, vatPercentage As Decimal, vatBase As VatBase, cost As Decimal) As Decimal
        ' Straffer for hvis prisen settes med MVA eller salgskost
        ' Om salgskosten og salgsbeløpet sier motsatt i forhold til hverandre umuliggjør det beregningene

        Select Case vatBase
            Case VatBase.SalesAmount
                Return (100 * price) / (100 + vatPercentage)
            Case VatBase.Cost
                Return price - cost * vatPercentage / 100
            Case VatBase.Contribution
                If Math.Abs(cost) > Math.Abs(price) Then
                    Return price
                End If
                Return (100 * price + vatPercentage * cost) / (100 + vatPercentage)
        End Select
    End Function

    ''' <summary>
    ''' The VAT amount is the chosen base times the percentage divided by 100; e.g. a contribution
    ''' base of 40 at 25% gives 10.
    ''' </summary>
    Public Shared Function GetVatAmount(NetPrice As Decimal, VatPercentage As Decimal, VatBase As VatBase, Cost As Decimal) As Decimal
        Return GetVatBase(NetPrice, Cost, VatBase) * VatPercentage / 100
    End Function

    Public Function GetVatAmount(NetPrice As Decimal, VatTax As Boolean, ReducedTax As Boolean, VatBase As VatBase, Cost As Decimal) As Decimal
        Return GetVatBase(NetPrice, Cost, VatBase) * GetPercentage(VatTax, ReducedTax) / 100
    End Function

    ''' <summary>
    ''' Picks the amount VAT is charged on: the net price, the cost, or the margin (net minus cost).
    ''' A cost larger in magnitude than the net price gives a zero base, e.g. net 50 and cost 80
    ''' yield 0 instead of -30.
    ''' </summary>
    Public Shared Function GetVatBase(NetPrice As Decimal, Cost As Decimal, VatBase As VatBase) As Decimal
        Select Case VatBase
            Case DRANEVEX.VatBase.SalesAmount
                Return NetPrice

            Case DRANEVEX.VatBase.Cost
                Return Cost

            Case DRANEVEX.VatBase.Contribution
                If Math.Abs(Cost) > Math.Abs(NetPrice) Then
                    Return 0D
                Else
                    Return NetPrice - Cost
                End If
        End Select
    End Function

    ''' <summary>
    ''' The rate is 0 unless both the caller's flag and the group's VatTax are set; a reduced-tax
    ''' request uses Vat2 when an alternative rate ID is set and otherwise falls back to Vat1.
    ''' </summary>
    Public Function GetPercentage(VatTax As Boolean, ReducedTax As Boolean) As Decimal
        If VatTax Then
            If mVatTax Then
                If ReducedTax Then
                    If mVat2ID > 0 Then
                        Return Vat2.Percentage
                    Else
                        Return Vat1.Percentage
                    End If
                Else
                    Return Vat1.Percentage
                End If
            Else
                Return 0D
            End If
        Else
            Return 0D
        End If
    End Function

    ''' <summary>
    ''' Maps a percentage to one of the passed-in accounts. A 0 percentage selects FreeAccount; for
    ''' liable groups, an exact match on Vat1 or Vat2 selects Account1 or Account2; otherwise the
    ''' nearest rate in the VAT setup is matched by ID, and -1 means no account applies.
    ''' </summary>
    Public Function GetVatLevel(ByVal VatPercentage As Decimal, FreeAccount As Integer, Account1 As Integer, Account2 As Integer) As Integer
        If VatPercentage = 0D Then
            Return FreeAccount
        End If

        If mVatTax Then
            If Vat1.Percentage = VatPercentage Then
                Return Account1
            ElseIf Vat2.Percentage = VatPercentage Then
                Return Account2
            End If
        Else
        End If

        Dim _Vat As Vat

        ' The VAT setup comes from the cache when it is defined, otherwise from a newly
        ' constructed SmartList(Of Vat).
        If PELLANOR.Cache(Of Vat).IsDefined Then
            _Vat = GetClosestVat(PELLANOR.Cache(Of Vat).GetItems, VatPercentage)
        Else
            _Vat = GetClosestVat(New PELLANOR.SmartList(Of Vat)(True), VatPercentage)
        End If

        If _Vat Is Nothing Then
            Return -1
        ElseIf Vat1.ID = _Vat.ID Then
            Return Account1
        ElseIf Vat2.ID = _Vat.ID Then
            Return Account2
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetVatLevel but with the group's own accounts, and failures raise
    ''' WarningException instead of returning -1.
    ''' </summary>
    Public Function GetAccount(ByVal VatPercentage As Decimal) As Integer
        If VatPercentage = 0D Then
            Return FreeAccount
        End If

        If mVatTax Then
            If Vat1.Percentage = VatPercentage Then
                Return Account
            ElseIf Vat2.Percentage = VatPercentage Then
                Return Account2
            End If
        Else
        End If

        Dim _Vat As Vat

        If PELLANOR.Cache(Of Vat).IsDefined Then
            _Vat = GetClosestVat(PELLANOR.Cache(Of Vat).GetItems, VatPercentage)
        Else
            _Vat = GetClosestVat(New PELLANOR.SmartList(Of Vat)(True), VatPercentage)
        End If

        If _Vat Is Nothing Then
            Throw New System.ComponentModel.WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
        ElseIf Vat1.ID = _Vat.ID Then
            Return Account
        ElseIf Vat2.ID = _Vat.ID Then
            Return Account2
        Else
            ' The nearest rate belongs to neither of the group's VATs, so the sale is posted to
            ' that rate's own SalesAccount, which must be non-zero.
            If _Vat.SalesAccount = 0 Then
                Throw New System.ComponentModel.WarningException("Hovedgruppe " & Name & " inneholder ikke mvasats " & VatPercentage & _
                ". Den ble funnet i oppsett, men der var det ikke definert noen tilbakefallskonto for å føre salget på.")
            End If
            Return _Vat.SalesAccount
        End If
    End Function

    ''' <summary>
    ''' Scans linearly and returns the first exact match, else the item with the smallest absolute
    ''' difference; ties keep the earlier item because the comparison is strict. E.g. with rates 12,
    ''' 15, 25 and 20 requested, the differences 8, 5, 5 give 15. Nothing or an empty sequence
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetClosestVat(vats As IEnumerable(Of Vat), percentage As Decimal) As Vat
        If vats Is Nothing Then
            Return Nothing
        End If

        ' Using disposes the enumerator on every return path, including the early exact-match
        ' returns.
        Using enumerator = vats.GetEnumerator

            If Not enumerator.MoveNext Then
                Return Nothing
            End If

            If enumerator.Current.Percentage = percentage Then
                Return enumerator.Current
            End If

            Dim closest = enumerator.Current

            Do While enumerator.MoveNext

                If enumerator.Current.Percentage = percentage Then
                    Return enumerator.Current
                ElseIf Math.Abs(enumerator.Current.Percentage - percentage) < Math.Abs(closest.Percentage - percentage) Then
                    closest = enumerator.Current
                End If
            Loop

            Return closest
        End Using
    End Function

    ''' <summary>
    ''' Returns the VAT account (AccountSale) rather than the sales account; a 0 percentage returns
    ''' Nothing, which for an Integer result is 0.
    ''' </summary>
    Public Function GetVatAccount(ByVal VatPercentage As Decimal) As Integer
        ' returnerer mvakonto
        If VatPercentage = 0D Then
            Return Nothing
        End If

        If mVatTax Then
            If Vat1.Percentage = VatPercentage Then
                Return Vat1.AccountSale
            ElseIf Vat2.Percentage = VatPercentage Then
                Return Vat2.AccountSale
            End If
        Else
        End If

        Dim _Vat As Vat

        If PELLANOR.Cache(Of Vat).IsDefined Then
            _Vat = GetClosestVat(PELLANOR.Cache(Of Vat).GetItems, VatPercentage)
        Else
            _Vat = GetClosestVat(New PELLANOR.SmartList(Of Vat)(True), VatPercentage)
        End If

        ' Unlike GetAccount, the nearest rate's AccountSale is used directly even when it is not
        ' one of the group's own VATs, but a 0 account is rejected.
        If _Vat Is Nothing Then
            Throw New System.ComponentModel.WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
        ElseIf _Vat.AccountSale = 0 Then
            Throw New System.ComponentModel.WarningException("Mvasatsen " & VatPercentage & " har 0 som konto i oppsett")
        Else
            Return _Vat.AccountSale
        End If
    End Function

    ''' <summary>
    ''' A 0 percentage returns 0 (Nothing as an Integer), exact matches use the group's own VATs,
    ''' and otherwise the nearest rate's ID from the setup is returned.
    ''' </summary>
    Public Function GetVatID(ByVal VatPercentage As Decimal) As Integer
        If VatPercentage = 0D Then
            Return Nothing
        End If

        If mVatTax Then
            If Vat1.Percentage = VatPercentage Then
                Return Vat1.ID
            ElseIf Vat2.Percentage = VatPercentage Then
                Return Vat2.ID
            End If
        Else
        End If

        Dim _Vat As Vat

        If PELLANOR.Cache(Of Vat).IsDefined Then
            _Vat = GetClosestVat(PELLANOR.Cache(Of Vat).GetItems, VatPercentage)
        Else
            _Vat = GetClosestVat(New PELLANOR.SmartList(Of Vat)(True), VatPercentage)
        End If

        If _Vat Is Nothing Then
            Throw New System.ComponentModel.WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
        Else
            Return _Vat.ID
        End If
    End Function

    ''' <summary>
    ''' True only for a VAT-liable group whose alternative VAT has an ID above zero, with the ID
    ''' taken from mVat2 or mVat2ID through ISNullID.
    ''' </summary>
    Public Function AlternativeVatDefined() As Boolean
        Return mVatTax AndAlso ISNullID(mVat2, mVat2ID) > 0
    End Function

    Public Function GetPostingLines(ByVal VatPercentage As Decimal) As PELLANOR.SmartList(Of PostingGroupLine)
        Return PostingGroupLines
    End Function

#End Region

#Region "Protected Function"

    ''' <summary>
    ''' Opens the shared connection if needed and always closes it in Finally. A foreign-key
    ''' conflict becomes a WarningException naming the group and the referencing table read from the
    ''' error text; other SQL errors propagate unchanged.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Dim sqlDelete As SqlCommand = SqlCon.CreateCommand

        sqlDelete.Parameters.AddWithValue("PostingGroupID", mID)

        sqlDelete.CommandText = "Delete from PostingGroups where PostingGroupID=@PostingGroupID"

        Try
            sqlDelete.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 547 Then 'Foreign key constraint
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one row either from a reader the caller supplies or from a new query with Filter
    ''' appended as the WHERE clause. Passing CloseReader False keeps the reader open after a row,
    ''' so a caller can step through several rows. When no row remains, the reader is closed in
    ''' either case and False is returned.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlSelect As SqlCommand = SqlCon.CreateCommand

            sqlSelect.CommandText = "Select PostingGroupID, Name, VatTax, Vat1ID, Account, Vat2ID, Account2, FreeAccount, FreeVatCode, " &
                                    "PredefinedBasicID from PostingGroups"

            If Filter <> "" Then
                sqlSelect.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = sqlSelect.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            ' ChangeProperty's result records whether the ID differs from the previous one, so
            ' IdChanged is raised below only when a different row was loaded.
            Dim _NewID As Boolean = ChangeProperty(mID, SqlReader.GetInt32(0))

            ' Column indexes follow the SELECT order; null columns fall back to defaults, with
            ' VatTax defaulting to True as in InitMe.
            mName = CStr(IsNull(SqlReader(1), String.Empty))
            mVatTax = CBool(IsNull(SqlReader(2), True))
            mVat1ID = CInt(IsNull(SqlReader(3), 0))
            mAccount = CInt(IsNull(SqlReader(4), 0))
            mVat2ID = CInt(IsNull(SqlReader(5), 0))
            mAccount2 = CInt(IsNull(SqlReader(6), 0))
            mFreeAccount = CInt(IsNull(SqlReader(7), 0))
            mFreeVatCode = CStr(IsNull(SqlReader(8), String.Empty))
            mPredefinedBasicID = SqlReader.GetString(9)

            If CloseReader Then SqlReader.Close()
            ' Already-loaded Vat objects are given the fetched IDs and the line list is refilled,
            ' so existing references stay in step with the new row.
            If mVat1 IsNot Nothing Then mVat1.ID = mVat1ID
            If mVat2 IsNot Nothing Then mVat2.ID = mVat2ID
            If mPostingGroupLines IsNot Nothing Then mPostingGroupLines.Fill(Me)

            ' The fetched state counts as unchanged: the object state is reset, the rules are
            ' recomputed, and IsChanged is cleared last, after validation.
            SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.None)
            ValidateMe()
            SetIsChanged(False)

            If _NewID Then OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True
        Else
            SqlReader.Close()

            Return False
        End If
    End Function

    ''' <summary>
    ''' Defaults for a new group: VAT-liable, empty name and free VAT code, and the default
    ''' PredefinedBasicID. Validation then flags the missing name, Vat1, Account and FreeAccount, so
    ''' a new group starts invalid.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PostingGroupID"
        mVatTax = True
        mName = String.Empty
        mFreeVatCode = String.Empty
        mPredefinedBasicID = "04003"
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Resets the fields to the InitMe defaults, clearing loaded Vat objects and lines in place
    ''' rather than dropping them, so their event subscriptions stay attached.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mVatTax = True
        mName = String.Empty
        mVat1ID = 0
        If mVat1 IsNot Nothing Then mVat1.Clear()
        mAccount = 0
        mVat2ID = 0
        If mVat2 IsNot Nothing Then mVat2.Clear()
        mAccount2 = 0
        mFreeAccount = 0
        mFreeVatCode = String.Empty
        mPredefinedBasicID = "04003"
        If mPostingGroupLines IsNot Nothing Then mPostingGroupLines.Clear()
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Writes only a valid group and otherwise throws with the joined rule messages; a zero mID
    ''' means insert, and any other value means an update of that row.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim sqlSave As SqlCommand = SqlCon.CreateCommand

            sqlSave.Parameters.AddWithValue("Name", mName)
            sqlSave.Parameters.AddWithValue("VatTax", mVatTax)

            ' IsNullIDDB derives the VAT key parameter from the loaded object or the stored ID, as
            ' ISNullID does for validation.
            sqlSave.Parameters.AddWithValue("Vat1ID", IsNullIDDB(mVat1, mVat1ID))
            sqlSave.Parameters.AddWithValue("Account", mAccount)

            sqlSave.Parameters.AddWithValue("Vat2ID", IsNullIDDB(mVat2, mVat2ID))
            sqlSave.Parameters.AddWithValue("Account2", mAccount2)
            sqlSave.Parameters.AddWithValue("FreeAccount", mFreeAccount)
            sqlSave.Parameters.AddWithValue("FreeVatCode", mFreeVatCode)
            sqlSave.Parameters.AddWithValue("PredefinedBasicID", mPredefinedBasicID)

            If mID = 0 Then
                sqlSave.CommandText = "Insert into PostingGroups (Name, VatTax, Vat1ID, " &
                    "Account, Vat2ID, Account2, FreeAccount, FreeVatCode, PredefinedBasicID) " &
                    "output inserted.PostingGroupID " &
                    "values (@Name, @VatTax, @Vat1ID, " &
                    "@Account, @Vat2ID, @Account2, @FreeAccount, @FreeVatCode, @PredefinedBasicID)"

                ' OUTPUT inserted.PostingGroupID makes the insert return the new identity, which
                ' ExecuteScalar reads and which becomes this object's ID before IdChanged is
                ' raised.
                ChangeProperty(mID, Convert.ToInt32(sqlSave.ExecuteScalar()))
                OnIdChanged()
            Else
                sqlSave.Parameters.AddWithValue("PostingGroupID", mID)
                sqlSave.CommandText = "Update PostingGroups set Name=@Name, VatTax=@VatTax, " &
                    "Vat1ID=@Vat1ID, Account=@Account, Vat2ID=@Vat2ID, Account2=@Account2, " &
                    "FreeAccount=@FreeAccount, FreeVatCode=@FreeVatCode, " &
                    "PredefinedBasicID=@PredefinedBasicID " &
                    "where PostingGroupID=@PostingGroupID"

                sqlSave.ExecuteNonQuery()
            End If
            SqlCon.Close()

            ' The lines' pending changes are accepted only after the group row has been written.
            If mPostingGroupLines IsNot Nothing Then mPostingGroupLines.AcceptChanges()
        Else
            Throw New System.ComponentModel.WarningException("Hovedgruppe er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mRules from the current fields, then CheckRules turns them into mError and IsValid.
    ''' The Vat1, Account and Account2 rules apply only to VAT-liable groups, and Account2 is
    ''' required only when an alternative VAT is set. FreeAccount is always required, and the lines
    ''' are checked only once loaded.
    ''' </summary>
    Protected Sub ValidateMe()
        ' Are all required fields entered?

        If mName = String.Empty Then
            mRules("Name") = "Navn kan ikke være blankt."
        Else
            mRules.Remove("Name")
        End If


        If mVatTax Then
            If ISNullID(mVat1, mVat1ID) = 0 Then
                mRules("Vat1.ID") = "Når varen er pliktig kan ikke standard mvasats være blank."
            Else
                mRules.Remove("Vat1.ID")
            End If

            If mAccount < 1 Then
                mRules("Account") = "Du må angi pliktig salgskonto"
            Else
                mRules.Remove("Account")
            End If

            If (ISNullID(mVat2, mVat2ID) <> 0) AndAlso (mAccount2 < 1) Then
                mRules("Account2") = "Du må angi salgskonto for alternativ mva."
            Else
                mRules.Remove("Account2")
            End If
        Else
            ' A non-liable group drops all VAT-related rules, so an earlier message does not
            ' linger after VatTax is turned off.
            mRules.Remove("Vat1.ID")
            mRules.Remove("Account")
            mRules.Remove("Account2")
        End If

        If mFreeAccount < 1 Then
            mRules("FreeAccount") = "Må angi salgskonto ved fritt salg."
        Else
            mRules.Remove("FreeAccount")
        End If

        If mPostingGroupLines IsNot Nothing AndAlso Not mPostingGroupLines.IsValid Then
            mRules("PostingGroupLines") = "Noe er galt med en av posteringslinjene"
        Else
            mRules.Remove("PostingGroupLines")
        End If

        CheckRules()
    End Sub

#End Region

#Region "Rule check"

    ''' <summary>
    ''' Joins the rule messages with line breaks into mError; the Error change event fires only when
    ''' the text differs, while SetIsValid is called on every check.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim ErrorString(mRules.Count - 1) As String
            mRules.Values.CopyTo(ErrorString, 0)
            Dim NewError As String = Microsoft.VisualBasic.Join(ErrorString, vbCrLf)
            ' Only Raise event when text of error has changed
            If NewError <> mError Then
                mError = NewError
                OnPropertyChange("Error")
            End If
            SetIsValid(False)

        Else
            ' Only Raise event when object changes from none valid to valid
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub


    ''' <summary>
    ''' Any change in a posting line marks the group changed and records that the change came from a
    ''' child.
    ''' </summary>
    Protected Sub PostingGroupLinesIsChanged(sender As Object, e As PELLANOR.IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.UpdatedAtChild)
    End Sub

    ''' <summary>
    ''' A change in the lines' validity re-runs ValidateMe, so the PostingGroupLines rule follows
    ''' it.
    ''' </summary>
    Protected Sub PostingGroupLinesIsValid(sender As Object, e As PELLANOR.IsValidChangedEventArgs)
        ValidateMe()
    End Sub


    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the per-field message for IDataErrorInfo. The key must match the mRules key, so Vat1
    ''' errors are found under Vat1.ID, and unknown names return an empty string.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raised when a loaded Vat's ID changes; the group is marked changed at child level and
    ''' revalidated, because its VAT rules depend on those IDs.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.UpdatedAtChild)
        ValidateMe()
    End Sub

#End Region

#Region "IComparable.CompareTo"

    ''' <summary>
    ''' Orders by name with String.CompareTo, which is culture-sensitive; the argument must be a
    ''' PostingGroup or the cast throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return mName.CompareTo(CType(obj, PostingGroup).mName)
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return mName
    End Function
End Class
