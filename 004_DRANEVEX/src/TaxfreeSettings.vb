' The tax-free form settings that Taxfree reads from My.Settings, as user settings next to the ones
' in My/Settings.Designer.vb: a line property and value that keep a line off the form, the food and
' normal VAT rates whose lines qualify, and the least amount per rate (Norwegian rates and limits).
Namespace My

    Partial Friend NotInheritable Class MySettings

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property GBDenyProperty() As String
            Get
                Return CType(Me("GBDenyProperty"), String)
            End Get
            Set
                Me("GBDenyProperty") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property GBDenyValue() As String
            Get
                Return CType(Me("GBDenyValue"), String)
            End Get
            Set
                Me("GBDenyValue") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("15")>
        Public Property GBFootVat() As Decimal
            Get
                Return CType(Me("GBFootVat"), Decimal)
            End Get
            Set
                Me("GBFootVat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("25")>
        Public Property GBNormalVat() As Decimal
            Get
                Return CType(Me("GBNormalVat"), Decimal)
            End Get
            Set
                Me("GBNormalVat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("285")>
        Public Property GBFoodLimit() As Decimal
            Get
                Return CType(Me("GBFoodLimit"), Decimal)
            End Get
            Set
                Me("GBFoodLimit") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("315")>
        Public Property GBNormalLimit() As Decimal
            Get
                Return CType(Me("GBNormalLimit"), Decimal)
            End Get
            Set
                Me("GBNormalLimit") = value
            End Set
        End Property
    End Class
End Namespace
