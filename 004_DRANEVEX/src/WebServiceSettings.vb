' The addresses of the web services the references call, and of the REST APIs of Tripletex,
' PowerOffice Go, Visma eAccounting, Fiken and Uni Economy (login and API), as user settings of
' My.Settings next to the ones in My/Settings.Designer.vb. By default they point at this machine
' (127.0.0.1:8731, the IntegrationServer stand-in in stubs/IntegrationServer); a service it doesn't
' answer fails there, and the licence service is one of those, so every licence check is refused.
' DoNotDownloadWeborders is the web shop's own per-machine switch (WebShop.GetDoNotDownloadWeborders).
Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Every property here pairs a typed accessor with a key string in the settings indexer.
        ''' The key must equal the property name, because the base settings class looks the value up
        ''' by that name and throws when none matches, so rename both together.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/tripletex/v2/")>
        Public Property TripletexApiUrl() As String
            Get
                ' The indexer hands back an Object that CType turns into a String. A value the
                ' user saved, even an empty one, wins over the default in the attribute above.
                Return CType(Me("TripletexApiUrl"), String)
            End Get
            Set
                ' Assigning changes only the value held in memory; it reaches the user's
                ' configuration file when the settings are saved.
                Me("TripletexApiUrl") = value
            End Set
        End Property

        ''' <summary>
        ''' Same lookup and storage as the property above; the default base address ends in a slash,
        ''' like the other REST base addresses in this class.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/poweroffice/")>
        Public Property PowerOfficeGoApiUrl() As String
            Get
                Return CType(Me("PowerOfficeGoApiUrl"), String)
            End Get
            Set
                Me("PowerOfficeGoApiUrl") = value
            End Set
        End Property

        ''' <summary>
        ''' User scope lets each Windows user of the machine hold a different address for this API;
        ''' a user with none stored gets the default.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/eaccounting/")>
        Public Property VismaEAccountingUrl() As String
            Get
                Return CType(Me("VismaEAccountingUrl"), String)
            End Get
            Set
                Me("VismaEAccountingUrl") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/fiken/")>
        Public Property FikenUrl() As String
            Get
                Return CType(Me("FikenUrl"), String)
            End Get
            Set
                Me("FikenUrl") = value
            End Set
        End Property

        ''' <summary>
        ''' Like the four REST addresses above, this is a string with no check on its form; a
        ''' malformed value is returned as is and only fails where it is used.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/uni/")>
        Public Property UniEconomyUrl() As String
            Get
                Return CType(Me("UniEconomyUrl"), String)
            End Get
            Set
                Me("UniEconomyUrl") = value
            End Set
        End Property

        ''' <summary>
        ''' Two keys address authentication services: this one, whose default path runs through a
        ''' service folder, and the one two properties down. They are read separately, so pointing
        ''' one at another host leaves the other where it was.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/24so/AuthenticateService/Authenticate.asmx")>
        Public Property DRANEVEX_com_m24sevenoffice_api_Authenticate() As String
            Get
                Return CType(Me("DRANEVEX_com_m24sevenoffice_api_Authenticate"), String)
            End Get
            Set
                Me("DRANEVEX_com_m24sevenoffice_api_Authenticate") = value
            End Set
        End Property

        ''' <summary>
        ''' The account service has its own key, so moving all the authentication and account calls
        ''' to one host means changing each key in turn.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/24so/AccountService.asmx")>
        Public Property DRANEVEX_m24sevenoffice_AccountService_AccountService() As String
            Get
                Return CType(Me("DRANEVEX_m24sevenoffice_AccountService_AccountService"), String)
            End Get
            Set
                Me("DRANEVEX_m24sevenoffice_AccountService_AccountService") = value
            End Set
        End Property

        ''' <summary>
        ''' This is the second authentication address; nothing here keeps it in step with the first.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/24so/Authenticate.asmx")>
        Public Property DRANEVEX_m24sevenoffice_Authenticate_Authenticate() As String
            Get
                Return CType(Me("DRANEVEX_m24sevenoffice_Authenticate_Authenticate"), String)
            End Get
            Set
                Me("DRANEVEX_m24sevenoffice_Authenticate_Authenticate") = value
            End Set
        End Property

        ''' <summary>
        ''' Every address in this group shares one host and port in its default and differs only in
        ''' the path to its .asmx service page.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/GaldeRelGiftCard.asmx")>
        Public Property DRANEVEX_no_galderel_GaldeRelGiftCard_GaldeRelGiftCard() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_GaldeRelGiftCard_GaldeRelGiftCard"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_GaldeRelGiftCard_GaldeRelGiftCard") = value
            End Set
        End Property

        ''' <summary>
        ''' The path in the default is what the call uses; the casing of the property name has no
        ''' bearing on it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/GalderelLoyalty.asmx")>
        Public Property DRANEVEX_no_galderel_GaldeRelLoyalty_GalderelLoyalty() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_GaldeRelLoyalty_GalderelLoyalty"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_GaldeRelLoyalty_GalderelLoyalty") = value
            End Set
        End Property

        ''' <summary>
        ''' A value set through the property applies to the next read. An edit made to the
        ''' configuration file by hand is only seen after the settings are reloaded.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/WebShop.asmx")>
        Public Property DRANEVEX_no_galderel_WebShop() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_WebShop"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_WebShop") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/Dashboard.asmx")>
        Public Property DRANEVEX_no_galderel_dashboard_Dashboard() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_dashboard_Dashboard"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_dashboard_Dashboard") = value
            End Set
        End Property

        ''' <summary>
        ''' Only the stored string is returned; whether the address answers is found out only when a
        ''' call is made with it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/GaldeRelLicence.asmx")>
        Public Property DRANEVEX_no_galderel_galderellicence_GaldeRelLicence() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_galderellicence_GaldeRelLicence"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_galderellicence_GaldeRelLicence") = value
            End Set
        End Property

        ''' <summary>
        ''' Same shape as the properties above: user scope, a string key equal to the name, and a
        ''' default used until a value is stored.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/RelayServer.asmx")>
        Public Property DRANEVEX_no_galderel_webservices1_RelayServer() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_webservices1_RelayServer"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_webservices1_RelayServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/EmailTracking.asmx")>
        Public Property DRANEVEX_no_galderel_webservices_EmailTracking() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_webservices_EmailTracking"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_webservices_EmailTracking") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/galderel/SMS.asmx")>
        Public Property DRANEVEX_no_galderel_www_SMS() As String
            Get
                Return CType(Me("DRANEVEX_no_galderel_www_SMS"), String)
            End Get
            Set
                Me("DRANEVEX_no_galderel_www_SMS") = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the .asmx addresses above, this default ends in a plain service path with no page
        ''' name and no trailing slash.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/webshop/WebshopWSService")>
        Public Property DRANEVEX_no_obsatia_webshop_WebshopWSService() As String
            Get
                Return CType(Me("DRANEVEX_no_obsatia_webshop_WebshopWSService"), String)
            End Get
            Set
                Me("DRANEVEX_no_obsatia_webshop_WebshopWSService") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8731/hiptime/BookingEndpointService")>
        Public Property DRANEVEX_no_hiptime_BookingEndpointService() As String
            Get
                Return CType(Me("DRANEVEX_no_hiptime_BookingEndpointService"), String)
            End Get
            Set
                Me("DRANEVEX_no_hiptime_BookingEndpointService") = value
            End Set
        End Property

        ''' <summary>
        ''' The settings provider turns the default text False into a Boolean, so a user with
        ''' nothing stored gets False. User scope gives each Windows user of the machine a separate
        ''' value.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DoNotDownloadWeborders() As Boolean
            Get
                ' CType unboxes the stored Boolean. The value never comes back as Nothing, because
                ' a Boolean setting with no stored value still holds the converted default.
                Return CType(Me("DoNotDownloadWeborders"), Boolean)
            End Get
            Set
                ' Like the addresses, the switch is written to the user's configuration file only
                ' when the settings are saved.
                Me("DoNotDownloadWeborders") = value
            End Set
        End Property

    End Class

End Namespace
