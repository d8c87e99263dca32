' Manages the application's licence: it checks the stored licence fields against their encrypted
' codes, counts concurrent seats in a Users table, and keeps the licence in step with a remote
' licence web service. A Setup object carries all licence data. CheckLicence reads it, while
' ReadLicenceFile, GetLicenceFromWeb and the background completion handler write it, save it and
' clear the Users table when the seat limit drops. A setup with Users = 0 and a non-empty
' MainCompanyConString is treated as a sub-company, and Login, Logout, ResetUsers and ListUsers
' then work on the main company's database instead of the current one. Logout deletes the seat row
' that Login adds or refreshes, so the two are meant to be called as a pair for each machine and
' user.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Net
Imports Microsoft.Win32
Imports DRANEVEX.no.galderel.galderellicence

Public Class Licence

    ''' <summary>
    ''' Holds the message from the most recent failure. The Login overloads reset it to empty on
    ''' success, but CheckLicence does not clear it when it returns Valid, so an older message can
    ''' remain.
    ''' </summary>
    Private mError As String

    Public Sub New()
    End Sub

    Public ReadOnly Property [Error] As String
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns the licence state for the given setup and sets mError for NotValid and Expired. A
    ''' sub-company is judged only by its own expiry date and the main company's licence number. Any
    ''' other setup must match each encrypted code that applies before the expiry and user-count
    ''' checks run.
    ''' </summary>
    Public Function CheckLicence(Setup As Setup) As LicenceState
        Dim licenceName As String
        ' Sub-company path. The encrypted codes are not checked here, so a sub-company is Valid
        ' once it is unexpired and the main company's stored licence number is not 1000.
        If Not String.IsNullOrEmpty(Setup.MainCompanyConString) Then
            ' The comparison is strict, so the licence still counts on its expiry date itself.
            ' Now.Date drops the time of day before comparing.
            If Now.Date > Setup.ExpireDate Then
                mError = "Lisensen på hovedfirmaet er utgått"
                Return LicenceState.Expired
            End If
            Try
                Using con As New SqlConnection(Setup.MainCompanyConString)
                    ' ExecuteScalar reads the first column of the first row of Setup, and that
                    ' value is compared with 1000 in a late-bound comparison.
                    Dim cmd As New SqlCommand("select licenceno from Setup", con)
                    con.Open()
                    If cmd.ExecuteScalar() = 1000 Then
                        con.Close()
                        mError = "Kan ikke kjøre underfirma med demolisens. Legg inn korrekt lisens på hovedfirmaet."
                        Return LicenceState.NotValid
                    End If
                    con.Close()
                End Using
            Catch ex As Exception
                ' Any failure to connect or query, including a bad connection string, ends as
                ' NotValid instead of propagating to the caller.
                mError = "Noe er galt med lisensen på hovedfirmaet."
                Return LicenceState.NotValid
            End Try
            Return LicenceState.Valid
        End If

        ' Name and Name2 are joined with a tab, the same separator ReadLicenceFile splits the name
        ' line on, so the signed text matches what the licence file carried.
        If Setup.Name2 <> String.Empty Then
            licenceName = Setup.Name & vbTab & Setup.Name2
        Else
            licenceName = Setup.Name
        End If

        ' The signed text joins the name, user count, address, zip, city, expiry date as
        ' dd.MM.yyyy and company number. It is encrypted with LicenceNo as the key and compared
        ' with LicenceCode. In the shared light version the literal suffix LightVersion is
        ' appended first, so a code made for one edition fails in the other. For example, Users 5
        ' adds the text 5 between the name and the address.
        If DRANEVEX.Setup.SharedLightVersion Then
            ' OrElse short-circuits, so an empty licence number fails before Encrypt is called.
            If Setup.LicenceNo = String.Empty OrElse Setup.LicenceCode <> PELLANOR.Encrypting.Encrypt(licenceName & Setup.Users & Setup.MailingAddress & Setup.MailingZip & Setup.MailingCity & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo & "LightVersion", Setup.LicenceNo) Then
                mError = "Lisensen er ugyldig"
                Return LicenceState.NotValid
            End If
        ElseIf Setup.LicenceNo = String.Empty OrElse Setup.LicenceCode <> PELLANOR.Encrypting.Encrypt(licenceName & Setup.Users & Setup.MailingAddress & Setup.MailingZip & Setup.MailingCity & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo, Setup.LicenceNo) Then
            mError = "Lisensen er ugyldig"
            Return LicenceState.NotValid
        End If

        ' The second code is required only when external users or article receiving are enabled.
        ' Its signed text joins the integer and the Boolean as text: ExternalUsers 2 and
        ' ReceiveArticles False give 2False.
        If Setup.ExternalUsers > 0 OrElse Setup.ReceiveArticles Then
            If Setup.LicenceCode2 <> PELLANOR.Encrypting.Encrypt(Setup.ExternalUsers & Setup.ReceiveArticles, Setup.LicenceNo) Then
                mError = "Håndterminal brukere eller mottak varedistribusjon ugyldig"
                Return LicenceState.NotValid
            End If
        End If

        ' The third code covers waiters, the service flag and the pro edition. It also includes
        ' the expiry date and company number, so changing either of those invalidates this code as
        ' well. Waiters 0, service False and ProVersion True give text that starts 0FalseTrue,
        ' followed by the date.
        If Setup.Waiters > 0 OrElse Setup.ALTALIOService OrElse Setup.ProVersion Then
            If Setup.LicenceCode3 <> PELLANOR.Encrypting.Encrypt(Setup.Waiters & Setup.ALTALIOService & Setup.ProVersion & Setup.ExpireDate.ToString("dd.MM.yyyy") & Setup.CompanyNo, Setup.LicenceNo) Then
                mError = "Antall servitører, Altalio Service eller Proversjon er ugyldig"
                Return LicenceState.NotValid
            End If
        End If

        ' Expiry is tested only after all codes match, so a licence with a mismatching code
        ' reports NotValid even when it has also expired.
        If Now.Date > Setup.ExpireDate Then
            mError = "Lisensen er utgått"
            Return LicenceState.Expired
        ElseIf Setup.Users = 0 AndAlso Setup.MainCompanyConString = String.Empty Then
            Return LicenceState.NoUsersThisMonth
        Else
            Return LicenceState.Valid
        End If
    End Function

    ''' <summary>
    ''' Returns whether the given machine and user already hold a row in Users, without adding or
    ''' refreshing one. For a sub-company it first requires the sub-company's own row in the main
    ''' database, then looks the user up there too.
    ''' </summary>
    Public Shared Function VerifyLogin(Database As String, ComputerName As String, UserName As String) As Boolean
        Dim con As New SqlConnection(Database)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Select Users, MainCompanyConString from setup"
        con.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        ' The parameters are declared here and filled just before each lookup below. The first
        ' query uses none of them.
        cmd.Parameters.Add("ComputerName", SqlDbType.VarChar)
        cmd.Parameters.Add("UserName", SqlDbType.VarChar)
        If reader.HasRows Then
            reader.Read()
            ' Users = 0 with a main-company connection string marks a sub-company. The connection
            ' is closed before its ConnectionString is changed, because SqlConnection accepts a
            ' new string only while closed.
            If reader.GetInt32(0) = 0 AndAlso reader.GetString(1) <> String.Empty Then
                Database = reader.GetString(1)
                reader.Close()
                con.Close()
                con.ConnectionString = Database
                cmd.CommandText = "Select UserId from users where ComputerName=@ComputerName and UserName=@UserName"
                ' Login(Setup) registers a sub-company with CurrentDatabase as both the computer
                ' and the user name, so the same value is searched for here.
                cmd.Parameters("ComputerName").Value = PELLANOR.Database.CurrentDatabase
                cmd.Parameters("UserName").Value = PELLANOR.Database.CurrentDatabase
                con.Open()
                ' When no row matches, ExecuteScalar yields Nothing and CInt turns it into 0, so a
                ' missing row returns False.
                If CInt(cmd.ExecuteScalar()) = 0 Then
                    con.Close()
                    Return False
                End If
            Else
                reader.Close()
            End If
        End If
        cmd.Parameters("ComputerName").Value = ComputerName
        cmd.Parameters("UserName").Value = UserName
        cmd.CommandText = "Select UserId from users where ComputerName=@ComputerName and UserName=@UserName"
        ' Runs against whatever database the connection now points at: the main company for a
        ' sub-company, otherwise the one passed in.
        Dim userId As Integer = CInt(cmd.ExecuteScalar())
        con.Close()
        cmd.Dispose()
        con.Dispose()
        cmd = Nothing
        con = Nothing
        ' Only a positive UserId counts as a match. A missing row (0) reads as not logged in.
        If userId > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Claims or refreshes a seat for the machine and user in the given database. The users column
    ''' of setup is the seat limit, and each Users row is one seat. A user who already has a row
    ''' refreshes InDate and is let in. A new user takes a free seat if one exists, otherwise only
    ''' after rows idle more than ten hours are purged.
    ''' </summary>
    Public Function Login(Database As String, ComputerName As String, UserName As String) As Boolean
        Using con As New SqlConnection(Database)
            Dim cmd As SqlCommand = con.CreateCommand()
            Dim maxUsers As Integer
            Try
                con.Open()
            Catch ex As Exception
                mError = "Kunne ikke koble til databasen " & PELLANOR.Database.DataBaseName(Database)
                Return False
            End Try
            ' A NULL limit becomes 0 through isnull.
            cmd.CommandText = "Select isnull(users,0) from setup"
            maxUsers = CInt(cmd.ExecuteScalar())
            ' A negative limit is used as its absolute value, so -3 allows three seats.
            If maxUsers < 0 Then
                maxUsers = Math.Abs(maxUsers)
            End If
            cmd.CommandText = "Select count(UserID) from users"
            ' A seat is free. The user's InDate is refreshed, and a new row is inserted only when
            ' the update touched no row.
            If cmd.ExecuteScalar() < maxUsers Then
                cmd.Parameters.AddWithValue("ComputerName", ComputerName)
                cmd.Parameters.AddWithValue("UserName", UserName)
                cmd.CommandText = "Update Users set InDate=getdate() where ComputerName=@ComputerName and UserName=@UserName"
                If cmd.ExecuteNonQuery() = 0 Then
                    cmd.CommandText = "Insert into Users (ComputerName, UserName, InDate) values (@ComputerName, @UserName, getdate())"
                    cmd.ExecuteNonQuery()
                End If
            Else
                ' Seats are full. A user who already holds a row gets in by refreshing it, without
                ' a new count.
                cmd.Parameters.AddWithValue("ComputerName", ComputerName)
                cmd.Parameters.AddWithValue("UserName", UserName)
                cmd.CommandText = "Update Users set InDate=getdate() where ComputerName=@ComputerName and UserName=@UserName"
                If cmd.ExecuteNonQuery() <> 0 Then
                    mError = String.Empty
                    con.Close()
                    Return True
                End If
                ' Otherwise rows whose InDate is more than ten hours back, counted by SQL Server
                ' as hour boundaries crossed, are deleted. If none were deleted, no seat can be
                ' freed and the login is refused.
                cmd.CommandText = "Delete from Users where datediff(hh, InDate,getdate())>10"
                If cmd.ExecuteNonQuery() <= 0 Then
                    mError = "Lisensen tillater ikke flere brukere enn " & CStr(maxUsers)
                    con.Close()
                    Return False
                End If
                cmd.CommandText = "Insert into Users (ComputerName, UserName, InDate) values (@ComputerName, @UserName, getdate())"
                cmd.ExecuteNonQuery()
            End If
            ' Recounts after the insert to catch concurrent logins that passed the first count. If
            ' the limit is now exceeded, this user's own row is removed again. Example: limit 3
            ' with three rows, one stale row purged, the insert brings it back to 3, which is not
            ' above 3, so the login succeeds.
            cmd.CommandText = "Select count(UserID) from users"
            If cmd.ExecuteScalar() > maxUsers Then
                cmd.CommandText = "Delete from Users where Computername=@ComputerName and UserName=@UserName"
                cmd.ExecuteNonQuery()
                mError = "Lisensen tillater ikke flere brukere enn " & CStr(maxUsers)
                con.Close()
                Return False
            End If
            mError = String.Empty
            con.Close()
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Logs the current Windows user in. If this machine holds a power-user GUID and the network is
    ''' up, it first asks the licence service for a power-user slot. OK, NoFreePowerUsers or Problem
    ''' ends the call there. Any other result, or an exception, falls through to the normal seat
    ''' count.
    ''' </summary>
    Public Function Login(Setup As Setup) As Boolean
        If My.Settings.PowerUserGUID <> Guid.Empty AndAlso My.Computer.Network.IsAvailable Then
            Try
                Dim service As New GaldeRelLicence()
                ' The service receives the licence number, machine name, Windows user and this
                ' machine's power-user GUID.
                Select Case service.LoginAsPowerUser(Setup.LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
                    Case LoginPowerUserResult.NoFreePowerUsers
                        mError = "Du er poweruser på denne lisensen, men det er ingen powerusers ledig"
                        Return False
                    Case LoginPowerUserResult.OK
                        mError = String.Empty
                        Return True
                    Case LoginPowerUserResult.Problem
                        mError = "Kunne ikke sjekke om det er ledige powerusers på grunn av et nettverksproblem"
                        Return False
                End Select
            Catch ex As Exception
            End Try
        End If
        ' A sub-company needs two seats in the main company's database. The first is for the
        ' sub-company itself, keyed by CurrentDatabase in both the computer and user columns. The
        ' second is for this machine and user. Each failure replaces the inner message with its
        ' own.
        If Setup.Users = 0 AndAlso Setup.MainCompanyConString <> String.Empty Then
            If Not Login(Setup.MainCompanyConString, PELLANOR.Database.CurrentDatabase, PELLANOR.Database.CurrentDatabase) Then
                mError = "Kunne ikke verifisere extrafirma i hovedfirmaet"
                Return False
            ElseIf Not Login(Setup.MainCompanyConString, My.Computer.Name, My.User.Name) Then
                mError = "Det er ikke nok samtidige brukere i hovedfirmaet for å logge inn på klienten"
                Return False
            Else
                Return True
            End If
        ElseIf Not Login(PELLANOR.Database.CurrentDatabase, My.Computer.Name, My.User.Name) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Clears every seat in whichever database holds the seats: the main company's for a
    ''' sub-company, otherwise the current one.
    ''' </summary>
    Public Shared Sub ResetUsers(setup As Setup)
        If setup.Users = 0 AndAlso setup.MainCompanyConString <> String.Empty Then
            ResetUsers(setup.MainCompanyConString)
        Else
            ResetUsers(PELLANOR.Database.CurrentDatabase)
        End If
    End Sub

    ''' <summary>
    ''' Deletes all rows of Users. If the connection cannot be opened it returns without error and
    ''' nothing is removed.
    ''' </summary>
    Public Shared Sub ResetUsers(Database As String)
        Dim con As New SqlConnection(Database)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Delete from Users"
        Try
            con.Open()
        Catch ex As Exception
            Return
        End Try
        cmd.ExecuteNonQuery()
        con.Close()
    End Sub

    ''' <summary>
    ''' Uses the same sub-company routing as ResetUsers.
    ''' </summary>
    Public Shared Function ListUsers(setup As Setup) As String
        If setup.Users = 0 AndAlso setup.MainCompanyConString <> String.Empty Then
            Return ListUsers(setup.MainCompanyConString)
        Else
            Return ListUsers(PELLANOR.Database.CurrentDatabase)
        End If
    End Function

    ''' <summary>
    ''' Returns one line per seat, made of InDate as dd.MMM HH.mm, the user name, and the computer
    ''' name in parentheses, joined with CRLF. Fixed messages are returned when the database cannot
    ''' be opened or holds no rows.
    ''' </summary>
    Public Shared Function ListUsers(Database As String) As String
        Dim con As New SqlConnection(Database)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Select InDate, UserName, ComputerName from Users"
        Dim reader As SqlDataReader
        Try
            con.Open()
        Catch ex As Exception
            Return "* Kunne ikke liste opp aktive brukere i basen *"
        End Try
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            Dim users As New List(Of String)
            While reader.Read()
                users.Add(reader.GetDateTime(0).ToString("dd.MMM HH.mm") & ", " & reader.GetString(1) & " (" & reader.GetString(2) & ")")
            End While
            con.Close()
            Return Join(users.ToArray(), vbCrLf)
        Else
            con.Close()
            Return "* Ingen innloggede brukere *"
        End If
    End Function

    ''' <summary>
    ''' Removes only this machine and user's seat row. Returns False only when the database cannot
    ''' be opened, and True even if no row matched.
    ''' </summary>
    Private Function Logout(Database As String) As Boolean
        Dim con As New SqlConnection(Database)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.Parameters.AddWithValue("ComputerName", My.Computer.Name)
        cmd.Parameters.AddWithValue("UserName", My.User.Name)
        cmd.CommandText = "Delete from Users where Computername=@ComputerName and UserName=@UserName"
        Try
            con.Open()
        Catch ex As Exception
            Return False
        End Try
        cmd.ExecuteNonQuery()
        con.Close()
        Return True
    End Function

    ''' <summary>
    ''' Frees the power-user slot first, which does nothing without a GUID. It then frees the seat
    ''' in the main or current database by the same sub-company rule as Login.
    ''' </summary>
    Public Function Logout(setup As Setup) As Boolean
        LogoutPowerUser(setup.LicenceNo)
        Dim result As Boolean
        If setup.Users = 0 AndAlso setup.MainCompanyConString <> String.Empty Then
            If Not Logout(setup.MainCompanyConString) Then
                result = False
            Else
                result = True
            End If
        ElseIf Not Logout(PELLANOR.Database.CurrentDatabase) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Contacts the service only when this machine holds a power-user GUID. A status dialog stays
    ''' up while the synchronous call runs and is unloaded once it returns.
    ''' </summary>
    Private Shared Sub LogoutPowerUser(Licenceno As String)
        If My.Settings.PowerUserGUID <> Guid.Empty Then
            Dim status As JSWC.Status = CType(PELLANOR.StatusDialog.GetStatusDialog("Venter på at PowerUser skal logges av", Nothing), JSWC.Status)
            Dim service As New GaldeRelLicence()
            service.LogoutAsPowerUser(Licenceno, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
            status.Unload()
        End If
    End Sub

    ''' <summary>
    ''' Creates and saves the machine's power-user GUID on first use. Every later login, logout and
    ''' unregister call sends that same GUID, so it must stay stable between them.
    ''' </summary>
    Public Shared Function RegisterPowerUser(LicenceNo As String) As RegisterAsPowerUserResult
        Dim service As New GaldeRelLicence()
        If My.Settings.PowerUserGUID = Guid.Empty Then
            My.Settings.PowerUserGUID = Guid.NewGuid()
            My.Settings.Save()
        End If
        Return service.RegisterAsPowerUser(LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
    End Function

    Public Shared Function UnregisterPowerUser(LicenceNo As String) As RegisterAsPowerUserResult
        ' With no GUID stored, LicenceHasNoPowerUsers is returned without contacting the service.
        If My.Settings.PowerUserGUID = Guid.Empty Then
            Return RegisterAsPowerUserResult.LicenceHasNoPowerUsers
        Else
            Dim service As New GaldeRelLicence()
            Return service.UnregisterAsPowerUser(LicenceNo, My.Computer.Name, My.User.Name, My.Settings.PowerUserGUID)
        End If
    End Function

    Public Sub ReadDistributorLogo(ByRef setup As Setup, Url As String)
        If My.Computer.Network.IsAvailable AndAlso Url <> String.Empty Then
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create("http://" & Url), HttpWebRequest)
                request.Timeout = 5000
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    Using responseStream As Stream = response.GetResponseStream()
                        Using ms As New MemoryStream()
                            responseStream.CopyTo(ms)
                            ' The body is copied through a MemoryStream because the response
                            ' stream's length need not be known in advance.
                            setup.DistributorLogo = ms.ToArray()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a licence file and copies it into Setup line by line. Returns False only
    ''' when the dialog is cancelled. The first nine lines are read in fixed order. Each later line
    ''' is read only if present, so a shorter file leaves the later fields as they were.
    ''' </summary>
    Public Function ReadLicenceFile(Setup As Setup) As Boolean
        Using dialog As New OpenFileDialog()
            If dialog.ShowDialog() = DialogResult.OK Then
                Dim oldUsers As Integer = Setup.Users
                ' The file is read as code page 1252, so non-ASCII characters in names and
                ' addresses come through as the same characters CheckLicence later signs.
                Dim reader As New StreamReader(dialog.FileName, System.Text.Encoding.GetEncoding(1252))
                Setup.LicenceNo = reader.ReadLine()
                ' A property passed ByRef to TryParse is copied back even when parsing fails. An
                ' unreadable date therefore sets ExpireDate to Date.MinValue, and an unreadable
                ' user count sets Users to 0.
                Date.TryParseExact(reader.ReadLine(), "dd.MM.yyyy", CultureInfo.CurrentCulture, DateTimeStyles.None, Setup.ExpireDate)
                Integer.TryParse(reader.ReadLine(), Setup.Users)
                ' Name and Name2 share one line, split on tab. Without a tab, Name2 is cleared.
                Dim names() As String = reader.ReadLine().Split(ControlChars.Tab)
                Setup.Name = names(0)
                If names.Length > 1 Then
                    Setup.Name2 = names(1)
                Else
                    Setup.Name2 = String.Empty
                End If
                Setup.MailingAddress = reader.ReadLine()
                Setup.MailingZip = reader.ReadLine()
                Setup.MailingCity = reader.ReadLine()
                Setup.CompanyNo = reader.ReadLine()
                Setup.LicenceCode = reader.ReadLine()
                ' The optional lines follow in this order: external users, receive articles,
                ' second code, distributor name, web, email, phone, logo URL, office-supply URL,
                ' info URL, light version, service flag, waiters, pro version, third code.
                If Not reader.EndOfStream Then
                    Integer.TryParse(reader.ReadLine(), Setup.ExternalUsers)
                End If
                If Not reader.EndOfStream Then
                    Boolean.TryParse(reader.ReadLine(), Setup.ReceiveArticles)
                End If
                If Not reader.EndOfStream Then
                    Setup.LicenceCode2 = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Setup.DitributorName = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Setup.DistributorWeb = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Setup.DistributorEmail = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Setup.DistributorPhone = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    ' This line holds a URL, and the logo is fetched right away while the file is
                    ' being read.
                    ReadDistributorLogo(Setup, reader.ReadLine())
                End If
                If Not reader.EndOfStream Then
                    Setup.OfficeSupplyUrl = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Setup.InfoPageUrl = reader.ReadLine()
                End If
                If Not reader.EndOfStream Then
                    Boolean.TryParse(reader.ReadLine(), Setup.LightVersion)
                End If
                If Not reader.EndOfStream Then
                    Boolean.TryParse(reader.ReadLine(), Setup.ALTALIOService)
                End If
                If Not reader.EndOfStream Then
                    Integer.TryParse(reader.ReadLine(), Setup.Waiters)
                End If
                If Not reader.EndOfStream Then
                    Boolean.TryParse(reader.ReadLine(), Setup.ProVersion)
                End If
                If Not reader.EndOfStream Then
                    Setup.LicenceCode3 = reader.ReadLine()
                End If
                reader.Close()
                ' For any licence number other than 1000, contact fields that still hold these
                ' exact preset values are cleared before saving.
                If Setup.LicenceNo <> "1000" Then
                    If Setup.Telephone = "555 01 001" Then
                        Setup.Telephone = String.Empty
                    End If
                    If Setup.Telephone = "555 01 002" Then
                        Setup.Telephone = String.Empty
                    End If
                    If Setup.CompanyNo = "900 000 001" Then
                        Setup.CompanyNo = String.Empty
                    End If
                    If Setup.Telefax = "555 01 003" Then
                        Setup.Telefax = String.Empty
                    End If
                    If Setup.CompanyEmail = "post@vendor.example" Then
                        Setup.CompanyEmail = String.Empty
                    End If
                    If Setup.CompanyWeb = "www.vendor.example" Then
                        Setup.CompanyWeb = String.Empty
                    End If
                    If Setup.CompanyWeb = "www.vendor-shop.example" Then
                        Setup.CompanyWeb = String.Empty
                    End If
                    If Setup.BankAccount = "1234.56.789012" Then
                        Setup.BankAccount = String.Empty
                    End If
                End If
                ' Setup is saved before the seat reset below, so the reset uses the new limit and
                ' routing.
                Setup.Save()
                ' A lower seat limit than before clears all seat rows, so every seat has to be
                ' taken again under the new limit.
                If Setup.Users < oldUsers Then
                    ResetUsers(Setup)
                End If
                Return True
            End If
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Sends this installation's environment to the licence service in the background: program and
    ''' database versions, OS, SQL Server details, processor, memory, unique id, and a set of
    ''' settings. A feature that is not in use is sent as -1 instead of its configured value. Any
    ''' exception, for example from CDbl on a non-numeric licence number, is swallowed.
    ''' </summary>
    Public Shared Sub UpdateVersionNo(Setup As Setup, ProgramVersion As String, IsNetworkDeployed As Boolean, updateLocation As String)
        Try
            Dim service As New GaldeRelLicence()
            Dim sqlInfo As PELLANOR.SqlInfo = PELLANOR.Database.GetSqlInfo()
            ' A new unique id is created only when the licence number is not 1000. With 1000 and
            ' no stored id, Guid.Empty is sent.
            service.UpdateVersionNoAsync(Setup.LicenceNo, PELLANOR.Database.GetDbVersion().ToString(), My.Computer.Name, My.User.Name, ProgramVersion, IsNetworkDeployed, GetNetVersion(), My.Computer.Info.OSFullName & " (" & My.Computer.Info.OSVersion & If(Environment.Is64BitOperatingSystem, String.Empty, " 32bit") & ")", sqlInfo.ServerVersion, GetProcessor(), CLng(My.Computer.Info.TotalPhysicalMemory), GetUniqueIdentification(CDbl(Setup.LicenceNo) <> 1000), sqlInfo.ServerGuid, sqlInfo.ServerName, sqlInfo.DbName, sqlInfo.DbGuid, updateLocation, My.Settings.Language, If(My.Settings.ITUInUse, My.Settings.ItuDriver, -1), My.Settings.DisplayInUse, My.Settings.AutoOpenForm, My.Settings.WeightInUse, If(String.IsNullOrWhiteSpace(My.Settings.BookingPath), -1, My.Settings.BookingSystem), If(String.IsNullOrWhiteSpace(My.Settings.CashMachineConnectString), -1, My.Settings.CashMachineType), My.Settings.CustomerScreenNo, My.Settings.CustomerScreenImageCatalog, If(String.IsNullOrWhiteSpace(My.Settings.WebRegisterUrl), -1, My.Settings.WebregisterVersion), My.Settings.UseInternalEmail, My.Settings.SelfServiceOrderForm, My.Computer.Screen.WorkingArea.Width, My.Computer.Screen.WorkingArea.Height)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends an exception report in the background. The names of all open forms follow the
    ''' exception text after a blank line, and the active form's name is sent when there is one.
    ''' Errors while reporting are swallowed, so reporting never throws to its caller.
    ''' </summary>
    Public Shared Sub ReportError(e As Exception)
        Dim service As GaldeRelLicence
        Dim formNames As List(Of String)
        Try
            service = New GaldeRelLicence()
            formNames = New List(Of String)
            For Each frm As Form In Application.OpenForms
                formNames.Add(frm.Name)
            Next
            ' ActiveForm is Nothing when no form of this application has focus, so an empty form
            ' name is sent instead.
            If Form.ActiveForm Is Nothing Then
                service.ReportErrorAsync(Setup.SharedLicenceNo, My.Computer.Name, My.User.Name, My.Application.Info.Version.ToString(), GetNetVersion(), My.Computer.Info.OSFullName, PELLANOR.Database.GetSQLVersion().ToString(), String.Empty, e.Message, e.ToString() & vbCrLf & vbCrLf & Join(formNames.ToArray(), vbCrLf), CLng(My.Computer.Info.TotalPhysicalMemory), CLng(My.Computer.Info.AvailablePhysicalMemory))
            Else
                service.ReportErrorAsync(Setup.SharedLicenceNo, My.Computer.Name, My.User.Name, My.Application.Info.Version.ToString(), GetNetVersion(), My.Computer.Info.OSFullName, PELLANOR.Database.GetSQLVersion().ToString(), Form.ActiveForm.Name, e.Message, e.ToString() & vbCrLf & vbCrLf & Join(formNames.ToArray(), vbCrLf), CLng(My.Computer.Info.TotalPhysicalMemory), CLng(My.Computer.Info.AvailablePhysicalMemory))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reports the installed .NET Framework version from the registry. It tries the v4 Full key
    ''' first, then v4 Client, v3.5, v3.0 and v2.0.50727, and returns the first match. Returns Error
    ''' if reading the registry throws and Unknown when no key matches.
    ''' </summary>
    Public Shared Function GetNetVersion() As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
                If key IsNot Nothing Then
                    Dim version As String
                    Dim install As String
                    ' A missing Release value converts to 0 and falls past every threshold to the
                    ' Version and Install checks. The thresholds are tested from the highest down,
                    ' so the first one met is the newest version present; a Release of 461808
                    ' returns 4.7.2.
                    Dim release As Integer = CInt(key.GetValue("Release"))
                    If release >= 528040 Then
                        Return "4.8"
                    End If
                    If release >= 461808 Then
                        Return "4.7.2"
                    End If
                    If release >= 461308 Then
                        Return "4.7.1"
                    End If
                    If release >= 460798 Then
                        Return "4.7"
                    End If
                    If release >= 394802 Then
                        Return "4.6.2"
                    End If
                    If release >= 394254 Then
                        Return "4.6.1"
                    End If
                    If release >= 393295 Then
                        Return "4.6"
                    End If
                    If release >= 379893 Then
                        Return "4.5.2"
                    End If
                    If release >= 378675 Then
                        Return "4.5.1"
                    End If
                    If release >= 378389 Then
                        Return "4.5"
                    End If
                    ' Version is used only when Release is below all thresholds. Install must read
                    ' exactly 1 before the generic label is returned.
                    version = CStr(key.GetValue("Version"))
                    If version IsNot Nothing Then
                        Return version
                    End If
                    install = CStr(key.GetValue("Install"))
                    If install IsNot Nothing And install = "1" Then
                        Return "v4.0 Full"
                    End If
                End If
            End Using
            ' The same Version-then-Install fallback is repeated for each older key in turn.
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Client\")
                If key IsNot Nothing Then
                    Dim version As String = CStr(key.GetValue("Version"))
                    If version IsNot Nothing Then
                        Return version
                    End If
                    Dim install As String = CStr(key.GetValue("Install"))
                    If install IsNot Nothing And install = "1" Then
                        Return "v4.0 Client"
                    End If
                End If
            End Using
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5\")
                If key IsNot Nothing Then
                    Dim version As String = CStr(key.GetValue("Version"))
                    If version IsNot Nothing Then
                        Return version
                    End If
                    Dim install As String = CStr(key.GetValue("Install"))
                    If install IsNot Nothing And install = "1" Then
                        Return "v3.5"
                    End If
                End If
            End Using
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.0\")
                If key IsNot Nothing Then
                    Dim version As String = CStr(key.GetValue("Version"))
                    If version IsNot Nothing Then
                        Return version
                    End If
                    Dim install As String = CStr(key.GetValue("Install"))
                    If install IsNot Nothing And install = "1" Then
                        Return "v3.0"
                    End If
                End If
            End Using
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v2.0.50727\")
                If key IsNot Nothing Then
                    Dim version As String = CStr(key.GetValue("Version"))
                    If version IsNot Nothing Then
                        Return version
                    End If
                    Dim install As String = CStr(key.GetValue("Install"))
                    If install IsNot Nothing And install = "1" Then
                        Return "v2.0"
                    End If
                End If
            End Using
        Catch ex As Exception
            Return "Error"
        End Try
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Starts a background licence fetch, which GetLicenceCompletedEventHandler applies when it
    ''' completes. Errors while starting the call are swallowed.
    ''' </summary>
    Public Shared Sub GetLicenceFromWebAsync()
        Try
            Dim service As New GaldeRelLicence()
            AddHandler service.GetLicenceCompleted, AddressOf GetLicenceCompletedEventHandler
            service.GetLicenceAsync(Setup.SharedLicenceNo)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies a fetched licence to a freshly constructed Setup. Licence fields are updated only
    ''' for a company with its own seats, meaning Users &gt; 0 and no main-company connection.
    ''' Distributor fields are updated in either case. Setup is saved only when something changed,
    ''' and all seats are cleared when the user limit fell. Any exception is swallowed.
    ''' </summary>
    Private Shared Sub GetLicenceCompletedEventHandler(sender As Object, e As GetLicenceCompletedEventArgs)
        Try
            Dim currentSetup As New Setup()
            ' A reply for a different licence number leaves Setup untouched.
            If currentSetup.LicenceNo = e.Result.LicenceNo Then
                Dim oldUsers As Integer = currentSetup.Users
                Dim changed As Boolean = False
                If currentSetup.Users > 0 AndAlso currentSetup.MainCompanyConString = String.Empty Then
                    If SetProperty(currentSetup.LicenceNo, e.Result.LicenceNo) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.ExpireDate, e.Result.ExpireDate) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.Users, e.Result.Users) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.Name, e.Result.LicenceName) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.Name2, e.Result.SubName) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.MailingAddress, e.Result.Address) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.MailingZip, e.Result.Zip) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.MailingCity, e.Result.City) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.CompanyNo, e.Result.CompanyNo) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.LicenceCode, e.Result.LicenceCode) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.ExternalUsers, e.Result.HandHeldCount) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.ReceiveArticles, e.Result.Distribution) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.LicenceCode2, e.Result.LicenceCode2) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.LightVersion, e.Result.LightVersion) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.ALTALIOService, e.Result.ALTALIOService) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.Waiters, e.Result.Waiters) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.ProVersion, e.Result.ProVersion) Then
                        changed = True
                    End If
                    If SetProperty(currentSetup.LicenceCode3, e.Result.LicenceCode3) Then
                        changed = True
                    End If
                End If
                ' Distributor details are refreshed for sub-companies too, since they are outside
                ' the Users > 0 guard above.
                If SetProperty(currentSetup.DitributorName, e.Result.Distributor) Then
                    changed = True
                End If
                If SetProperty(currentSetup.DistributorWeb, e.Result.DistributorWeb) Then
                    changed = True
                End If
                If SetProperty(currentSetup.DistributorEmail, e.Result.DistributorEmail) Then
                    changed = True
                End If
                If SetProperty(currentSetup.DistributorPhone, e.Result.DistributorPhone) Then
                    changed = True
                End If
                If SetProperty(currentSetup.DistributorLogo, e.Result.DistributorLogo) Then
                    changed = True
                End If
                If SetProperty(currentSetup.OfficeSupplyUrl, e.Result.DistributorsOfficeSupplyUrl) Then
                    changed = True
                End If
                If SetProperty(currentSetup.InfoPageUrl, e.Result.InfoPageUrl) Then
                    changed = True
                End If
                If changed Then
                    currentSetup.Save()
                End If
                If currentSetup.Users < oldUsers Then
                    ResetUsers(currentSetup)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each SetProperty overload assigns value to prop only when the two differ and reports whether
    ''' it did. Callers pass Setup properties, which VB copies back after the call, and set changed
    ''' on True so that Setup is saved once at the end.
    ''' </summary>
    Private Shared Function SetProperty(ByRef prop As String, ByRef value As String) As Boolean
        If prop <> value Then
            prop = value
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function SetProperty(ByRef prop As Date, ByRef value As Date) As Boolean
        If prop <> value Then
            prop = value
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function SetProperty(ByRef prop As Integer, ByRef value As Integer) As Boolean
        If prop <> value Then
            prop = value
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Function SetProperty(ByRef prop As Boolean, ByRef value As Boolean) As Boolean
        If prop <> value Then
            prop = value
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Arrays are compared by content. The same reference, or both Nothing, counts as equal.
    ''' Exactly one Nothing, or a different length, counts as changed. Otherwise SequenceEqual
    ''' decides: two distinct arrays {1,2} and {1,2} return False and leave prop as it is.
    ''' </summary>
    Private Shared Function SetProperty(ByRef prop As Byte(), ByRef value As Byte()) As Boolean
        If prop Is value Then
            Return False
        ElseIf prop Is Nothing AndAlso value Is Nothing Then
            Return False
        ElseIf prop Is Nothing OrElse value Is Nothing Then
            prop = value
            Return True
        ElseIf prop.Length <> value.Length Then
            prop = value
            Return True
        ElseIf prop.SequenceEqual(value) Then
            Return False
        Else
            prop = value
            Return True
        End If
    End Function

    ''' <summary>
    ''' Computes Day × (Year − Month) from the current local date and returns it as a decimal
    ''' string. For example, day 10 of month 3 gives 10 × Year − 30. The value changes every day, so
    ''' a code matches only on the day it is produced.
    ''' </summary>
    Public Shared Function GetActivateCode() As String
        Return CStr(Now.Year * Now.Day - Now.Month * Now.Day)
    End Function

    ''' <summary>
    ''' Synchronous form of the background update. It fetches the licence for Setup.LicenceNo and
    ''' copies every licence and distributor field. Sub-companies are refused up front. Unlike the
    ''' completion handler, it neither compares the returned licence number with the local one nor
    ''' requires Users &gt; 0.
    ''' </summary>
    Public Shared Function GetLicenceFromWeb(Setup As Setup) As CheckLicenceFromWebResult
        If Setup.Users = 0 AndAlso Setup.MainCompanyConString <> String.Empty Then
            Return CheckLicenceFromWebResult.CannotUpdateSubFirm
        ElseIf My.Computer.Network.IsAvailable Then
            Try
                Dim oldUsers As Integer = Setup.Users
                Dim service As New GaldeRelLicence()
                Dim info As LicenceInfo = service.GetLicence(Setup.LicenceNo)
                Dim changed As Boolean = False
                If SetProperty(Setup.LicenceNo, info.LicenceNo) Then
                    changed = True
                End If
                If SetProperty(Setup.ExpireDate, info.ExpireDate) Then
                    changed = True
                End If
                If SetProperty(Setup.Users, info.Users) Then
                    changed = True
                End If
                If SetProperty(Setup.Name, info.LicenceName) Then
                    changed = True
                End If
                If SetProperty(Setup.Name2, info.SubName) Then
                    changed = True
                End If
                If SetProperty(Setup.MailingAddress, info.Address) Then
                    changed = True
                End If
                If SetProperty(Setup.MailingZip, info.Zip) Then
                    changed = True
                End If
                If SetProperty(Setup.MailingCity, info.City) Then
                    changed = True
                End If
                If SetProperty(Setup.CompanyNo, info.CompanyNo) Then
                    changed = True
                End If
                If SetProperty(Setup.LicenceCode, info.LicenceCode) Then
                    changed = True
                End If
                If SetProperty(Setup.ExternalUsers, info.HandHeldCount) Then
                    changed = True
                End If
                If SetProperty(Setup.ReceiveArticles, info.Distribution) Then
                    changed = True
                End If
                If SetProperty(Setup.LicenceCode2, info.LicenceCode2) Then
                    changed = True
                End If
                If SetProperty(Setup.DitributorName, info.Distributor) Then
                    changed = True
                End If
                If SetProperty(Setup.DistributorWeb, info.DistributorWeb) Then
                    changed = True
                End If
                If SetProperty(Setup.DistributorEmail, info.DistributorEmail) Then
                    changed = True
                End If
                If SetProperty(Setup.DistributorPhone, info.DistributorPhone) Then
                    changed = True
                End If
                If SetProperty(Setup.DistributorLogo, info.DistributorLogo) Then
                    changed = True
                End If
                If SetProperty(Setup.OfficeSupplyUrl, info.DistributorsOfficeSupplyUrl) Then
                    changed = True
                End If
                If SetProperty(Setup.InfoPageUrl, info.InfoPageUrl) Then
                    changed = True
                End If
                If SetProperty(Setup.LightVersion, info.LightVersion) Then
                    changed = True
                End If
                If SetProperty(Setup.ALTALIOService, info.ALTALIOService) Then
                    changed = True
                End If
                If SetProperty(Setup.Waiters, info.Waiters) Then
                    changed = True
                End If
                If SetProperty(Setup.ProVersion, info.ProVersion) Then
                    changed = True
                End If
                If SetProperty(Setup.LicenceCode3, info.LicenceCode3) Then
                    changed = True
                End If
                If changed Then
                    Setup.Save()
                End If
                If Setup.Users < oldUsers Then
                    ResetUsers(Setup)
                End If
                ' LicenceUpdated is returned whenever the service answered, whether or not any
                ' field changed. An exception during the fetch or the save maps to
                ' NoContactWithServer.
                Return CheckLicenceFromWebResult.LicenceUpdated
            Catch ex As Exception
                Return CheckLicenceFromWebResult.NoContactWithServer
            End Try
        Else
            Return CheckLicenceFromWebResult.NoNetworkConnection
        End If
    End Function

    ''' <summary>
    ''' Returns the machine's stable id, looked up in the local-machine registry key, then the
    ''' current-user key, then settings. An id found in the registry is returned unchanged. An id
    ''' from settings, or a new one when createNewGuid is True, is written to the current-user key,
    ''' and to settings if that write fails. Returns Guid.Empty when nothing is stored and no new id
    ''' may be created, or on any error.
    ''' </summary>
    Public Shared Function GetUniqueIdentification(createNewGuid As Boolean) As Guid
        Try
            Dim id As Guid
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ALTALIO AS\\Galderel")
            If key IsNot Nothing Then
                Guid.TryParse(CStr(key.GetValue("UniqueId")), id)
                If id <> Guid.Empty Then
                    Return id
                End If
            End If
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\\ALTALIO AS\\Galderel")
            If key IsNot Nothing Then
                Guid.TryParse(CStr(key.GetValue("UniqueId")), id)
                If id <> Guid.Empty Then
                    Return id
                End If
            End If
            id = My.Settings.UniqueId
            If id = Guid.Empty Then
                If createNewGuid Then
                    id = Guid.NewGuid()
                End If
            End If
            If id <> Guid.Empty Then
                Try
                    key = Registry.CurrentUser.CreateSubKey("SOFTWARE\\ALTALIO AS\\Galderel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    ' SetValue stores the Guid as its string form, which the TryParse calls above
                    ' read back.
                    key.SetValue("UniqueId", id)
                    key.Flush()
                    key.Close()
                Catch ex As Exception
                    My.Settings.UniqueId = id
                    My.Settings.Save()
                End Try
            End If
            Return id
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Lists every processor name WMI reports, joined with a comma and a space. If the query fails,
    ''' the names gathered so far are returned, possibly an empty string.
    ''' </summary>
    Public Shared Function GetProcessor() As String
        Dim names As New List(Of String)
        Using searcher As New ManagementObjectSearcher("Select Name from Win32_Processor")
            Try
                For Each processor As ManagementObject In searcher.Get()
                    names.Add(CStr(processor("Name")))
                Next
            Catch ex As Exception
            End Try
        End Using
        Return Join(names.ToArray(), ", ")
    End Function

    ''' <summary>
    ''' Outcome of GetLicenceFromWeb, with each numeric value fixed explicitly.
    ''' </summary>
    Public Enum CheckLicenceFromWebResult As Integer
        LicenceUpdated = 0
        CannotUpdateSubFirm = 1
        NoContactWithServer = 2
        NoNetworkConnection = 3
    End Enum

    ''' <summary>
    ''' Result of CheckLicence. mError carries the reason for NotValid and Expired.
    ''' </summary>
    Public Enum LicenceState As Integer
        Valid = 0
        NotValid = 1
        Expired = 2
        ''' <summary>
        ''' Returned for an own licence whose user count is 0, with no message set.
        ''' </summary>
        NoUsersThisMonth = 3
    End Enum

End Class
