Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

Public Class DepositPayment
    Inherits ObjectBase
    Implements IChild

    ''' <summary>
    ''' Metode for å initiere et tomt depositPaymentobjekt
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Konstruktør for å returnere et depositpamentobjekt med gitt ID
    ''' </summary>
    ''' <param name="ID">ID for innskuddet som skal hentes</param>
    Public Sub New(ByVal ID As Integer)
        Dim Reader As SqlDataReader = Nothing
        ' With ID 0 no query runs. If no row matches, the object falls through to Init() and stays
        ' empty, not loaded.
        If ID <> 0 AndAlso Me.FetchMe(Reader, "DepositPaymentID=" & ID, True) Then Exit Sub

        Init()
    End Sub


    ''' <summary>
    ''' Konstruktør for å returnere et betalingsobjekt uten at det blir hentet data
    ''' som da blir funnet ved å kalle FetchMe. 
    ''' </summary>
    Public Sub New(ByVal Deposit As Deposit)
        Init()
        mDeposit = Deposit
    End Sub


    ''' <summary>
    ''' Konstruktør for å returnere et nytt objekt med oppgitte verdier. 
    ''' </summary>
    ''' <param name="DepositPaymentType">Betalingstypenummer</param>
    ''' <param name="Amount">Beløp</param>
    ''' <param name="Deposit">Innskuddsobjekt på innskuddet betalingen hører til</param>
    ''' <remarks>For å legge til en depositpayment på et innskudd
    ''' bør en i steden bruke "Public Sub AddDepositPayment(ByVal DepositPaymentType As Integer, ByVal Amount As Decimal)"
    ''' i deposit objektet. Dette for å unngå at depositPaymenten skal bli forsøkt lagret uten at innskuddet er lagret</remarks>
    Public Sub New(ByVal DepositPaymentType As Integer, ByVal Amount As Decimal, ByVal Deposit As Deposit)
        Me.New(DepositPaymentType, Deposit, Amount, String.Empty, 0, 0)
    End Sub


    ''' <summary>
    ''' Konstruktør for å returnere et nytt objekt med oppgitte verdier. 
    ''' </summary>
    ''' <param name="DepositPaymentType">Betalingstypenummer</param>
    ''' <param name="Amount">Beløp</param>
    ''' <param name="Deposit">Innskuddsobjekt på innskuddet betalingen hører til</param>
    ''' <remarks>For å legge til en depositpayment på et innskudd
    ''' bør en i steden bruke "Public Sub AddDepositPayment(ByVal DepositPaymentType As Integer, ByVal Amount As Decimal)"
    ''' i deposit objektet. Dette for å unngå at depositPaymenten skal bli forsøkt lagret uten at innskuddet er lagret</remarks>
    Public Sub New(ByVal DepositPaymentType As Integer, ByVal Deposit As Deposit, ByVal Amount As Decimal, ByVal StringRef As String, ByVal IntRef As Integer, Optional Tip As Decimal = 0D)
        Init()
        mDepositPaymentType = DepositPaymentType
        mAmount = Amount
        mDeposit = Deposit
        mIntRef = IntRef
        mStringRef = StringRef
        mTip = Tip
        ' New payments start as changed so that a later save writes them even if no property is
        ' set afterwards.
        SetIsChanged(True)
    End Sub

#Region "Private variables"
    Private mStringRef As String
    Private mIntRef As Integer
    Private mDepositPaymentType As Integer
    Private mAmount As Decimal
    Private mITUCard As ITUCard
    Private mDeposit As Deposit
    Private mDepositID As Integer
    Private mTip As Decimal

#End Region

#Region "PublicFunctions"

#Region "Properties"

    Public Property DepositPaymentType() As Integer
        Get
            Return mDepositPaymentType
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mDepositPaymentType, Value) Then
                ' A card that is already cached is reloaded for the new type code. Without this,
                ' Name would keep returning the old card's name.
                If mITUCard IsNot Nothing Then mITUCard.Fetch("BBSID=" & mDepositPaymentType)
                OnPropertyChange("DepositPaymentType")
                ' Name is derived from the type code, so it changes whenever the type does.
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returnerer og setter beløpet som er betalt
    ''' </summary>
    <ALTALIOAttribute(0, "n", 70, "Beløp")>
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mAmount, Value) Then
                OnPropertyChange("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returnerer navnet til betalingstypen
    ''' </summary>
    <ALTALIOAttribute(0, "", 100, "Type")>
    Public ReadOnly Property Name() As String
        Get
            Select Case mDepositPaymentType
                Case -13
                    Return "Mobil"
                Case -12
                    Return "Satt på rom"
                Case -11
                    Return "Tilgodelapp " & mStringRef
                Case -10
                    Return "Gavekort " & mStringRef
                Case -9
                    Return "Avrunding"
                Case -4
                    Return "Sjekk/remisse"
                Case -3
                    Return "Gavekort " & mStringRef
                Case -2
                    ' For type -2 the reference shown is the number. For -10 and -11 it is the
                    ' text, so both references matter when building names.
                    If mIntRef <> 0 Then
                        Return "Tilgodelapp " & mIntRef
                    Else
                        Return "Tilgodelapp"
                    End If
                Case -1
                    Return "Kontant"
                Case 0
                    Return "Uspes. bankkort"
                ' Positive type codes are looked up as an ITUCard. The card is created on first
                ' use and then cached in mITUCard.
                Case Else
                    If mITUCard Is Nothing Then
                        mITUCard = New ITUCard(mDepositPaymentType, True)
                    End If

                    Return mITUCard.Name
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Retunerer den informasjonen som gjelder betalinger (innskudd)
    ''' </summary>
    <ALTALIOAttribute(2, "", 100, "Innbetaling")>
    Public ReadOnly Property Deposit() As Deposit
        Get
            If mDeposit Is Nothing Then
                ' Objects loaded from the database hold only mDepositID. The Deposit is then
                ' fetched on first access and cached.
                mDeposit = New Deposit(mDepositID)
            End If
            Return mDeposit
        End Get
    End Property

    ''' <summary>
    ''' Retunerer og setter tekstreferanse
    ''' </summary>
    <ALTALIOAttribute(0, "", 100, "Tekstreferanse")>
    Public Property StringRef() As String
        Get
            Return mStringRef
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mStringRef, Value) Then
                OnPropertyChange("StringRef")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Retunerer og setter talltreferanse
    ''' </summary>
    <ALTALIOAttribute(0, "", 100, "Tallreferanse")>
    Public Property IntRef() As Integer
        Get
            Return mIntRef
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mIntRef, Value) Then
                OnPropertyChange("IntRef")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hent ut eller sett tips
    ''' </summary>
    <ALTALIOAttribute(0, "", 100, "Tips")>
    Public Property Tip As Decimal
        Get
            Return mTip
        End Get
        Set(value As Decimal)
            If ChangeProperty(mTip, value) Then
                OnPropertyChange("Tip")
            End If
        End Set
    End Property


#End Region
#End Region

#Region "Protected FUnctions"

    ''' <summary>
    ''' Rydder alle verdiene i objektet
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mDepositPaymentType = 0
        mAmount = 0
        mTip = 0
        mIntRef = 0
        mStringRef = String.Empty
        ' The deposit link is kept, so a cleared payment still belongs to the same deposit.
        If mITUCard IsNot Nothing Then mITUCard.Clear()
    End Sub

    ''' <summary>
    ''' Sletter en gitt Betaling og betalingsmetoden
    ''' </summary>
    ''' <remarks>Det er brukeren sitt ansvar å sikre at betalingsobjektene er koblet fra db for å forhindre sletting.</remarks>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Com As SqlCommand = SqlCon.CreateCommand
        Com.Parameters.AddWithValue("DepositPaymentID", mID)
        Com.CommandText = "delete from DepositPayments where DepositPaymentID=@DepositPaymentID"

        Try
            Com.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a warning that
            ' names the referencing table. Other errors are rethrown unchanged.
            If ex.Number = 547 Then 'Foreign key violation
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' The connection is closed whether or not the delete succeeds.
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Henter data for det nåværende objektet.
    ''' </summary>
    ''' <returns>True hvis informasjonen ble funnet</returns>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        ' A reader passed in by the caller is reused, not replaced. Fill relies on this so each
        ' call reads the next row of one shared result set.
        If SqlReader Is Nothing Then
            Dim Com As SqlCommand = SqlCon.CreateCommand
            Com.CommandText = "Select DepositPaymentID, DepositPaymentType, Amount, DepositID, IntRef, StringRef, Tip from DepositPayments"
            If Filter <> "" Then Com.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = Com.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read() Then
            mID = SqlReader.GetInt32(0)
            mDepositPaymentType = SqlReader.GetInt32(1)
            mAmount = SqlReader.GetDecimal(2)
            mDepositID = SqlReader.GetInt32(3)
            ' IntRef, StringRef and Tip may be NULL in the table. They map to 0, an empty string
            ' and 0, the same values ClearMe uses.
            If SqlReader.IsDBNull(4) Then
                mIntRef = 0
            Else
                mIntRef = SqlReader.GetInt32(4)
            End If
            If SqlReader.IsDBNull(5) Then
                mStringRef = String.Empty
            Else
                mStringRef = SqlReader.GetString(5)
            End If

            If SqlReader.IsDBNull(6) Then
                mTip = 0
            Else
                mTip = SqlReader.GetDecimal(6)
            End If

            ' When CloseReader is False, the reader stays open so the next call can read the next
            ' row. When no row is left, the reader is closed below in every case.
            If CloseReader Then SqlReader.Close()

            SetObjectState(IObjectBase.ObjectStateEnum.stateLoaded)
            ' A freshly loaded object counts as unchanged even though the fields were set
            ' directly.
            SetIsChanged(False)
            SetIsValid(True)
            OnIdChanged()
            ' An empty property name signals that every property may have changed, so bound views
            ' refresh all fields after a load.
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function


    ''' <summary>
    ''' Forbered objektet for bruk
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "DepositPaymentID"
        ' StringRef starts as an empty string, never Nothing, matching what FetchMe stores for
        ' NULL.
        mStringRef = String.Empty
    End Sub

    ''' <summary>
    ''' Lagrer det nåværende objektet til databasen
    ''' </summary>
    Protected Overrides Sub SaveMe()
        'sjekker hvis betalingen hører til et inskudd

        If ISNullID(mDeposit, mDepositID) <= 0 Then
            ' A payment is never saved without a deposit ID above zero. This holds whether that ID
            ' comes from the object or the stored ID.
            Throw New WarningException("Betalingen hører ikke til noe innskudd")
        End If

        If Not IsValid Then
            Throw New WarningException("Betalingen er ikke gyldig")
        End If

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Com As SqlCommand = SqlCon.CreateCommand
        Com.Parameters.AddWithValue("DepositPaymentType", mDepositPaymentType)
        Com.Parameters.AddWithValue("Amount", mAmount)
        Com.Parameters.AddWithValue("DepositID", ISNullID(mDeposit, mDepositID))
        Com.Parameters.AddWithValue("IntRef", mIntRef)
        Com.Parameters.AddWithValue("StringRef", mStringRef)
        Com.Parameters.AddWithValue("Tip", mTip)

        If mID = 0 Then
            Com.CommandText = "Insert into DepositPayments " & _
                              "(DepositPaymentType, Amount, DepositID, IntRef, StringRef, Tip) output inserted.DepositPaymentID " & _
                              "values " & _
                              "(@DepositPaymentType, @Amount, @DepositID, @IntRef, @StringRef, @Tip)"
            ' The insert returns the new key through OUTPUT, and storing it here makes later saves
            ' take the update path.
            ChangeProperty(mID, Convert.ToInt32(Com.ExecuteScalar()))
            OnIdChanged()
        Else
            ' The ID parameter is only added for updates, because the insert has no use for it.
            Com.Parameters.AddWithValue("DepositPaymentID", mID)
            Com.CommandText = "Update DepositPayments set " & _
                              "DepositPaymentType=@DepositPaymentType, " & _
                              "Amount=@Amount, " & _
                              "DepositID=@DepositID, " & _
                              "IntRef=@IntRef, " & _
                              "StringRef=@StringRef, " & _
                              "Tip=@Tip " & _
                              "where DepositPaymentID=@DepositPaymentID"
            Com.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Denne metoden blir brukt for å opprette depositPayment objekter som er koblet til
    ''' et innskudd.
    ''' </summary>
    ''' <param name="Reader">PELLANOR bruker interne Readere, derfor må denne parameteren sendes inn</param>
    ''' <param name="Parent">Objektet som holder på denne listen (til bruk med Children av typen DepositPayment)</param>
    ''' <returns>Returnerer True om det fantes data, False ellers. </returns>
    ''' <remarks>Fyller inn betalingene som hører til et innskudd. Denne er tiltenkt å bli kalt av objektet Deposit fra funksjonen Fetch</remarks>
    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        ' CloseReader is False so the parent can keep calling fill on the same reader until it
        ' returns False.
        Return FetchMe(Reader, "DepositID=" & Parent.ID, False)
    End Function

End Class
