' Validates a stored licence by recomputing up to three codes from its fields, and caps concurrent
' logins by keeping one row per computer and user in a Users table. It also pulls licence data
' from a remote licence web service and reports errors and system details to that service. A
' sub-company (Users is 0 and a main-company connection string is set) borrows the main company's
' licence and Users table, so Login, Logout, ResetUsers and ListUsers route to that database in
' that case. Licence data comes either from a line-based file or from the service, and when the
' licensed user count drops the Users table is cleared. Instance methods leave failure text in
' mError for callers to read through Error, while the shared reporting and system-description
' helpers swallow their own failures.
Imports PELLANOR.JSString
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Imports PELLANOR
Imports System.Net

Public Class Licence
    ''' <summary>
    ''' Last failure text from CheckLicence, Login and Login(Setup). The login paths reset it to
    ''' empty on success, but CheckLicence does not, so a Valid result can still leave an older
    ''' message here.
    ''' </summary>
    Private mError As String

    Public ReadOnly Property [Error] As String
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Result of CheckLicence. NoUsersThisMonth is returned only for a main company whose codes and
    ''' date all pass but whose licence allows zero users.
    ''' </summary>
    Public Enum LicenceState
        Valid
        NotValid
        Expired
        NoUsersThisMonth
    End Enum

    ''' <summary>
    ''' Result of GetLicenceFromWeb. CannotUpdateSubFirm is returned before any network work when
    ''' the setup belongs to a sub-company.
    ''' </summary>
    Public Enum CheckLicenceFromWebResult
        LicenceUpdated
        CannotUpdateSubFirm
        NoContactWithServer
        NoNetworkConnection
    End Enum

    ''' <summary>
    ''' The path depends on whether a main-company connection string is set. A sub-company only
    ''' checks its own expiry and that the main company is not on licence number 1000. A main
    ''' company recomputes its licence codes from its own fields and compares them with the stored
    ''' ones. The code checks run before the expiry check, so a licence that is both altered and
    ''' expired reports NotValid rather than Expired.
    ''' </summary>
    Public Function CheckLicence(ByVal Setup As Setup) As LicenceState
        If Not String.IsNullOrEmpty(Setup.MainCompanyConString) Then
            ' The comparison is by date only, so on the expiry day itself Now.Date equals
            ' ExpireDate and the licence still passes.
            If Now.Date > Setup.ExpireDate Then
                mError = "Lisensen på hovedfirmaet er utgått"
                Return LicenceState.Expired
            Else
                Try
                    ' Any failure here, such as an unreachable server, a missing table or an
                    ' unreadable result, lands in the Catch and reports NotValid instead of
                    ' throwing.
                    Using conn As New SqlClient.SqlConnection(Setup.MainCompanyConString)
                        Dim Command As New SqlClient.SqlCommand("select licenceno from Setup", conn)
                        conn.Open()
                        ' ExecuteScalar returns Object, so this is a late-bound comparison with
                        ' 1000. That licence number is rejected with the demo-licence message.
                        If Command.ExecuteScalar = 1000 Then
                            conn.Close()
                            mError = "Kan ikke kjøre underfirma med demolisens. Legg inn korrekt lisens på hovedfirmaet."
                            Return LicenceState.NotValid
                        End If
                        conn.Close()
                    End Using
                Catch ex As Exception
                    mError = "Noe er galt med lisensen på hovedfirmaet."
                    Return LicenceState.NotValid
                End Try
                Return LicenceState.Valid
            End If
        Else
            ' Name and Name2 are joined with a tab, the same separator ReadLicenceFile splits on,
            ' so the code is computed over the name line exactly as the file holds it. For
            ' example, "Shop" and "North" become "Shop<tab>North".
            Dim name As String
            If Setup.Name2 <> String.Empty Then
                name = Setup.Name & vbTab & Setup.Name2
            Else
                name = Setup.Name
            End If
            ' The light variant appends the literal "LightVersion" to the input, so a code made
            ' for one variant never matches the other.
            If Setup.SharedLightVersion Then
                ' The input is name, user count, address, zip, city, expiry as dd.MM.yyyy and
                ' company number, encrypted with LicenceNo as the second argument. A change to any
                ' field, or a different date format, gives a different string and fails the
                ' comparison. An empty licence number fails at once.
                If (Setup.LicenceNo = String.Empty) OrElse (Setup.LicenceCode <> Encrypting.Encrypt(name & Setup.Users & Setup.MailingAddress & Setup.MailingZip & Setup.MailingCity & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo & "LightVersion", Setup.LicenceNo)) Then
                    mError = "Lisensen er ugyldig"
                    Return LicenceState.NotValid
                End If
            Else
                If (Setup.LicenceNo = String.Empty) OrElse (Setup.LicenceCode <> Encrypting.Encrypt(name & Setup.Users & Setup.MailingAddress & Setup.MailingZip & Setup.MailingCity & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo, Setup.LicenceNo)) Then
                    mError = "Lisensen er ugyldig"
                    Return LicenceState.NotValid
                End If
            End If

            ' The second code covers handheld users and article receiving. It is checked only when
            ' either feature is on, so a licence without them can leave LicenceCode2 empty.
            ' Booleans concatenate as True or False, so 3 users with receiving on give "3True".
            If (Setup.ExternalUsers > 0 OrElse Setup.ReceiveArticles) AndAlso (Setup.LicenceCode2 <> Encrypting.Encrypt(Setup.ExternalUsers & Setup.ReceiveArticles, Setup.LicenceNo)) Then
                mError = "Håndterminal brukere eller mottak varedistribusjon ugyldig"
                Return LicenceState.NotValid
            End If

            ' The third code also includes expiry and company number. When waiters, the service
            ' flag or pro version is on, extending the expiry therefore also requires a new third
            ' code.
            If (Setup.Waiters > 0 OrElse Setup.ALTALIOService OrElse Setup.ProVersion) AndAlso (Setup.LicenceCode3 <> Encrypting.Encrypt(Setup.Waiters & Setup.ALTALIOService & Setup.ProVersion & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo, Setup.LicenceNo)) Then
                mError = "Antall servitører, Altalio Service eller Proversjon er ugyldig"
                Return LicenceState.NotValid
            End If

            If Now.Date > Setup.ExpireDate Then
                mError = "Lisensen er utgått"
                Return LicenceState.Expired
            ElseIf (Setup.Users = 0) AndAlso (Setup.MainCompanyConString = String.Empty) Then
                Return LicenceState.NoUsersThisMonth
            End If
        End If
        Return LicenceState.Valid
    End Function


    ''' <summary>
    ''' Tells whether the given computer and user already hold a row in Users. For a sub-company it
    ''' first requires the sub-company's own row in the main company's Users table. The final lookup
    ''' then runs against that main-company database, because the connection string has been
    ''' switched.
    ''' </summary>
    Public Shared Function VerifyLogin(ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(Database)

        Dim com As SqlClient.SqlCommand = conn.CreateCommand
        com.CommandText = "Select Users, MainCompanyConString from setup"

        conn.Open()
        ' The setup query takes no parameters; the two added next serve the Users lookups that
        ' follow.
        Dim r As SqlClient.SqlDataReader = com.ExecuteReader
        'Parameters til Login
        com.Parameters.Add("ComputerName", SqlDbType.VarChar)
        com.Parameters.Add("UserName", SqlDbType.VarChar)
        Dim uid As Integer
        If r.HasRows Then
            r.Read()
            ' Sub-company marker: zero licensed users and a non-empty main connection string.
            If r.GetInt32(0) = 0 AndAlso r.GetString(1) <> String.Empty Then
                ' for å logge inn i extrafirma må en enten være bruker i hovedfirmaet eller underfirmaet, men ikke begge
                Database = r.GetString(1)
                r.Close()
                ' ConnectionString can only be changed on a closed connection, so the reader and
                ' connection are closed first.
                conn.Close()
                conn.ConnectionString = Database
                com.CommandText = "Select UserId from users where ComputerName=@ComputerName and UserName=@UserName"
                ' Both parameters get the current database identifier. This matches how
                ' Login(Setup) registers a sub-company in the main company, with that identifier
                ' used as both computer name and user name.
                com.Parameters("ComputerName").Value = PELLANOR.Database.CurrentDatabase
                com.Parameters("UserName").Value = PELLANOR.Database.CurrentDatabase
                conn.Open()
                ' CInt turns a missing row (Nothing) into 0, so 0 means the sub-company is not
                ' registered in the main company.
                Dim i As Integer = CInt(com.ExecuteScalar)
                If i = 0 Then
                    conn.Close()
                    Return False
                End If
            Else
                r.Close()
            End If
        End If

        com.Parameters("ComputerName").Value = ComputerName
        com.Parameters("UserName").Value = UserName

        com.CommandText = "Select UserId from users where ComputerName=@ComputerName and UserName=@UserName"
        ' As above, no matching row yields 0 and the method returns False.
        uid = CInt(com.ExecuteScalar)
        conn.Close()
        com.Dispose()
        conn.Dispose()
        com = Nothing
        conn = Nothing
        If uid > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Registers the computer and user pair in the given database's Users table, and succeeds only
    ''' while the row count stays within the licensed count from setup. Control jumps between
    ''' labels. A known user refreshes InDate and jumps to AddUser for the recount. A new user falls
    ''' to MakeRoom and is inserted. When the table is full, rows idle for more than ten hours are
    ''' purged, and if any went, control jumps back to MakeRoom.
    ''' </summary>
    Public Function Login(ByVal Database As String, ByVal ComputerName As String, ByVal UserName As String) As Boolean
        Using conn As New SqlClient.SqlConnection(Database)
            Dim command As SqlClient.SqlCommand = conn.CreateCommand
            Try
                conn.Open()
            Catch ex As Exception
                mError = "Kunne ikke koble til databasen " & PELLANOR.Database.DataBaseName(Database)
                Return False
            End Try
            ' isnull turns a NULL user count into 0. With 0 licensed users nothing is under the
            ' cap, so every call takes the full-table branch.
            command.CommandText = "Select isnull(users,0) from setup"
            Dim usersLicensed As Integer = command.ExecuteScalar
            ' A negative count is used as its absolute value, so -5 allows five users.
            If usersLicensed < 0 Then
                usersLicensed = Math.Abs(usersLicensed)
            End If

            command.CommandText = "Select count(UserID) from users"
            ' Under the cap. For example, with 3 licensed and 2 rows, a new user is inserted, the
            ' recount gives 3, which is not above 3, and the login succeeds.
            If command.ExecuteScalar < usersLicensed Then
                command.Parameters.AddWithValue("ComputerName", ComputerName)
                command.Parameters.AddWithValue("UserName", UserName)

                command.CommandText = "Update Users set InDate=getdate() where ComputerName=@ComputerName and UserName=@UserName"
                ' ExecuteNonQuery returns the rows affected, and any nonzero count converts to
                ' True. True means the pair was already registered and only its timestamp moved.
                If command.ExecuteNonQuery Then
                    GoTo AddUser
                End If
MakeRoom:
                ' ingen oppdatert brukerinfo, brukeren har ikke vært login tidligere, eller 
                command.CommandText = "Insert into Users (ComputerName, UserName, InDate) values (@ComputerName, @UserName, getdate())"
                command.ExecuteNonQuery()
' The recount catches clients that passed the first count at the same time. With 3 licensed, two
' clients that both saw 2 and inserted will each see 4, and each deletes its own row and fails.
AddUser:
                command.CommandText = "Select count(UserID) from users"
                If command.ExecuteScalar > usersLicensed Then
                    ' This removes every row for this pair, including one that the earlier refresh
                    ' matched.
                    command.CommandText = "Delete from Users where Computername=@ComputerName and UserName=@UserName"
                    command.ExecuteNonQuery()
                    mError = "Lisensen tillater ikke flere brukere enn " & usersLicensed
                    conn.Close()
                    Return False
                Else
                    mError = String.Empty
                    conn.Close()
                    Return True
                End If
            Else
                command.Parameters.AddWithValue("ComputerName", ComputerName)
                command.Parameters.AddWithValue("UserName", UserName)
                ' Det er tilstrekkelig med brukere totalt, men da skal ikke brukere på andre pc'er være inaktive mer enn 10 timer
                command.CommandText = "Update Users set InDate=getdate() where ComputerName=@ComputerName and UserName=@UserName"
                If command.ExecuteNonQuery = 0 Then  ' Brukeren har ikke vært logget inn de siste 10 timene
                    ' Purges every row whose InDate is more than 10 hour boundaries old by
                    ' datediff on the server clock. If anything is removed, MakeRoom inserts this
                    ' user and the AddUser recount decides. For example, with 2 licensed and 2
                    ' rows, one of them 11 hours old, that row goes, the new user is inserted, the
                    ' count is 2, and the login succeeds.
                    command.CommandText = "Delete from Users where datediff(hh, InDate,getdate())>10"
                    If command.ExecuteNonQuery > 0 Then GoTo MakeRoom
                    mError = "Lisensen tillater ikke flere brukere enn " & usersLicensed
                    conn.Close()
                    Return False
                Else
                    mError = String.Empty
                    conn.Close()
                    Return True
                End If
            End If
        End Using
    End Function

    ''' <summary>
    ''' Tries the power-user path first when this installation holds a power-user GUID and the
    ''' network is up. OK succeeds, and NoFreePowerUsers or Problem fails, without touching the
    ''' Users table. The two empty cases and any exception from the service fall through to the
    ''' normal seat count.
    ''' </summary>
    Public Function Login(ByVal Setup As Setup) As Boolean
        If My.Settings.PowerUserGUID <> System.Guid.Empty AndAlso My.Computer.Network.IsAvailable Then
            Try
                Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
                Select Case proxy.LoginAsPowerUser(Setup.LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
                    Case no.galderel.galderellicence.LoginPowerUserResult.LicenceHasNoPowerUsers
                    Case no.galderel.galderellicence.LoginPowerUserResult.NoFreePowerUsers
                        mError = "Du er poweruser på denne lisensen, men det er ingen powerusers ledig"
                        Return False
                    Case no.galderel.galderellicence.LoginPowerUserResult.OK
                        mError = String.Empty
                        Return True
                    Case no.galderel.galderellicence.LoginPowerUserResult.Problem
                        mError = "Kunne ikke sjekke om det er ledige powerusers på grunn av et nettverksproblem"
                        Return False
                    Case no.galderel.galderellicence.LoginPowerUserResult.YouAreNotAPowerUser
                End Select
            Catch ex As Exception
            End Try
        End If
        ' A sub-company takes two places in the main company's Users table. The first is for the
        ' sub-company itself, keyed by its database identifier as both computer and user name. The
        ' second is for this computer and Windows user. Each failure replaces the inner Login's
        ' message with a sub-company-specific one.
        If (Setup.Users = 0) AndAlso (Setup.MainCompanyConString <> String.Empty) Then
            If Not Login(Setup.MainCompanyConString, Database.CurrentDatabase, Database.CurrentDatabase) Then
                mError = "Kunne ikke verifisere extrafirma i hovedfirmaet"
                Return False
            Else
                If Not Login(Setup.MainCompanyConString, My.Computer.Name, My.User.Name) Then
                    mError = "Det er ikke nok samtidige brukere i hovedfirmaet for å logge inn på klienten"
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            ' Main company or standalone: one place in the current database, with mError left as
            ' the inner Login set it.
            If Not Login(Database.CurrentDatabase, My.Computer.Name, My.User.Name) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' A sub-company's places live in the main company's database, so that is the one cleared.
    ''' </summary>
    Public Shared Sub ResetUsers(ByVal setup As Setup)
        If (setup.Users = 0) AndAlso (setup.MainCompanyConString <> String.Empty) Then
            ResetUsers(setup.MainCompanyConString)
        Else
            ResetUsers(Database.CurrentDatabase)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every row, so each client must register again at its next Login. If the connection
    ''' cannot open, this returns silently; errors from the delete itself are not caught.
    ''' </summary>
    Public Shared Sub ResetUsers(ByVal Database As String)
        Dim conn As New SqlClient.SqlConnection(Database)
        Dim command As SqlClient.SqlCommand = conn.CreateCommand
        command.CommandText = "Delete from Users"
        Try
            conn.Open()
        Catch ex As Exception
            Return
        End Try
        command.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Routes to the same database that Login(Setup) uses for seats.
    ''' </summary>
    Public Shared Function ListUsers(ByVal setup As Setup) As String
        If (setup.Users = 0) AndAlso (setup.MainCompanyConString <> String.Empty) Then
            Return ListUsers(setup.MainCompanyConString)
        Else
            Return ListUsers(Database.CurrentDatabase)
        End If
    End Function

    ''' <summary>
    ''' Returns one line per row, formatted "dd.MMM HH.mm, user (computer)" and joined with CRLF;
    ''' the month abbreviation follows the current culture. Fixed placeholder text is returned when
    ''' the connection cannot open or the table is empty.
    ''' </summary>
    Public Shared Function ListUsers(ByVal Database As String) As String
        Dim conn As New SqlClient.SqlConnection(Database)
        Dim command As SqlClient.SqlCommand = conn.CreateCommand
        command.CommandText = "Select InDate, UserName, ComputerName from Users"
        Dim r As SqlClient.SqlDataReader
        Try
            conn.Open()
        Catch ex As Exception
            Return "* Kunne ikke liste opp aktive brukere i basen *"
        End Try
        r = command.ExecuteReader
        If r.HasRows Then
            Dim arr As New List(Of String)
            While r.Read
                arr.Add(r.GetDateTime(0).ToString("dd.MMM HH.mm") & ", " & r.GetString(1) & " (" & r.GetString(2) & ")")
            End While
            conn.Close()
            Return Join(arr.ToArray, vbCrLf)
        Else
            conn.Close()
            Return "* Ingen innloggede brukere *"
        End If
    End Function

    ''' <summary>
    ''' Removes the rows for this computer and Windows user. It returns False only when the
    ''' connection cannot open.
    ''' </summary>
    Private Function Logout(ByVal Database As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(Database)
        Dim command As SqlClient.SqlCommand = conn.CreateCommand
        command.Parameters.AddWithValue("ComputerName", My.Computer.Name)
        command.Parameters.AddWithValue("UserName", My.User.Name)
        command.CommandText = "Delete from Users where Computername=@ComputerName and UserName=@UserName"
        Try
            conn.Open()
        Catch ex As Exception
            Return False
        End Try
        command.ExecuteNonQuery()
        conn.Close()
        Return True
    End Function


    ''' <summary>
    ''' Logs out the power user first, then frees the place in the same database Login(Setup) used.
    ''' The return value reflects only the database step.
    ''' </summary>
    Public Function Logout(ByVal setup As Setup) As Boolean
        LogoutPowerUser(setup.LicenceNo)
        If (setup.Users = 0) AndAlso (setup.MainCompanyConString <> String.Empty) Then
            If Not Logout(setup.MainCompanyConString) Then
                Return False
            Else
                Return True
            End If
        Else
            If Not Logout(Database.CurrentDatabase) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs only when a power-user GUID exists. A status dialog is shown for the duration of the
    ''' synchronous service call and unloaded after it.
    ''' </summary>
    Private Shared Sub LogoutPowerUser(Licenceno As String)
        If My.Settings.PowerUserGUID <> System.Guid.Empty Then
            Dim m As JSWC.Status = StatusDialog.GetStatusDialog("Venter på at PowerUser skal logges av", Nothing)
            Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
            proxy.LogoutAsPowerUser(Licenceno, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
            m.Unload()
        End If
    End Sub

    ''' <summary>
    ''' Creates and saves the GUID on first use, so the same GUID identifies this installation in
    ''' later power-user login and logout calls. Saving before the service call keeps the GUID even
    ''' if registration fails.
    ''' </summary>
    Public Shared Function RegisterPowerUser(LicenceNo As String) As no.galderel.galderellicence.RegisterAsPowerUserResult
        Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
        If My.Settings.PowerUserGUID = System.Guid.Empty Then
            My.Settings.PowerUserGUID = System.Guid.NewGuid
            My.Settings.Save()
        End If
        Return proxy.RegisterAsPowerUser(LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
    End Function

    Public Shared Function UnregisterPowerUser(LicenceNo As String) As no.galderel.galderellicence.RegisterAsPowerUserResult
        ' With no GUID there is nothing to unregister, so LicenceHasNoPowerUsers is returned
        ' without calling the service. The GUID is kept afterwards, so Login(Setup) and
        ' LogoutPowerUser still contact the service for this installation.
        If My.Settings.PowerUserGUID = System.Guid.Empty Then Return no.galderel.galderellicence.RegisterAsPowerUserResult.LicenceHasNoPowerUsers
        Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
        Return proxy.UnregisterAsPowerUser(LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
    End Function

    Public Sub ReadDistributorLogo(ByRef setup As Setup, ByVal Url As String)
        If My.Computer.Network.IsAvailable AndAlso Url <> String.Empty Then
            Try
                Dim request As HttpWebRequest = WebRequest.Create("http://" & Url)
                request.Timeout = 5000
                Using response As HttpWebResponse = request.GetResponse()
                    Using stream As Stream = response.GetResponseStream
                        Using ms As New MemoryStream()
                            stream.CopyTo(ms)
                            setup.DistributorLogo = ms.ToArray
                        End Using
                    End Using
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled and True after the file has been applied and
    ''' saved.
    ''' </summary>
    Public Function ReadLicenceFile(ByVal Setup As Setup) As Boolean
        Using diag As New OpenFileDialog
            Dim result As DialogResult = diag.ShowDialog()
            If result = Windows.Forms.DialogResult.OK Then
                ' Keeps the old user count, so that a lower count from the file can clear the
                ' Users table after saving.
                Dim users As Integer = Setup.Users
                ' Reads the file as Windows-1252 text, so names must be stored in that code page
                ' to match the licence code check.
                Dim reader As New StreamReader(diag.FileName, System.Text.Encoding.GetEncoding(1252))
                ' The fixed lines, in order: licence number, expiry, user count, name line,
                ' address, zip, city, company number, licence code.
                Setup.LicenceNo = reader.ReadLine
                ' The expiry must be exactly dd.MM.yyyy, the format CheckLicence puts into the
                ' code. On failure TryParseExact writes the default date into ExpireDate through
                ' the ByRef copy-back, which then fails CheckLicence.
                Date.TryParseExact(reader.ReadLine, "dd.MM.yyyy", System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, Setup.ExpireDate)
                ' A count that cannot be parsed becomes 0.
                Integer.TryParse(reader.ReadLine, Setup.Users)
                Dim namedelt As String()
                ' A tab separates the second name, so "Shop<tab>North" gives Name "Shop" and Name2
                ' "North". Without a tab, Name2 is cleared.
                namedelt = reader.ReadLine.Split(vbTab)
                Setup.Name = namedelt(0)
                If namedelt.Length > 1 Then
                    Setup.Name2 = namedelt(1)
                Else
                    Setup.Name2 = String.Empty
                End If
                Setup.MailingAddress = reader.ReadLine
                Setup.MailingZip = reader.ReadLine
                Setup.MailingCity = reader.ReadLine
                Setup.CompanyNo = reader.ReadLine
                Setup.LicenceCode = reader.ReadLine
                ' Each optional line is read only while data remains, so shorter files without
                ' these fields still load. Fields past the end of the file keep their current
                ' values. The order is: external users, receive articles, code 2, distributor
                ' name, web, email, phone, logo URL, office-supply URL, info-page URL, light
                ' version, service flag, waiters, pro version, code 3.
                If Not (reader.EndOfStream) Then Integer.TryParse(reader.ReadLine, Setup.ExternalUsers)
                If Not (reader.EndOfStream) Then Boolean.TryParse(reader.ReadLine, Setup.ReceiveArticles)
                If Not (reader.EndOfStream) Then Setup.LicenceCode2 = reader.ReadLine
                If Not (reader.EndOfStream) Then Setup.DitributorName = reader.ReadLine
                If Not (reader.EndOfStream) Then Setup.DistributorWeb = reader.ReadLine
                If Not (reader.EndOfStream) Then Setup.DistributorEmail = reader.ReadLine
                If Not (reader.EndOfStream) Then Setup.DistributorPhone = reader.ReadLine
                ' The logo line is a URL and is downloaded immediately, which can add up to the
                ' request timeout.
                If Not (reader.EndOfStream) Then ReadDistributorLogo(Setup, reader.ReadLine)
                If Not (reader.EndOfStream) Then Setup.OfficeSupplyUrl = reader.ReadLine
                If Not (reader.EndOfStream) Then Setup.InfoPageUrl = reader.ReadLine
                If Not (reader.EndOfStream) Then Boolean.TryParse(reader.ReadLine, Setup.LightVersion)
                If Not (reader.EndOfStream) Then Boolean.TryParse(reader.ReadLine, Setup.ALTALIOService)
                If Not (reader.EndOfStream) Then Integer.TryParse(reader.ReadLine, Setup.Waiters)
                If Not (reader.EndOfStream) Then Boolean.TryParse(reader.ReadLine, Setup.ProVersion)
                If Not (reader.EndOfStream) Then Setup.LicenceCode3 = reader.ReadLine
                reader.Close()
                ' For any licence number other than 1000, company fields that still equal the
                ' fixed placeholder values listed are cleared; real entries are left untouched.
                If Setup.LicenceNo <> "1000" Then
                    If Setup.Telephone = "000 00 001" Then Setup.Telephone = String.Empty
                    If Setup.Telephone = "000 00 002" Then Setup.Telephone = String.Empty
                    If Setup.CompanyNo = "000 000 000" Then Setup.CompanyNo = String.Empty
                    If Setup.Telefax = "000 00 003" Then Setup.Telefax = String.Empty
                    If Setup.CompanyEmail = "post@vendor.example" Then Setup.CompanyEmail = String.Empty
                    If Setup.CompanyWeb = "www.product.example" Then Setup.CompanyWeb = String.Empty
                    If Setup.CompanyWeb = "www.vendor.example" Then Setup.CompanyWeb = String.Empty
                    If Setup.BankAccount = "1234.56.789012" Then Setup.BankAccount = String.Empty
                End If
                ' Saved unconditionally, unlike the web paths, which save only on change.
                Setup.Save()
                If Setup.Users < users Then
                    ResetUsers(Setup)
                End If
                Return True
            End If
            Return False
        End Using
    End Function


    ''' <summary>
    ''' Starts an asynchronous call to the service and returns without observing its result. Any
    ''' exception raised while gathering the values, for example from the SQL info lookups, is
    ''' swallowed so the caller continues.
    ''' </summary>
    Public Shared Sub UpdateVersionNo(ByVal Setup As Setup, ProgramVersion As String, IsNetworkDeployed As Boolean, updateLocation As String)
        Try
            Dim proxy As New no.galderel.galderellicence.GaldeRelLicence

            Dim sqlinfo As PELLANOR.SqlInfo = PELLANOR.Database.GetSqlInfo
            ' -1 replaces a setting when its feature is unused: ITU off, or a blank booking path,
            ' cash-machine string or web-register URL. A new unique GUID is allowed only when the
            ' licence number is not 1000.
            proxy.UpdateVersionNoAsync(Setup.LicenceNo,
                                       Database.GetDbVersion.ToString,
                                       My.Computer.Name,
                                       My.User.Name,
                                       ProgramVersion,
                                       IsNetworkDeployed,
                                       Licence.GetNetVersion,
                                       Licence.GetWindowsDescription(),
                                       sqlinfo.ServerVersion,
                                       Licence.GetProcessor,
                                       My.Computer.Info.TotalPhysicalMemory,
                                       Licence.GetUniqueIdentification(Setup.LicenceNo <> 1000),
                                       sqlinfo.ServerGuid,
                                       sqlinfo.ServerName,
                                       sqlinfo.DbName,
                                       sqlinfo.DbGuid,
                                       updateLocation,
                                       My.Settings.Language,
                                       If(My.Settings.ITUInUse, My.Settings.ItuDriver, -1),
                                       My.Settings.DisplayInUse,
                                       My.Settings.AutoOpenForm,
                                       My.Settings.WeightInUse,
                                       If(String.IsNullOrWhiteSpace(My.Settings.BookingPath), -1, My.Settings.BookingSystem),
                                       If(String.IsNullOrWhiteSpace(My.Settings.CashMachineConnectString), -1, My.Settings.CashMachineType),
                                       My.Settings.CustomerScreenNo,
                                       My.Settings.CustomerScreenImageCatalog,
                                       If(String.IsNullOrWhiteSpace(My.Settings.WebRegisterUrl), -1, My.Settings.WebregisterVersion),
                                       My.Settings.UseInternalEmail,
                                       My.Settings.SelfServiceOrderForm,
                                       My.Computer.Screen.WorkingArea.Width,
                                       My.Computer.Screen.WorkingArea.Height)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetWindowsDescription() As String
        Try
            ' Chooses the registry view that matches the OS bitness, so a 32-bit process on 64-bit
            ' Windows reads the 64-bit view rather than the WOW64-redirected one.
            Dim view As Microsoft.Win32.RegistryView = If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32)
            Using localKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view)
                Using key As Microsoft.Win32.RegistryKey = localKey.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                    If key Is Nothing Then
                        Return "Microsoft Windows (unknown version)"
                    End If
                    'CurrentVersion like 6.1  To get minor and major version.
                    Dim ProductName As String = CStr(key.GetValue("ProductName", "Windows"))
                    Dim VersionString As String = ""
                    ' The presence of this value selects the four-part version format; without it
                    ' the older string values are used.
                    Dim buildNumber As Object = key.GetValue("CurrentMajorVersionNumber")
                    If buildNumber IsNot Nothing Then
                        Dim Major As Integer = Convert.ToInt32(buildNumber)
                        Dim Minor As Integer = Convert.ToInt32(key.GetValue("CurrentMinorVersionNumber", 0))
                        Dim Build As Integer = Convert.ToInt32(key.GetValue("CurrentBuild", "0"))
                        Dim Revision As Integer = Convert.ToInt32(key.GetValue("UBR", 0))

                        ' Windows 11 still reports major version 10 and a ProductName starting
                        ' "Windows 10". A build of 22000 or higher is relabelled while keeping the
                        ' edition suffix, so "Windows 10 Pro" becomes "Windows 11 Pro".
                        If Major = 10 AndAlso Build >= 22_000 Then
                            If ProductName.StartsWith("Windows 10", StringComparison.OrdinalIgnoreCase) Then
                                ProductName = "Windows 11" + ProductName.Substring(10)
                            End If
                        End If

                        ' For example "10.0.22631.3447".
                        VersionString = $"{Major}.{Minor}.{Build}.{Revision}"
                    Else
                        ' Old Windows version especially previous windows 10
                        Dim version As String = CStr(key.GetValue("CurrentVersion", ""))
                        Dim build As String = CStr(key.GetValue("CurrentBuildNumber", ""))
                        If String.IsNullOrEmpty(build) Then
                            build = CStr(key.GetValue("CurrentBuild", ""))
                        End If
                        VersionString = version
                        If build <> "" Then
                            VersionString &= "." + build
                        End If
                        Dim csd As String = CStr(key.GetValue("CSDVersion", ""))
                        If csd <> "" Then
                            VersionString &= " " + csd
                        End If
                    End If
                    ' The suffix appears only on a 32-bit OS. A full result reads like "Microsoft
                    ' Windows 11 Pro (10.0.22631.3447)".
                    Dim bitness As String = If(Environment.Is64BitOperatingSystem, "", " 32bit")

                    Return $"Microsoft {ProductName} ({VersionString}){bitness}"
                End Using
            End Using
        Catch
            ' Any failure falls back to the runtime's OS version number.
            Return $"Microsoft Windows ({Environment.OSVersion.Version})"
        End Try
    End Function

    ''' <summary>
    ''' Rapporter feil om GaldeRel, med feilbeskrivelse og lisensnummer,
    ''' inkludert detaljer om windows og åpne skjermbilder på pc'en. 
    ''' </summary>
    ''' <param name="e">Feilen å rappportere</param>
    Public Shared Sub ReportError(ByVal e As Exception)
        ' The names of all open forms are appended after the full exception text, and the active
        ' form's name is sent separately, or empty when no form is active. The two calls differ
        ' only in that argument. Everything is wrapped, so a failure to report never replaces the
        ' original exception in the caller.
        Try
            Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
            Dim forms As New List(Of String)
            For Each f As Form In Application.OpenForms
                forms.Add(f.Name)
            Next
            If Form.ActiveForm Is Nothing Then
                proxy.ReportErrorAsync(Setup.SharedLicenceNo,
                                       My.Computer.Name,
                                       My.User.Name,
                                       My.Application.Info.Version.ToString,
                                       GetNetVersion,
                                       My.Computer.Info.OSFullName,
                                       Database.GetSQLVersion.ToString,
                                       String.Empty,
                                       e.Message,
                                       e.ToString & vbCrLf & vbCrLf & Join(forms.ToArray, vbCrLf),
                                       My.Computer.Info.TotalPhysicalMemory,
                                       My.Computer.Info.AvailablePhysicalMemory)
            Else
                proxy.ReportErrorAsync(Setup.SharedLicenceNo,
                                       My.Computer.Name,
                                       My.User.Name,
                                       My.Application.Info.Version.ToString,
                                       GetNetVersion,
                                       My.Computer.Info.OSFullName,
                                       Database.GetSQLVersion.ToString,
                                       Form.ActiveForm.Name,
                                       e.Message,
                                       e.ToString & vbCrLf & vbCrLf & Join(forms.ToArray, vbCrLf),
                                       My.Computer.Info.TotalPhysicalMemory,
                                       My.Computer.Info.AvailablePhysicalMemory)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returnerer en verdi som beskriver hvilken standard av .net som er installert på windows 
    ''' </summary>
    ''' <returns>1.0, 2.0, 4.0, 4.5, 4.5.1, 4.5.2, 4.6, 4.6.1 (desember 2015)</returns>
    ''' <remarks>koden og verdiene i denne funksjonen er laget med utgangspunkt i koden på https://msdn.microsoft.com/en-us/library/hh925568%28v=vs.110%29.aspx på desember 9 2015</remarks>
    Public Shared Function GetNetVersion() As String
        ' The v4 Release thresholds are tested from highest to lowest and the first match wins, so
        ' the cases must stay in descending order. For example, Release 461814 gives "4.7.2". A
        ' missing Release value becomes 0 through CInt and falls to Case Else. After that, the
        ' Client, 3.5, 3.0 and 2.0 keys are tried in turn, and the first with a Version or Install
        ' value of 1 wins. Otherwise "Unknown" is returned, or "Error" on an exception.
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
                If Not key Is Nothing Then
                    Dim releaseKey As Integer = CInt(key.GetValue("Release"))
                    Dim v As String
                    Select Case releaseKey
                        ' Every release value at or above this threshold reports "4.8".
                        Case >= 528040
                            Return "4.8"
                        Case >= 461808
                            Return "4.7.2"
                        Case >= 461308
                            Return "4.7.1"
                        Case >= 460798
                            Return "4.7"
                        Case >= 394802
                            Return "4.6.2"
                        Case >= 394254
                            Return "4.6.1"
                        Case >= 393295
                            Return "4.6"
                        Case >= 379893
                            Return "4.5.2"
                        Case >= 378675
                            Return "4.5.1"
                        Case >= 378389
                            Return "4.5"
                        Case Else
                            v = CStr(key.GetValue("Version"))
                            If Not v Is Nothing Then
                                Return v
                            Else
                                Dim i = CStr(key.GetValue("Install"))
                                ' CStr turns a DWORD Install value of 1 into "1".
                                If i IsNot Nothing And i = "1" Then ' Finnes ikke specific versjon, men v4 er installert 
                                    Return "v4.0 Full"
                                End If
                            End If
                    End Select
                End If
            End Using

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\")
                If Not key Is Nothing Then
                    Dim v = CStr(key.GetValue("Version"))
                    If Not v Is Nothing Then
                        Return v
                    Else
                        Dim i = CStr(key.GetValue("Install"))
                        If i IsNot Nothing And i = "1" Then ' Finnes ikke specific versjon, men v4 er installert 
                            Return "v4.0 Client"
                        End If
                    End If
                End If
            End Using

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5\")
                If Not key Is Nothing Then
                    Dim v = CStr(key.GetValue("Version"))
                    If Not v Is Nothing Then
                        Return v
                    Else
                        Dim i = CStr(key.GetValue("Install"))
                        If i IsNot Nothing And i = "1" Then
                            Return "v3.5"
                        End If
                    End If
                End If
            End Using

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.0\")
                If Not key Is Nothing Then
                    Dim v = CStr(key.GetValue("Version"))
                    If Not v Is Nothing Then
                        Return v
                    Else
                        Dim i = CStr(key.GetValue("Install"))
                        If i IsNot Nothing And i = "1" Then
                            Return "v3.0"
                        End If
                    End If
                End If
            End Using


            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v2.0.50727\")
                If Not key Is Nothing Then
                    Dim v = CStr(key.GetValue("Version"))
                    If Not v Is Nothing Then
                        Return v
                    Else
                        Dim i = CStr(key.GetValue("Install"))
                        If i IsNot Nothing And i = "1" Then
                            Return "v2.0"
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Return "Error"
        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Henter lisensinformasjon fra lisensserveren, og oppdaterer brukerinnstillinger / fil med lisensinformasjon
    ''' </summary>
    ''' <remarks>Kjøres kun fra settinger/aktivering</remarks>
    Public Shared Sub GetLicenceFromWebAsync()
        ' Attaches the handler to a new proxy and returns at once; the result is applied later in
        ' GetLicenceCompletedEventHandler, using the shared licence number rather than a Setup
        ' passed in.
        Try
            Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
            AddHandler proxy.GetLicenceCompleted, AddressOf GetLicenceCompletedEventHandler
            proxy.GetLicenceAsync(Setup.SharedLicenceNo)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works on a fresh Setup instance and ignores the result unless its licence number equals the
    ''' one held there. A failed call makes e.Result throw, which is swallowed, so nothing changes.
    ''' </summary>
    Private Shared Sub GetLicenceCompletedEventHandler(sender As Object, e As no.galderel.galderellicence.GetLicenceCompletedEventArgs)
        Try
            Dim setup As New Setup
            With e.Result
                If setup.LicenceNo = .LicenceNo Then
                    Dim userCount As Integer = setup.Users
                    Dim updatedinfo As Boolean = False
                    ' Licence fields are copied only for a main company with Users above 0.
                    ' Sub-companies and zero-user setups receive only the distributor fields
                    ' below.
                    If (setup.Users > 0) AndAlso (setup.MainCompanyConString = String.Empty) Then
                        ' Kjørt fra hovedfirmaa eller filial uten switch av setup eller licence
                        If SetProperty(setup.LicenceNo, .LicenceNo) Then updatedinfo = True
                        If SetProperty(setup.ExpireDate, .ExpireDate) Then updatedinfo = True
                        If SetProperty(setup.Users, .Users) Then updatedinfo = True
                        If SetProperty(setup.Name, .LicenceName) Then updatedinfo = True
                        If SetProperty(setup.Name2, .SubName) Then updatedinfo = True
                        If SetProperty(setup.MailingAddress, .Address) Then updatedinfo = True
                        If SetProperty(setup.MailingZip, .Zip) Then updatedinfo = True
                        If SetProperty(setup.MailingCity, .City) Then updatedinfo = True
                        If SetProperty(setup.CompanyNo, .CompanyNo) Then updatedinfo = True
                        If SetProperty(setup.LicenceCode, .LicenceCode) Then updatedinfo = True

                        If SetProperty(setup.ExternalUsers, .HandHeldCount) Then updatedinfo = True
                        If SetProperty(setup.ReceiveArticles, .Distribution) Then updatedinfo = True
                        If SetProperty(setup.LicenceCode2, .LicenceCode2) Then updatedinfo = True

                        If SetProperty(setup.LightVersion, .LightVersion) Then updatedinfo = True
                        If SetProperty(setup.ALTALIOService, .ALTALIOService) Then updatedinfo = True
                        If SetProperty(setup.Waiters, .Waiters) Then updatedinfo = True
                        If SetProperty(setup.ProVersion, .ProVersion) Then updatedinfo = True
                        If SetProperty(setup.LicenceCode3, .LicenceCode3) Then updatedinfo = True
                    End If
                    If SetProperty(setup.DitributorName, .Distributor) Then updatedinfo = True
                    If SetProperty(setup.DistributorWeb, .DistributorWeb) Then updatedinfo = True
                    If SetProperty(setup.DistributorEmail, .DistributorEmail) Then updatedinfo = True
                    If SetProperty(setup.DistributorPhone, .DistributorPhone) Then updatedinfo = True
                    If SetProperty(setup.DistributorLogo, .DistributorLogo) Then updatedinfo = True
                    If SetProperty(setup.OfficeSupplyUrl, .DistributorsOfficeSupplyUrl) Then updatedinfo = True
                    If SetProperty(setup.InfoPageUrl, .InfoPageUrl) Then updatedinfo = True

                    ' Saves only when at least one SetProperty call reported a change.
                    If updatedinfo Then
                        setup.Save()
                    End If
                    ' A lower licensed count clears Users, so every client registers again under
                    ' the new cap. For example, going from 5 to 3 with 5 logged in clears the
                    ' table, and the next three logins succeed.
                    If setup.Users < userCount Then
                        ResetUsers(setup)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' ByRef lets callers pass Setup properties directly, with VB copying the value back through
    ''' the property. The returned flag, not the write, tells the caller whether anything changed.
    ''' VB's string &lt;&gt; treats Nothing and "" as equal, so null versus empty counts as no
    ''' change.
    ''' </summary>
    Private Shared Function SetProperty(ByRef prop As String, ByRef value As String) As Boolean
        If prop <> value Then
            prop = value
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the full value, including any time of day.
    ''' </summary>
    Private Shared Function SetProperty(ByRef prop As Date, ByRef value As Date) As Boolean
        If prop <> value Then
            prop = value
            Return True
        End If
        Return False
    End Function

    Private Shared Function SetProperty(ByRef prop As Integer, ByRef value As Integer) As Boolean
        If prop <> value Then
            prop = value
            Return True
        End If
        Return False
    End Function


    Private Shared Function SetProperty(ByRef prop As Boolean, ByRef value As Boolean) As Boolean
        If prop <> value Then
            prop = value
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares byte arrays by content. The same reference or both Nothing means no change, and
    ''' exactly one Nothing means replacement. A differing length is replaced without scanning, and
    ''' an equal length is compared element by element with SequenceEqual. So two distinct {1,2}
    ''' arrays report no change.
    ''' </summary>
    Private Shared Function SetProperty(ByRef prop As Byte(), ByRef value As Byte()) As Boolean
        If prop Is value Then
            Return False
        ElseIf prop Is Nothing AndAlso value Is Nothing Then
            Return False
        ElseIf (prop Is Nothing) OrElse (value Is Nothing) Then
            prop = value
            Return True
        End If
        If prop.Length <> value.Length Then
            prop = value
            Return True
        Else
            If prop.SequenceEqual(value) Then
                Return False
            Else
                prop = value
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Integer arithmetic equal to Day × (Year − Month), implicitly converted to a string. For day
    ''' 10 of month 4 it is 10 × (year − 4), so the value changes every day.
    ''' </summary>
    Public Shared Function GetActivateCode() As String
        Return Now.Year * Now.Day - Now.Month * Now.Day
    End Function

    ''' <summary>
    ''' The synchronous update copies every field, distributor data included, and overwrites
    ''' LicenceNo with whatever the service returns. Any exception from the service, Save or
    ''' ResetUsers is reported as NoContactWithServer.
    ''' </summary>
    Public Shared Function GetLicenceFromWeb(ByVal Setup As Setup) As CheckLicenceFromWebResult
        If (Setup.Users = 0) AndAlso (Setup.MainCompanyConString <> String.Empty) Then
            Return CheckLicenceFromWebResult.CannotUpdateSubFirm
        End If

        If My.Computer.Network.IsAvailable Then
            Try
                Dim users As Integer = Setup.Users
                Dim proxy As New no.galderel.galderellicence.GaldeRelLicence
                Dim licenceinfo As no.galderel.galderellicence.LicenceInfo = proxy.GetLicence(Setup.LicenceNo)
                Dim updatedinfo As Boolean = False
                With licenceinfo
                    If SetProperty(Setup.LicenceNo, .LicenceNo) Then updatedinfo = True
                    If SetProperty(Setup.ExpireDate, .ExpireDate) Then updatedinfo = True
                    If SetProperty(Setup.Users, .Users) Then updatedinfo = True
                    If SetProperty(Setup.Name, .LicenceName) Then updatedinfo = True
                    If SetProperty(Setup.Name2, .SubName) Then updatedinfo = True
                    If SetProperty(Setup.MailingAddress, .Address) Then updatedinfo = True
                    If SetProperty(Setup.MailingZip, .Zip) Then updatedinfo = True
                    If SetProperty(Setup.MailingCity, .City) Then updatedinfo = True
                    If SetProperty(Setup.CompanyNo, .CompanyNo) Then updatedinfo = True
                    If SetProperty(Setup.LicenceCode, .LicenceCode) Then updatedinfo = True
                    If SetProperty(Setup.ExternalUsers, .HandHeldCount) Then updatedinfo = True
                    If SetProperty(Setup.ReceiveArticles, .Distribution) Then updatedinfo = True
                    If SetProperty(Setup.LicenceCode2, .LicenceCode2) Then updatedinfo = True
                    If SetProperty(Setup.DitributorName, .Distributor) Then updatedinfo = True
                    If SetProperty(Setup.DistributorWeb, .DistributorWeb) Then updatedinfo = True
                    If SetProperty(Setup.DistributorEmail, .DistributorEmail) Then updatedinfo = True
                    If SetProperty(Setup.DistributorPhone, .DistributorPhone) Then updatedinfo = True
                    If SetProperty(Setup.DistributorLogo, .DistributorLogo) Then updatedinfo = True
                    If SetProperty(Setup.OfficeSupplyUrl, .DistributorsOfficeSupplyUrl) Then updatedinfo = True
                    If SetProperty(Setup.InfoPageUrl, .InfoPageUrl) Then updatedinfo = True
                    If SetProperty(Setup.LightVersion, .LightVersion) Then updatedinfo = True
                    If SetProperty(Setup.ALTALIOService, .ALTALIOService) Then updatedinfo = True
                    If SetProperty(Setup.Waiters, .Waiters) Then updatedinfo = True
                    If SetProperty(Setup.ProVersion, .ProVersion) Then updatedinfo = True
                    If SetProperty(Setup.LicenceCode3, .LicenceCode3) Then updatedinfo = True
                End With
                If updatedinfo Then
                    With Setup
                        .Save()
                    End With
                End If
                ' Same rule as the asynchronous handler: a lower licensed count clears the Users
                ' table.
                If Setup.Users < users Then
                    ResetUsers(Setup)
                End If
                Return CheckLicenceFromWebResult.LicenceUpdated
            Catch ex As Exception
                Return CheckLicenceFromWebResult.NoContactWithServer
            End Try
        Else
            Return CheckLicenceFromWebResult.NoNetworkConnection
        End If
    End Function

    ''' <summary>
    ''' Returnerer unik identifikasjon
    ''' </summary>
    ''' <param name="createNewGuid">True for å opprette en ny guid (ved første gangs kjøring med lisensnummer)</param>
    Public Shared Function GetUniqueIdentification(ByVal createNewGuid As Boolean) As Guid
        ' Looks up the id in the machine key first, then the current-user key, then settings, and
        ' the first non-empty id wins. The machine key is only read here, never written.
        Try
            ' Nøkkelen er skapt i C:\Windows\SysWOW64\RegEdit.exe
            'RegEdit.exe HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node
            Dim uid As Guid
            Dim regkey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\ALTALIO AS\\Galderel")
            If regkey IsNot Nothing Then
                ' Brukes kun hvis vi vil at kiosk eller annen maskin delt på flere brukere skal identifiseres likt for brukere på ulike pc'er
                Guid.TryParse(CStr(regkey.GetValue("UniqueId")), uid)
                If uid <> Guid.Empty Then
                    Return uid
                End If
            End If
            regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\ALTALIO AS\\Galderel")
            If regkey IsNot Nothing Then
                Guid.TryParse(CStr(regkey.GetValue("UniqueId")), uid)
                If uid <> Guid.Empty Then
                    Return uid
                End If
            End If

            uid = My.Settings.UniqueId
            ' A new GUID is made only when createNewGuid is set, so otherwise this can still
            ' return Empty.
            If uid = Guid.Empty AndAlso createNewGuid Then
                uid = Guid.NewGuid
            End If
            ' Any non-empty id is written to the current-user key, so the next call finds it at
            ' the second step. If that write fails, the id is kept in settings instead.
            If uid <> Guid.Empty Then
                Try
                    regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\ALTALIO AS\\Galderel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    regkey.SetValue("UniqueId", uid)
                    regkey.Flush()
                    regkey.Close()
                Catch ex As Exception
                    ' stander på at opprinnelig uid ikke blir endret til "ingen bruker"
                    My.Settings.UniqueId = uid
                    My.Settings.Save()
                End Try
            End If
            Return uid
        Catch ex As Exception
            ' Any other failure returns Empty.
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Queries WMI for each processor's name and joins the names with ", ". A failure during
    ''' enumeration keeps the names collected so far, and no results give an empty string.
    ''' </summary>
    Public Shared Function GetProcessor() As String
        Dim processors As New List(Of String)
        Using Searcher As New Management.ManagementObjectSearcher("Select Name from Win32_Processor")
            Try
                For Each proc As Management.ManagementObject In Searcher.Get
                    processors.Add(proc("Name"))
                Next
            Catch ex As Exception

            End Try
        End Using
        Return Join(processors.ToArray, ", ")
    End Function

End Class
