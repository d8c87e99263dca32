Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class LocalizedStrings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ALTALIOService.LocalizedStrings", GetType(LocalizedStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to toegevoegd aan tafel.
        '''</summary>
        Friend Shared ReadOnly Property Added_to_table() As String
            Get
                Return ResourceManager.GetString("Added_to_table", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Medewerker niet gevonden.
        '''</summary>
        Friend Shared ReadOnly Property Employee_not_found() As String
            Get
                Return ResourceManager.GetString("Employee_not_found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Onvolledig bericht.
        '''</summary>
        Friend Shared ReadOnly Property Empty_message() As String
            Get
                Return ResourceManager.GetString("Empty_message", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Onvolledige referentie.
        '''</summary>
        Friend Shared ReadOnly Property Empty_reference() As String
            Get
                Return ResourceManager.GetString("Empty_reference", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ILLEGALWAARDE.
        '''</summary>
        Friend Shared ReadOnly Property Illegal_Value() As String
            Get
                Return ResourceManager.GetString("Illegal_Value", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Geen licentie voor ALTALIO server.
        '''</summary>
        Friend Shared ReadOnly Property Missing_ALTALIOService_licence() As String
            Get
                Return ResourceManager.GetString("Missing_ALTALIOService_licence", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to U moet upgraden.
        '''</summary>
        Friend Shared ReadOnly Property Must_upgrade() As String
            Get
                Return ResourceManager.GetString("Must_upgrade", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Geen recent bericht voor commando gevonden.
        '''</summary>
        Friend Shared ReadOnly Property No_last_packet_found_for_command() As String
            Get
                Return ResourceManager.GetString("No_last_packet_found_for_command", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Geen recent bericht voor toets gevonden.
        '''</summary>
        Friend Shared ReadOnly Property No_last_packet_found_for_key() As String
            Get
                Return ResourceManager.GetString("No_last_packet_found_for_key", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Er zijn geen users meer beschikbaar.
        '''</summary>
        Friend Shared ReadOnly Property No_more_users() As String
            Get
                Return ResourceManager.GetString("No_more_users", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Niet genoeg betaald.
        '''</summary>
        Friend Shared ReadOnly Property Not_enough_payed() As String
            Get
                Return ResourceManager.GetString("Not_enough_payed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Order gewijzigd.
        '''</summary>
        Friend Shared ReadOnly Property Order_changed() As String
            Get
                Return ResourceManager.GetString("Order_changed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Order is al afgehandeld.
        '''</summary>
        Friend Shared ReadOnly Property Order_is_settled() As String
            Get
                Return ResourceManager.GetString("Order_is_settled", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Order niet gevonden.
        '''</summary>
        Friend Shared ReadOnly Property Order_not_found() As String
            Get
                Return ResourceManager.GetString("Order_not_found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bestelregel gewijzigd.
        '''</summary>
        Friend Shared ReadOnly Property Orderline_changed() As String
            Get
                Return ResourceManager.GetString("Orderline_changed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bestelregel niet gevonden.
        '''</summary>
        Friend Shared ReadOnly Property Orderline_not_found() As String
            Get
                Return ResourceManager.GetString("Orderline_not_found", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Pakbon niet geprint.
        '''</summary>
        Friend Shared ReadOnly Property Pickinglist_not_printed() As String
            Get
                Return ResourceManager.GetString("Pickinglist_not_printed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Rekening niet geprint.
        '''</summary>
        Friend Shared ReadOnly Property Receipt_not_printed() As String
            Get
                Return ResourceManager.GetString("Receipt_not_printed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Status is niet actief.
        '''</summary>
        Friend Shared ReadOnly Property Status_is_not_active() As String
            Get
                Return ResourceManager.GetString("Status_is_not_active", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Onbekend betalingstype.
        '''</summary>
        Friend Shared ReadOnly Property Unknown_payment_type() As String
            Get
                Return ResourceManager.GetString("Unknown_payment_type", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Gebruiker is niet ingelogd.
        '''</summary>
        Friend Shared ReadOnly Property User_not_logged_in() As String
            Get
                Return ResourceManager.GetString("User_not_logged_in", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Verkeerd wachtwoord.
        '''</summary>
        Friend Shared ReadOnly Property Wrong_password() As String
            Get
                Return ResourceManager.GetString("Wrong_password", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
