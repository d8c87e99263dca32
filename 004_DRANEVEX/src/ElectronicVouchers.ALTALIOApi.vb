' Posts a bundle of vouchers, along with its customer, project, department, AcObject and currency
' lists, as one JSON body to a chosen endpoint of an accounting API, using HTTP basic
' authentication. The nested classes define the shape of that body. PostVouchers returns True only
' on 200 OK; on every other outcome it returns False and leaves a message for the user in
' LastErrorResponse, taken from the server's error body when one can be read and otherwise chosen
' by status code. LastErrorResponse is reset at the start of each post, so it describes only the
' latest one.
Imports DRANEVEX.ElectronicVouchers.ALTALIOApi

Partial Public Class ElectronicVouchers

    Public Class AltalioApi

        ''' <summary>
        ''' Created once in the constructor and reused for every post, carrying the base URL and the
        ''' login.
        ''' </summary>
        Private Client As RestSharp.RestClient

        Public LastErrorResponse As ErrorResponse

        ''' <summary>
        ''' baseUrl is the root that PostVouchers' endpoint is appended to; username and password go
        ''' out in a basic Authorization header on each request made with Client.
        ''' </summary>
        Sub New(baseUrl As String, username As String, password As String)

            Client = New RestSharp.RestClient(baseUrl)

            Client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(username, password)

        End Sub

        ''' <summary>
        ''' Read from the error body the server returns; the fallback messages in PostVouchers fill
        ''' only userMessage and leave the other fields empty.
        ''' </summary>
        Class ErrorResponse

            Public Property developerMessage As String
            Public Property userMessage As String
            Public Property errorCode As Integer
            Public Property moreInfo As String
        End Class

#Region "Db-array classes for Bundle" 'Disse er en kopi av arrays i DbArray (Serverside) - Modellene burde nok slås sammen sånn at Serverside og JobberportalenAPI deler 'rehydration av objekt'. Vi har jo strengt tatt karakterstrenger mellom alt, så lenge vi ikke starter å deklarere enumeratorer i objektmodellen..

        ''' <summary>
        ''' Root of the posted JSON: one journal with its voucher lines and the reference lists
        ''' those lines use.
        ''' </summary>
        Class Bundle

            Public JournalNo As Integer
            Public VoucherOrigin As Integer
            Public Customers As New List(Of Customer)
            Public Projects As New List(Of Project)
            Public Departments As New List(Of Department)
            Public AcObjects As New List(Of AcObject)
            Public Currencies As New List(Of Currency)
            Public Vouchers As New List(Of Voucher)

        End Class

        ''' <summary>
        ''' One voucher line; Project, Department and AcObject are plain numbers rather than
        ''' references to objects in the bundle.
        ''' </summary>
        Class Voucher
            Public VoucherType As Integer
            Public VoucherNo As Integer
            Public InvoiceNo As Integer
            Public VoucherDate As Date
            Public CurrencyISO As String
            Public CurrencyAmount As Decimal
            Public Description As String
            Public Account As Integer
            Public Amount As Decimal
            Public VatAmount As Decimal
            Public BrtoAmount As Decimal
            Public VatCode As Integer
            Public VatPercentage As Decimal
            Public ExternalVatCode As String
            Public AccountType As Integer
            Public KidCode As String 'Unirekneskap: 'OCR-nummer
            ''' <summary>
            ''' Nullable, unlike VoucherDate, so a voucher may have no due date.
            ''' </summary>
            Public DueDate As Date? 'Unirekneskap: 'Forfallsdato
            Public Project As Integer
            Public Department As Integer
            Public AcObject As Integer
        End Class

        Class Customer
            Implements IComparable(Of Customer)

            Public CustomerNo As Integer
            Public Name As String
            Public MailingAddress As String
            Public MailingAddress2 As String
            Public MailingZip As String
            Public MailingCity As String
            Public CountryCode As String
            Public VisitingAddress As String
            Public VisitingZip As String
            Public VisitingCity As String
            Public CompanyNo As String
            Public Phone As String
            Public Email As String
            Public Contact As String
            Public Phone2 As String
            Public Email2 As String
            Public PaymentTermMonths As Integer
            Public PaymentTermDays As Integer
            Public InvoiceEmail As String
            Public ReminderEmail As String
            Public Telefax As String

            Public Overloads Function CompareTo(other As Customer) As Integer Implements IComparable(Of Customer).CompareTo

                Return If(CustomerNo = other.CustomerNo, -1, 0)

            End Function

            ''' <summary>
            ''' Two customers count as equal when their CustomerNo values match, so List lookups
            ''' such as Contains find a customer by number alone; comparing with an object of
            ''' another type throws at the DirectCast.
            ''' </summary>
            Public Overrides Function Equals(obj As Object) As Boolean
                Return CustomerNo = DirectCast(obj, Customer).CustomerNo
            End Function

        End Class

        Class Project
            Implements IComparable(Of Project)

            Public ProjectNo As Integer
            Public Name As String
            Public Description As String
            Public StartDate As Date
            ''' <summary>
            ''' Nullable so a project can be open-ended, while StartDate always has a value.
            ''' </summary>
            Public StopDate As Date?

            Public Overloads Function CompareTo(other As Project) As Integer Implements IComparable(Of Project).CompareTo

                Return If(ProjectNo = other.ProjectNo, -1, 0)

            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality by ProjectNo alone, the same way as for customers.
                Return ProjectNo = DirectCast(obj, Project).ProjectNo
            End Function

        End Class

        Class Department
            Implements IComparable(Of Department)

            Public DepartmentNo As Integer
            Public Name As String

            Public Overloads Function CompareTo(other As Department) As Integer Implements IComparable(Of Department).CompareTo

                Return If(DepartmentNo = other.DepartmentNo, -1, 0)

            End Function
            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality by DepartmentNo alone.
                Return DepartmentNo = DirectCast(obj, Department).DepartmentNo
            End Function

        End Class

        Class AcObject
            Implements IComparable(Of AcObject)
            Public AcObjectNo As Integer
            Public Name As String

            Public Overloads Function CompareTo(other As AcObject) As Integer Implements IComparable(Of AcObject).CompareTo

                Return If(AcObjectNo = other.AcObjectNo, -1, 0)

            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                ' Equality by AcObjectNo alone.
                Return AcObjectNo = DirectCast(obj, AcObject).AcObjectNo
            End Function

        End Class

        ''' <summary>
        ''' Unlike the other reference classes, Currency keeps the default reference Equals, so two
        ''' Currency objects with the same ISO are not equal to Contains.
        ''' </summary>
        Class Currency
            Implements IComparable(Of Currency)
            Public ISO As String
            Public Name As String
            Public ExchangeRate As Decimal
            Public ExchangeUnit As Integer
            Public AccountingCurrencyCode As String

            Public Overloads Function CompareTo(other As Currency) As Integer Implements IComparable(Of Currency).CompareTo

                Return If(ISO = other.ISO, -1, 0)

            End Function

        End Class

#End Region

        ''' <summary>
        ''' Sends the bundle to endpoint, relative to the base URL, and reports the outcome as True
        ''' or False with LastErrorResponse set on False.
        ''' </summary>
        Public Function PostVouchers(value As Bundle, endpoint As String) As Boolean
            ' Cleared first so a success does not leave an older error behind.
            LastErrorResponse = Nothing

            Dim request As New RestSharp.RestRequest(endpoint, RestSharp.Method.POST)
            ' No JsonSerializer is set here, so the body is written by the client's default JSON
            ' serializer, not the Newtonsoft wrapper.
            request.AddJsonBody(value)

            ' Typed as ErrorResponse because only a failure's body is read; on 200 the parsed Data
            ' is ignored.
            Dim resp = Client.Execute(Of ErrorResponse)(request)

            ' Checked before the status code, so any exception RestSharp recorded for this request
            ' makes the call fail whatever status came back.
            If resp.ErrorException IsNot Nothing Then
                LastErrorResponse = New ErrorResponse With {.userMessage = $"ALTALIO regnskap api server returnerte en feilmelding: {resp.ErrorMessage}. Kontakt din forhandler dersom feilen vedvarer."}
                Return False
            End If

            Select Case resp.StatusCode
                Case Net.HttpStatusCode.OK
                    Return True

                Case Net.HttpStatusCode.BadRequest
                    ' The server's own error body wins over the fallback text whenever it could be
                    ' read.
                    If resp.Data IsNot Nothing Then
                        LastErrorResponse = resp.Data
                    Else
                        LastErrorResponse = New ErrorResponse With {.userMessage = "ALTALIO regnskap api server returnerte " & resp.StatusCode & "-" & resp.StatusDescription & ", men ikke noe mer info enn det. Kanskje loggen på websiden for ALTALIO regnskap api har mer info."}
                    End If
                    Return False

                Case Net.HttpStatusCode.Unauthorized
                    If resp.Data IsNot Nothing Then
                        LastErrorResponse = resp.Data
                    Else
                        LastErrorResponse = New ErrorResponse With {.userMessage = "Ugyldig brukernavn/passord for tilgang til ALTALIO regnskap api. Kontakt din forhandler."}
                    End If
                    Return False

                ' A 407 gets its own fallback pointing to the program's accounting settings, apart
                ' from the 401 case for the API's own login.
                Case Net.HttpStatusCode.ProxyAuthenticationRequired
                    If resp.Data IsNot Nothing Then
                        LastErrorResponse = resp.Data
                    Else
                        LastErrorResponse = New ErrorResponse With {.userMessage = "Ugyldig brukernavn/passord for tilgang til regnskapssystemet. Gå inn i programinnstillinger - regnskap og klikk på knappen for å konfigurere regnskapsinstillinger for ALTALIO regnskap api"}
                    End If
                    Return False

                Case Net.HttpStatusCode.InternalServerError
                    If resp.Data IsNot Nothing Then
                        LastErrorResponse = resp.Data
                    Else
                        LastErrorResponse = New ErrorResponse With {.userMessage = "ALTALIO regnskap api serveren feilet. Forsøk igjen om en liten stund."}
                    End If
                    Return False

                Case Else
                    ' Any other status, including other 2xx codes, counts as failure; for a 404
                    ' with no body the text reads "... returnerte 404-Not Found ...", as VB writes
                    ' the status enum as its number.
                    If resp.Data IsNot Nothing Then
                        LastErrorResponse = resp.Data
                    Else
                        LastErrorResponse = New ErrorResponse With {.userMessage = "ALTALIO regnskap api server returnerte " & resp.StatusCode & "-" & resp.StatusDescription & ", men ikke noe mer info enn det. Kontakt din forhandler dersom feilen vedvarer."}
                    End If
                    Return False

            End Select

        End Function

    End Class

End Class
