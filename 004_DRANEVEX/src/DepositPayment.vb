' Holds one payment towards a deposit and reads, inserts, updates and deletes its row in the
' DepositPayments table through SqlCon. Constructors either load a row by ID through FetchMe or
' set the fields directly and mark the object changed. SaveMe then chooses insert or update by
' whether mID is zero. Name turns the payment type into a label: fixed codes from -13 to 0 are
' written in code, and any other code is looked up through an ITUCard. The owning Deposit is built
' lazily from the stored DepositID, and fill lets a parent read its payments row by row from one
' reader.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports DRANEVEX.Terminal
Imports PELLANOR

Public Class DepositPayment
    Inherits ObjectBase
    Implements IChild

    Private mStringRef As String
    Private mIntRef As Integer
    Private mDepositPaymentType As Integer
    Private mAmount As Decimal
    Private mITUCard As ITUCard
    Private mDeposit As Deposit
    Private mDepositID As Integer
    Private mTip As Decimal


    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        ' An ID of zero never touches the database. A fetch that finds no row falls back to Init,
        ' so the object starts empty either way.
        If ID = 0 OrElse Not FetchMe(Nothing, "DepositPaymentID=" & ID, True) Then
            Init()
        End If
    End Sub

    Public Sub New(ByVal Deposit As Deposit)
        MyBase.New()
        Init()
        Me.mDeposit = Deposit
    End Sub

    Public Sub New(ByVal DepositPaymentType As Integer, ByVal Amount As Decimal, ByVal Deposit As Deposit)
        ' Passes an empty StringRef and a zero IntRef. Note that the target overload takes Deposit
        ' before Amount.
        Me.New(DepositPaymentType, Deposit, Amount, String.Empty, 0)
    End Sub

    Public Sub New(ByVal DepositPaymentType As Integer, ByVal Deposit As Deposit, ByVal Amount As Decimal, ByVal StringRef As String, ByVal IntRef As Integer, Optional Tip As Decimal=0)
        Init()
        mDepositPaymentType = DepositPaymentType
        mAmount = Amount
        mDeposit = Deposit
        mIntRef = IntRef
        mStringRef = StringRef
        mTip= Tip
        ' Marks the new payment as changed, while a row loaded by FetchMe is reset to unchanged.
        SetIsChanged(True)

    End Sub

    Public Property DepositPaymentType As Integer
        Get
            Return mDepositPaymentType
        End Get
        Set
            ' The side effects run only when ChangeProperty reports a new value. An already cached
            ' ITUCard is fetched again for the new type so that Name stays in step, and Name is
            ' raised because its label depends on the type.
            If ChangeProperty(mDepositPaymentType, Value) Then
                If mITUCard IsNot Nothing Then mITUCard.Fetch("BBSID=" & mDepositPaymentType)
                OnPropertyChange("DespositPaymentType")
                OnPropertyChange("Name")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 70, "Beløp")>
    Public Property Amount As Decimal
        Get
            Return mAmount
        End Get
        Set
            If ChangeProperty(mAmount, Value) Then OnPropertyChange("Amount")
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.String, "", 100, "Type")>
    Public ReadOnly Property Name As String
        Get
            ' Example: type -2 with IntRef 57 gives "Tilgodelapp 57", and with IntRef 0 it gives
            ' just "Tilgodelapp". Types -3 and -10 both give "Gavekort " followed by StringRef.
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
                    If mIntRef <> 0 Then
                        Return "Tilgodelapp " & mIntRef
                    End If
                    Return "Tilgodelapp"
                Case -1
                    Return "Kontant"
                Case 0
                    Return "Uspes. bankkort"
                Case Else

                    ' Any code not listed above, including unlisted negatives, goes through an
                    ' ITUCard created on first access and then cached for later reads.
                    If mITUCard Is Nothing Then mITUCard = New ITUCard(mDepositPaymentType, True)
                    Return mITUCard.Name
            End Select
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Innbetaling")>
    Public ReadOnly Property Deposit As Deposit
        Get
            ' Built on demand from mDepositID, which FetchMe sets. Payments created with a Deposit
            ' argument already hold it and skip this step.
            If mDeposit Is Nothing Then mDeposit = New Deposit(mDepositID)
            Return mDeposit
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Tekstreferanse")>
    Public Property StringRef As String
        Get
            Return mStringRef
        End Get
        Set
            If ChangeProperty(mStringRef, Value) Then OnPropertyChange("StringRef")
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.String, "", 100, "Tallreferanse")>
    Public Property IntRef As Integer 'Muligens Tilgodelappnr eller lignende
        Get
            Return mIntRef
        End Get
        Set
            If ChangeProperty(mIntRef, Value) Then OnPropertyChange("IntRef")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Tips")>
    Public Property Tip As Decimal
        Get
            Return mTip
        End Get
        Set
            If ChangeProperty(mTip, Value) Then OnPropertyChange("Tip")
        End Set
    End Property


    ''' <summary>
    ''' Only the payment fields are reset. mDeposit and mDepositID are left as they are.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mDepositPaymentType = 0
        mAmount = 0
        mTip = 0
        mIntRef = 0
        mStringRef = String.Empty
        If mITUCard IsNot Nothing Then mITUCard.Clear()
    End Sub

    Protected Overrides Sub DeleteMe()
        ' The connection is closed in the Finally block, whether the delete succeeds or fails.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Command As SqlCommand = SqlCon.CreateCommand

        Command.Parameters.AddWithValue("DepositPaymentID", mID)
        Command.CommandText = "delete from DepositPayments where DepositPaymentID=@DepositPaymentID"
        Try
            Command.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' that names this payment and the table reported in the error message.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Name, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader supplied, it builds the query, appends Filter as raw SQL text and opens a
    ''' reader that closes the connection when the reader closes. With a reader supplied, it only
    ''' reads that reader's next row.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then
            Dim Command As SqlCommand = SqlCon.CreateCommand

            Command.CommandText = "Select DepositPaymentID, DepositPaymentType, Amount, DepositID, IntRef, StringRef, Tip from DepositPayments"
            If Filter <> "" Then Command.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            SqlReader = Command.ExecuteReader(CommandBehavior.CloseConnection)

        End If

        ' The first four columns are read without null checks. A NULL IntRef or Tip becomes 0, and
        ' a NULL StringRef becomes an empty string.
        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mDepositPaymentType = SqlReader.GetInt32(1)
            mAmount = SqlReader.GetDecimal(2)
            mDepositID = SqlReader.GetInt32(3)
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
            ' When CloseReader is False the reader stays open so the caller can read sibling rows.
            ' Once the rows run out, the reader is closed in the Else branch below.
            If CloseReader Then SqlReader.Close()
            ' A loaded row is marked alive, unchanged and valid before listeners are told that the
            ' ID and all properties have changed.
            SetObjectState(IObjectBase.ObjectStateEnum.Alive)
            SetIsChanged(False)
            SetIsValid(True)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        ' Sets the key column name in mSqlId and starts StringRef empty rather than Nothing.
        mSqlId = "DepositPaymentID"
        mStringRef = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        ' Nothing is written unless ISNullID over the cached deposit and the stored ID gives a
        ' positive value, and the payment is also valid. Otherwise a WarningException is raised.
        If ISNullID(mDeposit, mDepositID) > 0 Then
            If Me.IsValid Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim Command As SqlCommand = SqlCon.CreateCommand

                Command.Parameters.AddWithValue("DepositPaymentType", mDepositPaymentType)
                Command.Parameters.AddWithValue("Amount", mAmount)
                Command.Parameters.AddWithValue("DepositID", ISNullID(mDeposit, mDepositID))
                Command.Parameters.AddWithValue("IntRef", mIntRef)
                Command.Parameters.AddWithValue("StringRef", mStringRef)
                Command.Parameters.AddWithValue("Tip", mTip)

                ' A zero mID means the row is new. The insert returns the generated key through
                ' OUTPUT inserted.DepositPaymentID, and that key is stored through ChangeProperty
                ' and then announced.
                If mID = 0 Then
                    Command.CommandText = "Insert into DepositPayments (DepositPaymentType, Amount, DepositID, IntRef, StringRef, Tip) output inserted.DepositPaymentID values (@DepositPaymentType, @Amount, @DepositID, @IntRef, @StringRef, @Tip)"
                    ChangeProperty(mID, Convert.ToInt32(Command.ExecuteScalar))
                    OnIdChanged()
                Else
                    Command.Parameters.AddWithValue("DepositPaymentID", mID) 'Send med ID til update-statement
                    Command.CommandText = "Update DepositPayments set DepositPaymentType=@DepositPaymentType, Amount=@Amount, DepositID=@DepositID, IntRef=@IntRef, StringRef=@StringRef, Tip=@Tip where DepositPaymentID=@DepositPaymentID"
                    Command.ExecuteNonQuery()
                End If
                SqlCon.Close()
            Else
                Throw New WarningException("Betalingen er ikke gyldig")
            End If
        Else
            Throw New WarningException("Betalingen hører ikke til noe innskudd")
        End If

    End Sub

    ''' <summary>
    ''' When Reader is Nothing, a query for the parent's payments is opened and handed back through
    ''' ByRef, left open for later calls. Each call loads one row and returns False once the rows
    ''' run out.
    ''' </summary>
    Public Function fill(ByRef Reader As SqlDataReader, Parent As IObjectBase) As Boolean Implements IChild.fill
        Return FetchMe(Reader, "DepositID=" & Parent.ID, False)
    End Function

End Class
