' Holds the company settings and guards the next invoice, journal and daily-settlement numbers
' against being set below numbers the database has already used. Each of the five Next…No setters
' stores a value that is equal to or higher than the current one without querying. A lower value
' opens a connection to Database.CurrentDatabase and reads the highest stored number, then either
' stores the value or throws a WarningException. The Name, Name2, Mailing…, Telephone, Telefax and
' CompanyNo setters raise PropertyChanged for data binding. Two private helpers pack and unpack
' the login name and button colours as one tab-separated string.
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class Setup
	Implements INotifyPropertyChanged
	''' <summary>
	''' Backing store for NextWebJournalNo. Unlike the other backing members it is an auto-property,
	''' but it is used the same way.
	''' </summary>
	Private Property mNextWebJournalNo As Integer
	Public Property LoginName As String
	Public Property LoginButtonForeColor As Color
	Public Property LoginButtonBackColor As Color
	Public Property NextInvoiceNo As Integer
		Get
			Return mNextInvoiceNo
		End Get
		Set(Value As Integer)
			' Only a lowering triggers the database check. For example, if the current value is
			' 1000, setting 1200 or 1000 is stored directly and can never fail.
			If Value < mNextInvoiceNo Then
				'need to check for reuse
				Dim myDb As New Data.SqlClient.SqlConnection(Database.CurrentDatabase)
				Dim myCmd As Data.SqlClient.SqlCommand
				Dim iCurrentNextNo As Integer, iFreeNo As Integer
				Dim pValue As Integer
				myDb.Open()
				myCmd = myDb.CreateCommand
				' isnull turns an empty result into 0, so with no type-2 orders any positive value
				' passes the first check.
				myCmd.CommandText = "Select isnull(max(InvoiceNo),0) from orders where ordertype=2"
				iCurrentNextNo = CInt(myCmd.ExecuteScalar)
				pValue = CInt(Value)
				' The value must be strictly above the highest used number. If that number is 950,
				' setting 950 throws and setting 951 goes on to the free-number check.
				If pValue > iCurrentNextNo Then
					' A second floor comes from the highest entry of type 1 in freenos. With 950
					' used and 960 in freenos, setting 955 throws and reports 960, while 961 is
					' stored.
					myCmd.CommandText = "select isnull(max(number),0) from freenos where numbertype=1"
					iFreeNo = CInt(myCmd.ExecuteScalar)
					If pValue > iFreeNo Then
						mNextInvoiceNo = pValue
					Else
						' WarningException comes from System.ComponentModel. The Norwegian text is
						' what the caller can show to the user.
						Throw New WarningException("Siste ledige hull i fakturanummerserien er " & CInt(iFreeNo) & vbNewLine & "Du kan ikke sette til lavere enn det")
					End If
				Else
					Throw New WarningException("Sist brukte fakturanr er " & iCurrentNextNo & vbNewLine & "Du kan ikke sette til lavere enn det")
				End If
			Else
				mNextInvoiceNo = Value
			End If
		End Set
	End Property

	Public Property NextCashSpecificationNo As Integer
		Get
			Return mNextCashSpecificationNo
		End Get
		Set(Value As Integer)
			' Same lowering-only check as NextInvoiceNo, but there is a single floor with no
			' free-number table.
			If Value < mNextCashSpecificationNo Then
				'need to check for reuse
				Dim myDb As New Data.SqlClient.SqlConnection(Database.CurrentDatabase)
				Dim myCmd As Data.SqlClient.SqlCommand
				Dim iCurrentNextNo As Integer
				Dim pValue As Integer
				myDb.Open()
				myCmd = myDb.CreateCommand
				' Top 1 with descending order yields the highest used number. On an empty table
				' ExecuteScalar returns Nothing and CInt turns that into 0, so any positive value
				' is accepted.
				myCmd.CommandText = "Select top 1 CashSpecificationNo from selvifens order by CashSpecificationNo desc"
				iCurrentNextNo = CInt(myCmd.ExecuteScalar)
				pValue = CInt(Value)
				If pValue > iCurrentNextNo Then
					mNextCashSpecificationNo = pValue
				Else
					Throw New WarningException("Sist brukte dagsoppgjørsnr er " & iCurrentNextNo & vbNewLine & "Du kan ikke sette til lavere enn det")
				End If
			Else
				mNextCashSpecificationNo = Value
			End If
		End Set
	End Property

	Public Property NextWebJournalNo As Integer
		Get
			Return mNextWebJournalNo
		End Get
		Set(Value As Integer)
			If Value < mNextWebJournalNo Then
				'need to check for reuse
				Dim myDb As New Data.SqlClient.SqlConnection(Database.CurrentDatabase)
				Dim myCmd As Data.SqlClient.SqlCommand
				Dim iCurrentNextNo As Integer
				Dim pValue As Integer
				myDb.Open()
				myCmd = myDb.CreateCommand
				' The floor is taken from every ordershipments row, with no filter by order type.
				myCmd.CommandText = "Select top 1 JournalNo from ordershipments order by JournalNo desc"
				iCurrentNextNo = CInt(myCmd.ExecuteScalar)
				pValue = CInt(Value)
				If pValue > iCurrentNextNo Then
					mNextWebJournalNo = pValue
				Else
					Throw New WarningException("Sist brukte webjournal er " & iCurrentNextNo & vbNewLine & "Du kan ikke sette til lavere enn det")
				End If
			Else
				mNextWebJournalNo = Value
			End If
		End Set
	End Property


	Public Property NextCashJournalNo As Integer
		Get
			Return mNextCashJournalNo
		End Get
		Set(Value As Integer)
			If Value < mNextCashJournalNo Then
				'need to check for reuse
				Dim myDb As New Data.SqlClient.SqlConnection(Database.CurrentDatabase)
				Dim myCmd As Data.SqlClient.SqlCommand
				Dim iCurrentNextNo As Integer
				Dim pValue As Integer
				myDb.Open()
				myCmd = myDb.CreateCommand
				' Cash and invoice journals share the AccountingJournalNo column, and ordertype 1
				' selects the cash rows. NextInvoiceJournalNo uses ordertype 2, so each series is
				' checked only against its own orders.
				myCmd.CommandText = "Select top 1 AccountingJournalNo from orders where ordertype=1 order by AccountingJournalNo desc"
				iCurrentNextNo = CInt(myCmd.ExecuteScalar)
				pValue = CInt(Value)
				If pValue > iCurrentNextNo Then
					mNextCashJournalNo = pValue
				Else
					Throw New WarningException("Sist brukte Kassejournal er " & iCurrentNextNo & vbNewLine & "Du kan ikke sette til lavere enn det")
				End If
			Else
				mNextCashJournalNo = Value
			End If
		End Set
	End Property

	Public Property NextInvoiceJournalNo As Integer
		Get
			Return mNextInvoiceJournalNo
		End Get
		Set(Value As Integer)
			If Value < mNextInvoiceJournalNo Then
				'need to check for reuse
				Dim myDb As New Data.SqlClient.SqlConnection(Database.CurrentDatabase)
				Dim myCmd As Data.SqlClient.SqlCommand
				Dim iCurrentNextNo As Integer
				Dim pValue As Integer
				myDb.Open()
				myCmd = myDb.CreateCommand
				' The invoice-journal floor counts only ordertype 2 rows. A number used by a cash
				' journal does not block it.
				myCmd.CommandText = "Select top 1 AccountingJournalNo from orders where ordertype=2 order by AccountingJournalNo desc"
				iCurrentNextNo = CInt(myCmd.ExecuteScalar)
				pValue = CInt(Value)
				If pValue > iCurrentNextNo Then
					mNextInvoiceJournalNo = pValue
				Else
					Throw New WarningException("Sist brukte fakturajournal er " & iCurrentNextNo & vbNewLine & "Du kan ikke sette til lavere enn det")
				End If
			Else
				mNextInvoiceJournalNo = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Plain store with no change event and no validation.
	''' </summary>
	Public Property Version As Decimal
		Get
			Return mVersion
		End Get
		Set(ByVal value As Decimal)
			mVersion = value
		End Set
	End Property

	Public Property Name As String
		Get
			Return mName
		End Get
		Set(value As String)
			mName = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
		End Set
	End Property

	Public Property Name2 As String
		Get
			Return mName2
		End Get
		Set(value As String)
			mName2 = value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name2"))
		End Set
	End Property

	Public Property MailingAddress As String
		Get
			Return mMailingAddress
		End Get
		Set(value As String)
			mMailingAddress = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MailingAddress"))
		End Set
	End Property

	Public Property MailingZip As String
		Get
			Return mMailingZip
		End Get
		Set(ByVal Value As String)
			mMailingZip = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MailingZip"))
		End Set
	End Property

	Public Property MailingCity As String
		Get
			Return mMailingCity
		End Get
		Set(ByVal Value As String)
			mMailingCity = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MailingCity"))
		End Set
	End Property

	''' <summary>
	''' The visiting address, zip and city setters raise no PropertyChanged, so controls bound to
	''' them are not told of changes made in code.
	''' </summary>
	Public Property VisitingAddress As String
		Get
			Return mVisitingAddress
		End Get
		Set(ByVal Value As String)
			mVisitingAddress = Value
		End Set
	End Property

	Public Property VisitingZip As String
		Get
			Return mVisitingZip
		End Get
		Set(ByVal Value As String)
			mVisitingZip = Value
		End Set
	End Property

	Public Property VisitingCity As String
		Get
			Return mVisitingCity
		End Get
		Set(ByVal Value As String)
			mVisitingCity = Value
		End Set
	End Property

	Public Property Telephone As String
		Get
			Return mTelephone
		End Get
		Set(ByVal Value As String)
			mTelephone = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Telephone"))
		End Set
	End Property

	Public Property Telefax As String
		Get
			Return mTelefax
		End Get
		Set(ByVal Value As String)
			mTelefax = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Telefax"))
		End Set
	End Property

	Public Property CompanyNo As String
		Get
			Return mCompanyNo
		End Get
		Set(ByVal Value As String)
			mCompanyNo = Value
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CompanyNo"))
		End Set
	End Property
	''' <summary>
	''' The cash customer and the cash and cash-machine accounts are stored as given, with no range
	''' or existence check.
	''' </summary>
	Public Property CashCustomer As Integer
		Get
			Return mCashCustomer
		End Get
		Set(ByVal Value As Integer)
			mCashCustomer = Value
		End Set
	End Property

	Public Property UserCashCustomer As Integer
		Get
			Return mUserCashCustomer
		End Get
		Set(Value As Integer)
			mUserCashCustomer = Value
		End Set
	End Property

	Public Property CashAccount As Integer
		Get
			Return mCashAccount
		End Get
		Set(ByVal Value As Integer)
			mCashAccount = Value
		End Set
	End Property

	Public Property CashMachineAccount As Integer
		Get
			Return mCashMachineAccount
		End Get
		Set(ByVal Value As Integer)
			mCashMachineAccount = Value
		End Set
	End Property

	Public Property CashPrinter As String
		Get
			Return mCashPrinter
		End Get
		Set(ByVal Value As String)
			mCashPrinter = Value
		End Set
	End Property

	''' <summary>
	''' Printer and LabelPrinter are auto-properties and raise no change event.
	''' </summary>
	Public Property Printer As String
	Public Property LabelPrinter As String

	Public Property InvoicePrinter As String
		Get
			Return mInvoicePrinter
		End Get
		Set(ByVal Value As String)
			mInvoicePrinter = Value
		End Set
	End Property

	Public Property PickingListPrinter As String
		Get
			Return mPickingListPrinter
		End Get
		Set(ByVal Value As String)
			mPickingListPrinter = Value
		End Set
	End Property

	''' <summary>
	''' Expects up to three tab-separated parts: login name, back colour, fore colour, with the
	''' colours in HTML form. For example, "Kasse" + Tab + "#FF0000" sets LoginName to Kasse and the
	''' back colour to red, and leaves the fore colour unchanged. A part that FromHtml cannot parse
	''' becomes Color.Empty instead of throwing. A Nothing value fails at Split.
	''' </summary>
	Private Sub SplitStringToLoginNameAndColors(value As String)
		Dim Data() As String = value.Split(ControlChars.Tab)
		LoginName = Data(0)
		' Parts beyond the name are optional. A missing part keeps the colour's previous value
		' rather than clearing it.
		If Data.Count > 1 Then
			Try
				LoginButtonBackColor = Drawing.ColorTranslator.FromHtml(Data(1))
			Catch ex As Exception
				LoginButtonBackColor = Color.Empty
			End Try
		End If
		If Data.Count > 2 Then
			Try
				LoginButtonForeColor = Drawing.ColorTranslator.FromHtml(Data(2))
			Catch ex As Exception
				LoginButtonForeColor = Color.Empty
			End Try
		End If
	End Sub

	Private Function CombineLoginNameAndColors() As String
		' Inverse of SplitStringToLoginNameAndColors and always writes all three parts. ToHtml
		' turns Color.Empty into an empty string, which FromHtml reads back as Color.Empty, so an
		' unset colour survives the round trip.
		Return LoginName & vbTab & Drawing.ColorTranslator.ToHtml(LoginButtonBackColor) & vbTab & Drawing.ColorTranslator.ToHtml(LoginButtonForeColor)
	End Function
End Class
