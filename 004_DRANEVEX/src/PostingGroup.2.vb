' Holds one row of the PostingGroups table: a name, a VAT-liable flag, a standard and an
' alternative Vat with their sales accounts, an account and code for VAT-free sales, and a code
' column. Shared and instance functions convert prices between net and VAT-inclusive under three
' VAT bases, and map a VAT percentage to a sales account, VAT account or VAT ID, falling back to
' the closest rate in the Vat setup. Loading, saving, deleting and resetting run through the
' ObjectBase overrides using SqlCon. Setters and child events rerun ValidateMe, which keeps mRules
' and mError in step with the valid flag; SaveMe refuses to write while any rule is broken. Vat
' objects and posting lines are created lazily on first access.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClassAttribute("ID,Name,VatTax,Vat1,Account,FreeAccount,FreeVatCode,Vat2,Account2,PredefinedBasicID",
                   "Name",
                   "Hovedgruppe",
                   "Hovedgrupper")>
Public Class PostingGroup
    Inherits ObjectBase
    Implements IDataErrorInfo, IComparable

    Private mName As String
    Private mVatTax As Boolean
    ''' <summary>
    ''' Each Vat is kept as an ID, which is what gets persisted, plus an object created on first use
    ''' of Vat1/Vat2; FetchMe keeps them in step by writing a newly read ID into an object that
    ''' already exists.
    ''' </summary>
    Private mVat1 As Vat
    Private mVat1ID As Integer
    Private mAccount As Integer
    Private mVat2 As Vat
    Private mVat2ID As Integer
    Private mAccount2 As Integer
    Private mFreeAccount As Integer
    Private mFreeVatCode As String
    ''' <summary>
    ''' Stays Nothing until PostingGroupLines is read, so FetchMe, ClearMe, SaveMe and ValidateMe
    ''' only touch the lines when something has asked for them.
    ''' </summary>
    Private mPostingGroupLines As SmartList(Of PostingGroupLine)

    Private mPredefinedBasicID As String

    ''' <summary>
    ''' Holds all current rule messages joined by newlines; empty exactly when mRules is empty, as
    ''' kept by CheckRules.
    ''' </summary>
    Private mError As String
    ''' <summary>
    ''' Maps a property key to its broken-rule message; any entry makes the group invalid, and the
    ''' keys are what IDataErrorInfo.Item looks up.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)

#Region " Constructors "

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' ID 0 skips the database. When FetchMe finds the row the object is filled from it and Init is
    ''' skipped; otherwise the object falls back to Init, as if built with no ID.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID <> 0 AndAlso FetchMe(Nothing, "PostingGroupID=" & ID, True) Then
            Exit Sub
        End If
        Init()
    End Sub

    ''' <summary>
    ''' Copies the scalar fields without reading the database; posting lines are not copied, so
    ''' mPostingGroupLines stays Nothing and the new object builds its own list on first access.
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
        ' Builds new Vat objects rather than sharing the original's instances, using the cache
        ' when the original never loaded its Vat but has an ID.
        If Original.mVat1 IsNot Nothing Then
            mVat1 = New Vat(Original.Vat1)
        ElseIf Cache(Of Vat).IsDefined AndAlso mVat1ID > 0 Then
            mVat1 = New Vat(Cache(Of Vat).GetID(mVat1ID))
        End If
        If Original.mVat2 IsNot Nothing Then
            mVat2 = New Vat(Original.Vat2)
        ElseIf Cache(Of Vat).IsDefined AndAlso mVat2ID > 0 Then
            mVat2 = New Vat(Cache(Of Vat).GetID(mVat2ID))
        End If
    End Sub

#End Region

#Region " Properties "

    <ALTALIOAttribute(PropertyType.Text,
                   ColumnWidth:=100,
                   ColumnHeader:="Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            ' Events and revalidation run only when ChangeProperty returns True, so assigning an
            ' equal value raises nothing; every setter with a validation rule follows this
            ' pattern.
            If ChangeProperty(mName, value) Then
                OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                   ColumnWidth:=50,
                   ColumnHeader:="Pliktig")>
    Public Property VatTax() As Boolean
        Get
            Return mVatTax
        End Get
        Set(value As Boolean)
            If ChangeProperty(mVatTax, value) Then
                OnPropertyChange("VatTax")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object,
                  ColumnWidth:=100,
                  ColumnHeader:="Mva")>
    Public ReadOnly Property Vat1() As Vat
        Get
            ' The first read fetches the Vat from the cache by mVat1ID and hooks its IdChanged, so
            ' a later ID change on this Vat marks the group changed and revalidates it through
            ' ChildrenIdChanged.
            If mVat1 Is Nothing Then
                mVat1 = Cache(Of Vat).GetID(mVat1ID)
                AddHandler mVat1.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mVat1
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                  ColumnWidth:=75,
                  ColumnHeader:="Salgskonto")>
    Public Property Account() As Integer
        Get
            Return mAccount
        End Get
        Set(value As Integer)
            If ChangeProperty(mAccount, value) Then
                OnPropertyChange("Account")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Object,
                  ColumnWidth:=100,
                  ColumnHeader:="Alternativ mva")>
    Public ReadOnly Property Vat2() As Vat
        Get
            ' Same lazy load and IdChanged hook as Vat1, using mVat2ID.
            If mVat2 Is Nothing Then
                mVat2 = Cache(Of Vat).GetID(mVat2ID)
                AddHandler mVat2.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mVat2
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                  ColumnWidth:=75,
                  ColumnHeader:="Alternativ salgskonto")>
    Public Property Account2() As Integer
        Get
            Return mAccount2
        End Get
        Set(value As Integer)
            If ChangeProperty(mAccount2, value) Then
                OnPropertyChange("Account2")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                   ColumnWidth:=75,
                   ColumnHeader:="Fri salgskonto")>
    Public Property FreeAccount() As Integer
        Get
            Return mFreeAccount
        End Get
        Set(value As Integer)
            If ChangeProperty(mFreeAccount, value) Then
                OnPropertyChange("FreeAccount")
                ValidateMe()
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                    ColumnWidth:=75,
                    ColumnHeader:="Fri mva kode")>
    Public Property FreeVatCode() As String
        Get
            Return mFreeVatCode
        End Get
        Set(value As String)
            ' No ValidateMe here: no rule in ValidateMe depends on FreeVatCode or
            ' PredefinedBasicID.
            If ChangeProperty(mFreeVatCode, value) Then
                OnPropertyChange("FreeVatCode")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.List,
                        ColumnWidth:=100,
                        ColumnHeader:="Ekstraføringer")>
    Public ReadOnly Property PostingGroupLines As SmartList(Of PostingGroupLine)
        Get
            ' The list is created with this group as owner; its change and validity events feed
            ' PostingGroupLinesIsChanged and PostingGroupLinesIsValid, so edits to lines mark the
            ' group changed and refresh the PostingGroupLines rule.
            If mPostingGroupLines Is Nothing Then
                mPostingGroupLines = New SmartList(Of PostingGroupLine)(Me)
                AddHandler mPostingGroupLines.IsChangedChanged, AddressOf PostingGroupLinesIsChanged
                AddHandler mPostingGroupLines.IsValidChanged, AddressOf PostingGroupLinesIsValid
            End If
            Return mPostingGroupLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text,
                   ColumnWidth:=100,
                    ColumnHeader:="Kode i SAF-T fil")>
    Public Property PredefinedBasicID() As String
        Get
            Return mPredefinedBasicID
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mPredefinedBasicID, value) Then
                OnPropertyChange("PredefinedBasicID")
            End If
        End Set
    End Property


#End Region

#Region " Shared Functions "

    ''' <summary>
    ''' Adds VAT on the chosen base to the net price. Example: net 100, 25 percent, SalesAmount
    ''' gives 100 + 100 * 25 / 100 = 125.
    ''' </summary>
    Public Shared Function ToVatPrice(NetPrice As Decimal, VatPercentage As Decimal, VatBase As VatBase, Cost As Decimal) As Decimal
        Return NetPrice + GetVatBase(NetPrice, Cost, VatBase) * VatPercentage / 100
    End Function

    ''' <summary>
    ''' Same as the shared overload, but the percentage comes from GetPercentage, so it is 0 unless
    ''' both the caller's VatTax and this group's VatTax are True.
    ''' </summary>
    Public Function ToVatPrice(NetPrice As Decimal, VatTax As Boolean, ReducedTax As Boolean, VatBase As VatBase, Cost As Decimal) As Decimal
        Return NetPrice + GetVatAmount(NetPrice, VatTax, ReducedTax, VatBase, Cost)
    End Function

    ''' <summary>
    ''' Inverse of ToVatPrice for this group's percentage; the three cases solve price = net + VAT
    ''' for net under each base.
    ''' </summary>
    Public Function ToNetPrice(Price As Decimal, VatTax As Boolean, ReducedTax As Boolean, VatBase As VatBase, Cost As Decimal) As Decimal
        Dim result As Decimal

        Dim Percentage As Decimal = GetPercentage(VatTax, ReducedTax)

        Select Case VatBase
            Case VatBase.SalesAmount
                ' Example: price 125 at 25 percent gives 100 * 125 / 125 = 100.
                result = 100 * Price / (100 + Percentage)
            Case VatBase.Cost
                ' With VAT on cost, the VAT amount does not depend on the net price, so it is
                ' subtracted directly. Example: price 125, cost 80, 25 percent gives 125 - 20 =
                ' 105.
                result = Price - (Cost * Percentage / 100)
            Case VatBase.Contribution
                ' A cost larger in size than the price is treated as no margin and no VAT, so the
                ' price is returned unchanged. This compares against the VAT-inclusive price,
                ' whereas GetVatBase compares against the net price.
                If Math.Abs(Cost) > Math.Abs(Price) Then
                    result = Price
                Else
                    ' Solves price = net + (net - cost) * p / 100. Example: price 125, cost 25, 25
                    ' percent gives (12500 + 625) / 125 = 105; check: (105 - 25) * 0.25 = 20 and
                    ' 105 + 20 = 125.
                    result = (100 * Price + Percentage * Cost) / (100 + Percentage)
                End If
        End Select
        Return result
    End Function


    ''' <summary>
    ''' Shared form of ToNetPrice taking the percentage directly; the three formulas are identical
    ''' to the instance overload.
    ''' </summary>
    Public Shared Function ToNetPrice(price As Decimal, vatPercentage As Decimal, vatBase As VatBase, cost As Decimal) As Decimal
        Dim result As Decimal

        Select Case vatBase
            Case VatBase.SalesAmount
                result = 100 * price / (100 + vatPercentage)
            Case VatBase.Cost
                result = price - (cost * vatPercentage / 100)
            Case VatBase.Contribution
                If Math.Abs(cost) > Math.Abs(price) Then
                    result = price
                Else
                    result = (100 * price + vatPercentage * cost) / (100 + vatPercentage)
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' VAT amount only, without the net price. Example: Cost base, cost 80, 25 percent gives 80 *
    ''' 25 / 100 = 20.
    ''' </summary>
    Public Shared Function GetVatAmount(NetPrice As Decimal, VatPercentage As Decimal, VatBase As VatBase, Cost As Decimal) As Decimal
        Return GetVatBase(NetPrice, Cost, VatBase) * VatPercentage / 100
    End Function


    ''' <summary>
    ''' Same as the shared overload with the percentage chosen by GetPercentage from this group's
    ''' Vat setup.
    ''' </summary>
    Public Function GetVatAmount(NetPrice As Decimal, VatTax As Boolean, ReducedTax As Boolean, VatBase As VatBase, Cost As Decimal) As Decimal
        Return GetVatBase(NetPrice, Cost, VatBase) * GetPercentage(VatTax, ReducedTax) / 100
    End Function

#End Region

#Region " Public Subroutines and Functions "

    ''' <summary>
    ''' Picks the amount VAT is charged on. Contribution example: net 100, cost 60 gives 40; net 50,
    ''' cost 60 gives 0, since the size of the cost exceeds the net. Any VatBase value outside the
    ''' three cases returns 0.
    ''' </summary>
    Public Shared Function GetVatBase(NetPrice As Decimal, Cost As Decimal, VatBase As VatBase) As Decimal
        Dim result As Decimal
        Select Case VatBase
            Case VatBase.SalesAmount
                result = NetPrice
            Case VatBase.Cost
                result = Cost
            Case VatBase.Contribution
                'Hvis bruttofortjenesten er mindre en 0 sier regelverket at mva ikke skal legges til. 
                If Math.Abs(Cost) > Math.Abs(NetPrice) Then result = 0 Else result = NetPrice - Cost
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Returns 0 unless both the caller's flag and the group's own mVatTax are True; otherwise
    ''' Vat1's rate is used, or Vat2's when a reduced rate is requested.
    ''' </summary>
    Public Function GetPercentage(VatTax As Boolean, ReducedTax As Boolean) As Decimal
        Dim Percentage As Decimal


        If VatTax Then
            If mVatTax Then


                If ReducedTax Then
                    ' A reduced rate falls back to Vat1 when no alternative Vat ID is set, so
                    ' callers always get a rate while the group is liable. This checks mVat2ID
                    ' only, not a loaded mVat2 object.
                    If mVat2ID > 0 Then
                        Percentage = Vat2.Percentage
                    Else
                        Percentage = Vat1.Percentage
                    End If
                Else
                    Percentage = Vat1.Percentage
                End If
            Else
                Percentage = 0
            End If
        Else
            Percentage = 0
        End If

        Return Percentage
    End Function

    ''' <summary>
    ''' Same lookup as GetAccount, but the accounts come from the caller and failures return -1
    ''' instead of throwing. Rate 0 returns the given FreeAccount.
    ''' </summary>
    Public Function GetVatLevel(VatPercentage As Decimal, FreeAccount As Integer, Account1 As Integer, Account2 As Integer) As Integer

        If VatPercentage = 0 Then
            Return FreeAccount ' vil innebære at du har mer enn en gruppe for fritt salg.
        Else
            ' An exact match on the group's own rates is only tried when the group is liable;
            ' otherwise the closest-rate search below decides.
            If VatTax Then
                If Vat1.Percentage = VatPercentage Then Return Account1
                If Vat2.Percentage = VatPercentage Then Return Account2
            End If

            Dim foundVat As Vat
            ' Uses the cached Vat list when the cache is set up, otherwise a SmartList(Of Vat)
            ' constructed with True.
            If Cache(Of Vat).IsDefined Then
                foundVat = GetClosestVat(Cache(Of Vat).GetItems, VatPercentage)
            Else
                foundVat = GetClosestVat(New SmartList(Of Vat)(True), VatPercentage)
            End If

            ' The closest rate counts only if it is one of this group's two Vats, compared by ID.
            ' Example: group rates 25 and 15, request 24 gives the closest rate 25 and Account1
            ' when that Vat is Vat1.
            If foundVat Is Nothing Then
                Return -1
            ElseIf Vat1.ID = foundVat.ID Then
                Return Account1
            ElseIf Vat2.ID = foundVat.ID Then
                Return Account2
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves a sales account for a percentage: 0 gives FreeAccount, an exact match on Vat1 or
    ''' Vat2 gives Account or Account2, otherwise the closest configured rate is used.
    ''' </summary>
    Public Function GetAccount(VatPercentage As Decimal) As Integer
        If VatPercentage = 0 Then
            Return FreeAccount ' vil innebære at du har mer enn en gruppe for fritt salg.
        Else
            If VatTax Then
                If Vat1.Percentage = VatPercentage Then Return Account
                If Vat2.Percentage = VatPercentage Then Return Account2
            End If

            Dim foundVat As Vat
            If Cache(Of Vat).IsDefined Then
                foundVat = GetClosestVat(Cache(Of Vat).GetItems, VatPercentage)
            Else
                foundVat = GetClosestVat(New SmartList(Of Vat)(True), VatPercentage)
            End If
            If foundVat Is Nothing Then
                Throw New WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
            ElseIf Vat1.ID = foundVat.ID Then
                Return Account
            ElseIf Vat2.ID = foundVat.ID Then
                Return Account2
            Else
                ' When the closest rate belongs to neither of this group's Vats, that Vat's own
                ' SalesAccount is the fallback; a zero there throws rather than posting to account
                ' 0.
                If foundVat.SalesAccount = 0 Then
                    Throw New WarningException("Hovedgruppe " & Name & " inneholder ikke mvasats " & VatPercentage &
                                               ". Den ble funnet i oppsett, men der var det ikke definert noen tilbakefallskonto for å føre salget på.")
                End If
                Return foundVat.SalesAccount
            End If
        End If
    End Function

    ''' <summary>
    ''' Linear scan that returns the first exact match at once, otherwise the nearest rate. Example:
    ''' rates 25, 15, 12 and request 14 give differences 11, 1, 2, so 15 is returned. Ties keep the
    ''' earlier Vat because the comparison is strict.
    ''' </summary>
    Public Shared Function GetClosestVat(vats As IEnumerable(Of Vat), percentage As Decimal) As Vat
        '-*- Pseudokode -*-
        'Sett første mvasats som beste forslag
        'For hver enkelt sats
        '   Dersom den er eksakt riktig returneres den
        '   Dersen den er nærmere en forrige forslag sett denne som nærmeste.
        'Returner nærmeste

        If vats Is Nothing Then
            Return Nothing
        End If

        Using iterator As IEnumerator(Of Vat) =
            vats.GetEnumerator

            ' An empty sequence gives Nothing, the same as a Nothing argument; callers turn
            ' Nothing into -1 or a WarningException.
            If iterator.MoveNext = False Then
                Return Nothing
            End If

            If iterator.Current.Percentage = percentage Then
                Return iterator.Current
            End If

            Dim closestVat As Vat = iterator.Current

            While iterator.MoveNext
                If iterator.Current.Percentage = percentage Then Return iterator.Current
                ' The first element was already checked for an exact match before the loop, so
                ' only later elements need the test inside it.
                If Math.Abs(iterator.Current.Percentage - percentage) < Math.Abs(closestVat.Percentage - percentage) Then
                    closestVat = iterator.Current
                End If
            End While
            Return closestVat
        End Using
    End Function

    ''' <summary>
    ''' Returns the VAT posting account (AccountSale) rather than the sales account; rate 0 gives 0,
    ''' meaning no VAT posting.
    ''' </summary>
    Public Function GetVatAccount(VatPercentage As Decimal) As Integer
        If VatPercentage = 0 Then
            Return 0
        Else
            If VatTax Then
                If Vat1.Percentage = VatPercentage Then Return Vat1.AccountSale
                If Vat2.Percentage = VatPercentage Then Return Vat2.AccountSale
            End If

            Dim foundVat As Vat
            If Cache(Of Vat).IsDefined Then
                foundVat = GetClosestVat(Cache(Of Vat).GetItems, VatPercentage)
            Else
                foundVat = GetClosestVat(New SmartList(Of Vat)(True), VatPercentage)
            End If
            If foundVat Is Nothing Then
                Throw New WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
            ElseIf foundVat.AccountSale = 0 Then
                Throw New WarningException("Mvasatsen " & VatPercentage & " har 0 som konto i oppsett")
            Else
                Return foundVat.AccountSale
            End If
        End If
    End Function

    ''' <summary>
    ''' Same lookup order as GetVatAccount, returning the Vat ID; rate 0 gives 0, and a closest-rate
    ''' result is accepted whichever Vat it is.
    ''' </summary>
    Public Function GetVatID(VatPercentage As Decimal) As Integer
        If VatPercentage = 0 Then
            Return 0
        Else
            If VatTax Then
                If Vat1.Percentage = VatPercentage Then Return Vat1.ID
                If Vat2.Percentage = VatPercentage Then Return Vat2.ID
            End If

            Dim foundVat As Vat
            If Cache(Of Vat).IsDefined Then
                foundVat = GetClosestVat(Cache(Of Vat).GetItems, VatPercentage)
            Else
                foundVat = GetClosestVat(New SmartList(Of Vat)(True), VatPercentage)
            End If
            If foundVat Is Nothing Then
                Throw New WarningException("Finner ikke mvasats " & VatPercentage & " i mva oppsettet")
            Else
                Return foundVat.ID
            End If
        End If
    End Function

    ''' <summary>
    ''' True only for a liable group that has an alternative Vat set, whether held as an object or
    ''' an ID.
    ''' </summary>
    Public Function AlternativeVatDefined() As Boolean
        Return VatTax AndAlso ISNullID(mVat2, mVat2ID) > 0
    End Function

    ''' <summary>
    ''' The percentage argument plays no part; the lazily created PostingGroupLines list is
    ''' returned.
    ''' </summary>
    Public Function GetPostingLines(VatPercentage As Decimal) As SmartList(Of PostingGroupLine)
        Return PostingGroupLines
    End Function


#End Region

#Region "Protected Subroutines and Functions"

    ''' <summary>
    ''' Opens SqlCon if needed and closes it in Finally, so the connection is closed whether the
    ''' delete succeeds or throws.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If

        Dim cmd As SqlCommand = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("PostingGroupID", mID)
        cmd.CommandText = "Delete from PostingGroups where PostingGroupID=@PostingGroupID"

        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' Error 547 is mapped to the localized foreign-key message naming this group and the
            ' table taken from the error text; any other SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                                         mName,
                                                         Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one row into this object. With no reader, a query is built and run here; with a
    ''' caller's reader, its next row is read, so a caller can fill several objects from one result
    ''' set by passing CloseReader False.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader,
                                         ByVal Filter As String,
                                         ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand

            cmd = SqlCon.CreateCommand

            cmd.CommandText = "Select PostingGroupID, Name, VatTax, Vat1ID, Account, Vat2ID, Account2, FreeAccount, FreeVatCode, PredefinedBasicID " &
                              "from PostingGroups"

            ' The filter is appended to the SQL text as given, so callers must pass a valid
            ' condition such as PostingGroupID=5.
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            ' CloseConnection makes closing this reader also close SqlCon, so no separate close is
            ' needed on either branch below.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        ' Column reads are by ordinal, so the order in the Select list above must match indexes 0
        ' to 9.
        If SqlReader.Read Then
            ' Recording whether the ID changed lets IdChanged be raised once, after every field is
            ' filled.
            Dim idChange As Boolean = ChangeProperty(mID, SqlReader.GetInt32(0))

            mName = IsNull(SqlReader(1), String.Empty)
            mVatTax = IsNull(SqlReader(2), True)
            mVat1ID = IsNull(SqlReader(3), 0)
            mAccount = IsNull(SqlReader(4), 0)
            mVat2ID = IsNull(SqlReader(5), 0)
            mAccount2 = IsNull(SqlReader(6), 0)
            mFreeAccount = IsNull(SqlReader(7), 0)
            mFreeVatCode = IsNull(SqlReader(8), String.Empty)

            mPredefinedBasicID = SqlReader.GetString(9)

            If CloseReader Then
                SqlReader.Close()
            End If

            ' Existing Vat objects get the new ID rather than being replaced, so handlers hooked
            ' by Vat1/Vat2 stay attached.
            If mVat1 IsNot Nothing Then
                mVat1.ID = mVat1ID
            End If
            If mVat2 IsNot Nothing Then
                mVat2.ID = mVat2ID
            End If
            '------------------------------------------------------------------
            'Fyller inn fra underlaget om det forekommer
            '------------------------------------------------------------------
            If mPostingGroupLines IsNot Nothing Then
                ' Refilling the lines may raise their change events; setting the state to
                ' Unchanged and SetIsChanged(False) afterwards resets what those events set.
                mPostingGroupLines.Fill(Me)
            End If

            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)

            ValidateMe()
            SetIsChanged(False)
            If idChange Then OnIdChanged()
            ' One notification with an empty name is sent instead of one per field.
            OnPropertyChange(String.Empty)

            Return True
        Else
            ' No row: the reader is closed and False returned, which makes the ID constructor fall
            ' back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Defaults leave Vat1 and both accounts at 0 with VatTax True, so ValidateMe marks a new group
    ''' invalid until Name, Vat1, Account and FreeAccount are set.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PostingGroupID"
        mVatTax = True
        mName = String.Empty
        mFreeVatCode = String.Empty
        ' Same default as ClearMe uses; keep the two in step.
        mPredefinedBasicID = "04003"
        ValidateMe()
    End Sub

    Protected Overrides Sub ClearMe()
        mVatTax = True
        mName = String.Empty
        mVat1ID = 0
        ' Vat objects are cleared in place instead of dropped, keeping the IdChanged handlers
        ' already attached to them.
        If mVat1 IsNot Nothing Then
            mVat1.Clear()
        End If
        mAccount = 0
        mVat2ID = 0
        If mVat2 IsNot Nothing Then
            mVat2.Clear()
        End If
        mAccount2 = 0
        mFreeAccount = 0
        mFreeVatCode = String.Empty
        mPredefinedBasicID = "04003"
        If mPostingGroupLines IsNot Nothing Then
            mPostingGroupLines.Clear()
        End If
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Inserts when mID is 0, otherwise updates by ID; an invalid group is never written and throws
    ''' with the current rule messages instead.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid = True Then
            Dim cmd As SqlCommand

            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If

            cmd = SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("VatTax", mVatTax)
            cmd.Parameters.AddWithValue("Vat1ID", IsNullIDDB(mVat1, mVat1ID))
            cmd.Parameters.AddWithValue("Account", mAccount)
            cmd.Parameters.AddWithValue("Vat2ID", IsNullIDDB(mVat2, mVat2ID))
            cmd.Parameters.AddWithValue("Account2", mAccount2)
            cmd.Parameters.AddWithValue("FreeAccount", mFreeAccount)
            cmd.Parameters.AddWithValue("FreeVatCode", mFreeVatCode)
            cmd.Parameters.AddWithValue("PredefinedBasicID", mPredefinedBasicID)
            ' The OUTPUT clause returns the new identity, which ExecuteScalar reads and stores in
            ' mID before IdChanged is raised.
            If mID = 0 Then
                cmd.CommandText = "Insert into PostingGroups " &
                                  "(Name, VatTax, Vat1ID, Account, Vat2ID, Account2, FreeAccount, FreeVatCode, PredefinedBasicID) " &
                                  "output inserted.PostingGroupID " &
                                  "values " &
                                  "(@Name, @VatTax, @Vat1ID, @Account, @Vat2ID, @Account2, @FreeAccount, @FreeVatCode, @PredefinedBasicID)"
                ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("PostingGroupID", mID)
                cmd.CommandText = "Update PostingGroups set " &
                                  "Name=@Name, " &
                                  "VatTax=@VatTax, " &
                                  "Vat1ID=@Vat1ID, " &
                                  "Account=@Account, " &
                                  "Vat2ID=@Vat2ID, " &
                                  "Account2=@Account2, " &
                                  "FreeAccount=@FreeAccount, " &
                                  "FreeVatCode=@FreeVatCode, " &
                                  "PredefinedBasicID=@PredefinedBasicID " &
                                  "where PostingGroupID=@PostingGroupID"
                cmd.ExecuteNonQuery()
            End If
            ' The lines are told to accept their changes only after the group row itself has been
            ' written.
            SqlCon.Close()
            If mPostingGroupLines IsNot Nothing Then
                mPostingGroupLines.AcceptChanges()
            End If
        Else
            Throw New WarningException("Hovedgruppe er ikke gyldig" & ControlChars.NewLine &
                                       mError)
        End If
    End Sub

    ''' <summary>
    ''' Each rule adds or removes its own key, so calling this repeatedly is idempotent and a fixed
    ''' field drops its message on the next run.
    ''' </summary>
    Protected Sub ValidateMe()
        If mName = String.Empty Then
            mRules("Name") = "Navn kan ikke være blankt."
        Else
            mRules.Remove("Name")
        End If
        ' The VAT rules apply only to liable groups; for a non-liable group their keys are removed
        ' so stale messages do not keep it invalid.
        If mVatTax Then
            If ISNullID(mVat1, mVat1ID) = 0 Then
                mRules("Vat1.ID") = "Når varen er pliktig kan ikke standard " &
                                              "mvasats være blank."
            Else
                mRules.Remove("Vat1.ID")
            End If
            If mAccount < 1 Then
                mRules("Account") = "Du må angi pliktig salgskonto"
            Else
                mRules.Remove("Account")
            End If
            ' Account2 is required only when an alternative Vat is set. Example: Vat2 ID 3 with
            ' Account2 0 adds the rule; Vat2 ID 0 removes it.
            If ISNullID(mVat2, mVat2ID) <> 0 AndAlso mAccount2 < 1 Then
                mRules("Account2") = "Du må angi salgskonto for alternativ mva."
            Else
                mRules.Remove("Account2")
            End If
        Else
            mRules.Remove("Vat1.ID")
            mRules.Remove("Account")
            mRules.Remove("Account2")
        End If

        ' FreeAccount is required whether or not the group is liable, since rate 0 always resolves
        ' to it.
        If mFreeAccount < 1 Then
            mRules("FreeAccount") = "Må angi salgskonto ved fritt salg."
        Else
            mRules.Remove("FreeAccount")
        End If

        ' Only a loaded list can break this rule; lines never accessed count as valid.
        If mPostingGroupLines IsNot Nothing AndAlso mPostingGroupLines.IsValid = False Then
            mRules("PostingGroupLines") = "Noe er galt med en av posteringslinjene"
        Else
            mRules.Remove("PostingGroupLines")
        End If

        CheckRules()
    End Sub
    ''' <summary>
    ''' Joins all messages with newlines into mError and sets the valid flag to match whether any
    ''' rule is present.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim aStrArr(mRules.Count - 1) As String
            mRules.Values.CopyTo(aStrArr, 0)
            Dim errors As String = Join(aStrArr, ControlChars.NewLine)
            ' The Error notification fires only when the joined text actually differs.
            If mError <> errors Then
                mError = errors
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
    ''' <summary>
    ''' Any change in the lines counts as a change to the group, so the group is saved as updated.
    ''' </summary>
    Protected Sub PostingGroupLinesIsChanged(sender As Object,
                                             e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Updated)
    End Sub

    ''' <summary>
    ''' Reruns every rule so the PostingGroupLines entry follows the list's validity.
    ''' </summary>
    Protected Sub PostingGroupLinesIsValid(sender As Object,
                                           e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

#End Region

#Region "IDataErrorInfo"
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Looks up a single rule message by key; a property without a broken rule returns an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            If mRules.ContainsKey(columnName) Then
                Return mRules(columnName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region " Child Id Changed "
    ''' <summary>
    ''' A Vat ID change affects the Vat1.ID and Account2 rules, so the group is marked changed and
    ''' updated and then revalidated.
    ''' </summary>
    Protected Sub ChildrenIdChanged(sender As Object, e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Updated)
        ValidateMe()
    End Sub

#End Region

#Region " IComparable "

    ''' <summary>
    ''' Orders groups by name using String.CompareTo; obj must be a PostingGroup.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim b As PostingGroup = DirectCast(obj, PostingGroup)
        Return mName.CompareTo(b.mName)
    End Function

    Public Overrides Function ToString() As String
        Return mName
    End Function

#End Region


End Class
