' Keeps the company's contact details, cash customer and account numbers and printer names as
' properties of Setup, and converts a login name plus two login-button colors to and from a single
' tab-separated string. The name, mailing-address, telephone, telefax and company-number setters
' raise PropertyChanged with the property's own name, so a bound view picks up those changes. The
' visiting-address, cash and printer setters only store the value. The private split and combine
' routines are counterparts: the string written by one is meant to be read back by the other.
Imports JSWC.IntegrationOptions
Imports System.Net.Mail
Imports Bambora.Connect2T
Imports System.ComponentModel

Partial Public Class Setup
    Implements INotifyPropertyChanged



    ''' <summary>
    ''' Each notifying setter raises the event even when the new value equals the old one, so
    ''' listeners see every assignment.
    ''' </summary>
    Public Property Name2 As String
        Get
            Return mName2
        End Get
        Set(ByVal Value As String)
            mName2 = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name2"))
        End Set
    End Property
    Public Property MailingAddress As String
        Get
            Return mMailingAddress
        End Get
        Set(ByVal Value As String)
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
    ''' Unlike the mailing address, the visiting address fields raise no PropertyChanged, so a bound
    ''' view only sees these values when it rereads them.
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
    ''' The cash customer and account values are plain Int32 numbers with no range check here; any
    ''' integer is stored as given.
    ''' </summary>
    Public Property CashCustomer As Int32
        Get
            Return mCashCustomer
        End Get
        Set(ByVal Value As Int32)
            mCashCustomer = Value
        End Set
    End Property
    Public Property UserCashCustomer As Int32
        Get
            Return mUserCashCustomer
        End Get
        Set(ByVal Value As Int32)
            mUserCashCustomer = Value
        End Set
    End Property
    Public Property CashAccount As Int32
        Get
            Return mCashAccount
        End Get
        Set(ByVal Value As Int32)
            mCashAccount = Value
        End Set
    End Property
    Public Property CashMachineAccount As Int32
        Get
            Return mCashMachineAccount
        End Get
        Set(ByVal Value As Int32)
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
    ''' The printer properties hold printer names as plain strings and perform no validation or
    ''' notification.
    ''' </summary>
    Public Property Printer() As String
        Get
            Return _Printer
        End Get
        Set(ByVal value As String)
            _Printer = value
        End Set
    End Property
    Public Property LabelPrinter() As String
        Get
            Return _LabelPrinter
        End Get
        Set(ByVal value As String)
            _LabelPrinter = value
        End Set
    End Property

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
    ''' Reads "name&lt;TAB&gt;backcolor&lt;TAB&gt;forecolor". For example,
    ''' "clerk&lt;TAB&gt;Red&lt;TAB&gt;White" sets LoginName to "clerk", the back color to Red and
    ''' the fore color to White.
    ''' </summary>
    Private Sub SplitStringToLoginNameAndColors(value As String)
        ' vbTab(0) takes the tab character out of the vbTab string. Split always returns at least
        ' one element, so splitted(0) exists even when the value contains no tab.
        Dim splitted = value.Split(vbTab(0))
        LoginName = splitted(0)
        ' If a color field is missing, the matching color property is not assigned and keeps its
        ' previous value.
        If splitted.Count > 1 Then
            Try
                LoginButtonBackColor = ColorTranslator.FromHtml(splitted(1))
            Catch ex As Exception
                ' An unparsable color string resets the color to Color.Empty instead of stopping
                ' the rest of the parse.
                LoginButtonBackColor = Color.Empty
            End Try

        End If
        ' The fore color is the third field and is read only when two tabs are present.
        If splitted.Count > 2 Then
            Try
                LoginButtonForeColor = ColorTranslator.FromHtml(splitted(2))
            Catch ex As Exception
                LoginButtonForeColor = Color.Empty
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Always writes all three fields, so reading the result back yields three parts, as long as
    ''' LoginName itself contains no tab. A tab inside the name would shift the color fields.
    ''' </summary>
    Private Function CombineLoginNameAndColors() As String
        Return LoginName & vbTab & ColorTranslator.ToHtml(LoginButtonBackColor) & vbTab & ColorTranslator.ToHtml(LoginButtonForeColor)
    End Function

End Class
