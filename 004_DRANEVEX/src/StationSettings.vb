' This machine's own settings of the program (printers, the devices on the serial ports, the
' station's department, location and employee, booking and statistics choices), as user settings of
' My.Settings next to My/Settings.Designer.vb and WebServiceSettings.vb. Setup.Refresh reads them and
' Setup.Save writes them back. By default no device is in use, printing goes to the default printer
' and no file path is set.
Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' User-scoped, so each Windows user of this machine keeps a separate stored value. When
        ''' nothing has been stored, the default text in DefaultSettingValueAttribute is converted
        ''' to the property type on first load.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property AccountingJournalPath() As String
            Get
                ' The indexer key must spell the property name exactly. A key that matches no
                ' declared setting makes the indexer throw, and renaming only the property leaves
                ' the key pointing at nothing.
                Return CType(Me("AccountingJournalPath"), String)
            End Get
            Set
                ' Assigning through the indexer first raises SettingChanging, where a handler can
                ' cancel the change, and then PropertyChanged after the value is stored. The
                ' change stays in memory until the settings are saved.
                Me("AccountingJournalPath") = value
            End Set
        End Property

        ''' <summary>
        ''' Declared as String although its default text is "False". Reads give that text rather
        ''' than a Boolean, so any test of it must compare or convert strings.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AlertNotInStock() As String
            Get
                Return CType(Me("AlertNotInStock"), String)
            End Get
            Set
                Me("AlertNotInStock") = value
            End Set
        End Property

        ''' <summary>
        ''' Free file name text kept per user; nothing in this property checks that the name exists
        ''' or is valid.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ArticleExportFileName() As String
            Get
                Return CType(Me("ArticleExportFileName"), String)
            End Get
            Set
                Me("ArticleExportFileName") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "False" converts to Boolean False on first load, and every Boolean
        ''' setting below with that default starts the same way.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AskOrderCount() As Boolean
            Get
                ' CType unboxes the Object returned by the indexer; a stored value that can't be
                ' read as Boolean falls back to the converted default.
                Return CType(Me("AskOrderCount"), Boolean)
            End Get
            Set
                Me("AskOrderCount") = value
            End Set
        End Property

        ''' <summary>
        ''' A flag separate from AskOrderCount. Each is stored and read on its own, so setting one
        ''' leaves the other unchanged.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AskOrderCountOnPark() As Boolean
            Get
                Return CType(Me("AskOrderCountOnPark"), Boolean)
            End Get
            Set
                Me("AskOrderCountOnPark") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0; which numbers are meaningful is decided by the code that reads
        ''' it, not here.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property AutoOpenForm() As Integer
            Get
                Return CType(Me("AutoOpenForm"), Integer)
            End Get
            Set
                Me("AutoOpenForm") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer customer number with default 0, read back as a plain Integer through CType.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property BookingCustomerNo() As Integer
            Get
                Return CType(Me("BookingCustomerNo"), Integer)
            End Get
            Set
                Me("BookingCustomerNo") = value
            End Set
        End Property

        ''' <summary>
        ''' Free text that goes into the user store exactly as assigned; this property does no
        ''' trimming or length check.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BookingDescription() As String
            Get
                Return CType(Me("BookingDescription"), String)
            End Get
            Set
                Me("BookingDescription") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, read and saved independently of BookingEodSplitBank.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property BookingEndOfDay() As Boolean
            Get
                Return CType(Me("BookingEndOfDay"), Boolean)
            End Get
            Set
                Me("BookingEndOfDay") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False; it is its own key, not derived from BookingEndOfDay.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property BookingEodSplitBank() As Boolean
            Get
                Return CType(Me("BookingEodSplitBank"), Boolean)
            End Get
            Set
                Me("BookingEodSplitBank") = value
            End Set
        End Property

        ''' <summary>
        ''' Path text, a separate key from AccountingJournalPath, so the two can point to different
        ''' places.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BookingPath() As String
            Get
                Return CType(Me("BookingPath"), String)
            End Get
            Set
                Me("BookingPath") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer selector starting at 0; the numbers it accepts come from its readers, since this
        ''' class keeps no list of them.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property BookingSystem() As Integer
            Get
                Return CType(Me("BookingSystem"), Integer)
            End Get
            Set
                Me("BookingSystem") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0, kept per user like the other booking settings.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property BookingTerminal() As Integer
            Get
                Return CType(Me("BookingTerminal"), Integer)
            End Get
            Set
                Me("BookingTerminal") = value
            End Set
        End Property

        ''' <summary>
        ''' Has no DefaultSettingValueAttribute, so this reads Nothing until a collection is
        ''' assigned. Callers must create a StringCollection before adding strings to it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property BookingVatAccounts() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("BookingVatAccounts"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("BookingVatAccounts") = value
            End Set
        End Property

        ''' <summary>
        ''' The key is spelled CLeanCashPosId with a capital L, and that exact spelling has to be
        ''' used wherever it is looked up by name.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CLeanCashPosId() As String
            Get
                Return CType(Me("CLeanCashPosId"), String)
            End Get
            Set
                Me("CLeanCashPosId") = value
            End Set
        End Property

        ''' <summary>
        ''' The only Boolean in this class whose default is True, so a user store with nothing saved
        ''' reads True here until False is assigned and saved.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property CallUpgrade() As Boolean
            Get
                Return CType(Me("CallUpgrade"), Boolean)
            End Get
            Set
                Me("CallUpgrade") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean that starts as False on a station where it was never set.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CanEditOrderInfo() As Boolean
            Get
                Return CType(Me("CanEditOrderInfo"), Boolean)
            End Get
            Set
                Me("CanEditOrderInfo") = value
            End Set
        End Property

        ''' <summary>
        ''' Connection text passed on as stored; this class neither parses nor validates it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CashMachineConnectString() As String
            Get
                Return CType(Me("CashMachineConnectString"), String)
            End Get
            Set
                Me("CashMachineConnectString") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer type code with default 0; its readers decide what each number selects.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CashMachineType() As Integer
            Get
                Return CType(Me("CashMachineType"), Integer)
            End Get
            Set
                Me("CashMachineType") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text. This class does not check it against installed printers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CashPrinter() As String
            Get
                Return CType(Me("CashPrinter"), String)
            End Get
            Set
                Me("CashPrinter") = value
            End Set
        End Property

        ''' <summary>
        ''' A separate key from CLeanCashPosId, so the connection text and the position ID are
        ''' stored and changed independently.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CleanCashConString() As String
            Get
                Return CType(Me("CleanCashConString"), String)
            End Get
            Set
                Me("CleanCashConString") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0, converted from the text "0" on first load.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CurrencyInUse() As Integer
            Get
                Return CType(Me("CurrencyInUse"), Integer)
            End Get
            Set
                Me("CurrencyInUse") = value
            End Set
        End Property

        ''' <summary>
        ''' Folder text for the customer screen; its existence is not checked here.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CustomerScreenImageCatalog() As String
            Get
                Return CType(Me("CustomerScreenImageCatalog"), String)
            End Get
            Set
                Me("CustomerScreenImageCatalog") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "10" becomes Integer 10 on first load, the only non-zero default among
        ''' the three customer screen Integers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("10")>
        Public Property CustomerScreenInterval() As Integer
            Get
                Return CType(Me("CustomerScreenInterval"), Integer)
            End Get
            Set
                Me("CustomerScreenInterval") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0, stored apart from the interval and the image folder.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CustomerScreenNo() As Integer
            Get
                Return CType(Me("CustomerScreenNo"), Integer)
            End Get
            Set
                Me("CustomerScreenNo") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0; the readers of this setting decide what each number does on
        ''' Enter.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property DataGridViewEnterKeyCashOrder() As Integer
            Get
                Return CType(Me("DataGridViewEnterKeyCashOrder"), Integer)
            End Get
            Set
                Me("DataGridViewEnterKeyCashOrder") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean flag, False until a user saves True.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DefaultAlternativeTax() As Boolean
            Get
                Return CType(Me("DefaultAlternativeTax"), Boolean)
            End Get
            Set
                Me("DefaultAlternativeTax") = value
            End Set
        End Property

        ''' <summary>
        ''' The station's department ID as an Integer, 0 until set, and saved per Windows user
        ''' rather than per machine.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property DepartmentID() As Integer
            Get
                Return CType(Me("DepartmentID"), Integer)
            End Get
            Set
                Me("DepartmentID") = value
            End Set
        End Property

        ''' <summary>
        ''' Default 9600, the same default as ITUBaudRate and WeightBaudRate, yet each is a separate
        ''' key, so changing one rate leaves the others as they are.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("9600")>
        Public Property DisplayBaudRate() As Integer
            Get
                Return CType(Me("DisplayBaudRate"), Integer)
            End Get
            Set
                Me("DisplayBaudRate") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "None" goes through the enum's type converter to Handshake.None, so a
        ''' stored value must name a member of System.IO.Ports.Handshake.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("None")>
        Public Property DisplayHandshake() As Global.System.IO.Ports.Handshake
            Get
                ' CType unboxes the stored value back to the Handshake enum.
                Return CType(Me("DisplayHandshake"), Global.System.IO.Ports.Handshake)
            End Get
            Set
                Me("DisplayHandshake") = value
            End Set
        End Property

        ''' <summary>
        ''' Held as text; nothing in this class turns the hex digits into bytes, so whoever reads it
        ''' does that conversion.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DisplayHomeHexString() As String
            Get
                Return CType(Me("DisplayHomeHexString"), String)
            End Get
            Set
                Me("DisplayHomeHexString") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, stored apart from the display port and speed settings, which
        ''' keep their values while this is False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DisplayInUse() As Boolean
            Get
                Return CType(Me("DisplayInUse"), Boolean)
            End Get
            Set
                Me("DisplayInUse") = value
            End Set
        End Property

        ''' <summary>
        ''' Hex text like DisplayHomeHexString, a separate key read and written independently.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DisplayInitHexString() As String
            Get
                Return CType(Me("DisplayInitHexString"), String)
            End Get
            Set
                Me("DisplayInitHexString") = value
            End Set
        End Property

        ''' <summary>
        ''' Port name text with default COM1, the same default as ITUPort, while WeightPort defaults
        ''' to COM2.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("COM1")>
        Public Property DisplayPort() As String
            Get
                Return CType(Me("DisplayPort"), String)
            End Get
            Set
                Me("DisplayPort") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 20, converted from the text "20".
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("20")>
        Public Property DisplayWidth() As Integer
            Get
                Return CType(Me("DisplayWidth"), Integer)
            End Get
            Set
                Me("DisplayWidth") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, stored per user like the other layout flags.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DoNotShowEmployeeButtons() As Boolean
            Get
                Return CType(Me("DoNotShowEmployeeButtons"), Boolean)
            End Get
            Set
                Me("DoNotShowEmployeeButtons") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer ID with default 0, kept per Windows user alongside DepartmentID and LocationID.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property EmployeeID() As Integer
            Get
                Return CType(Me("EmployeeID"), Integer)
            End Get
            Set
                Me("EmployeeID") = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as a String next to ExchangeServer and ExchangeUser; the three are separate keys
        ''' and can be changed one at a time.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExchangePassword() As String
            Get
                Return CType(Me("ExchangePassword"), String)
            End Get
            Set
                Me("ExchangePassword") = value
            End Set
        End Property

        ''' <summary>
        ''' Server name text, not checked or resolved here.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExchangeServer() As String
            Get
                Return CType(Me("ExchangeServer"), String)
            End Get
            Set
                Me("ExchangeServer") = value
            End Set
        End Property

        ''' <summary>
        ''' User name text, stored separately from ExchangePassword.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExchangeUser() As String
            Get
                Return CType(Me("ExchangeUser"), String)
            End Get
            Set
                Me("ExchangeUser") = value
            End Set
        End Property

        ''' <summary>
        ''' The keys ExstraPrinter1 to ExstraPrinter3 and ExtraPrinter4 to ExtraPrinter6 are spelled
        ''' differently, and because a setting is found by its exact name, each spelling must be
        ''' used as written.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExstraPrinter1() As String
            Get
                Return CType(Me("ExstraPrinter1"), String)
            End Get
            Set
                Me("ExstraPrinter1") = value
            End Set
        End Property

        ''' <summary>
        ''' Spelled with Exstra like ExstraPrinter1 and ExstraPrinter3.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExstraPrinter2() As String
            Get
                Return CType(Me("ExstraPrinter2"), String)
            End Get
            Set
                Me("ExstraPrinter2") = value
            End Set
        End Property

        ''' <summary>
        ''' The last of the keys spelled Exstra; the next three use Extra.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExstraPrinter3() As String
            Get
                Return CType(Me("ExstraPrinter3"), String)
            End Get
            Set
                Me("ExstraPrinter3") = value
            End Set
        End Property

        ''' <summary>
        ''' Spelled with Extra, unlike the first three extra printer keys.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExtraPrinter4() As String
            Get
                Return CType(Me("ExtraPrinter4"), String)
            End Get
            Set
                Me("ExtraPrinter4") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text under the Extra spelling.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExtraPrinter5() As String
            Get
                Return CType(Me("ExtraPrinter5"), String)
            End Get
            Set
                Me("ExtraPrinter5") = value
            End Set
        End Property

        ''' <summary>
        ''' The last extra printer key, spelled Extra.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ExtraPrinter6() As String
            Get
                Return CType(Me("ExtraPrinter6"), String)
            End Get
            Set
                Me("ExtraPrinter6") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer group ID with default 0.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property FavouritesGroup() As Integer
            Get
                Return CType(Me("FavouritesGroup"), Integer)
            End Get
            Set
                Me("FavouritesGroup") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean flag, separate from FavouritesGroup, so the chosen group is kept while this is
        ''' True.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property HideFavourites() As Boolean
            Get
                Return CType(Me("HideFavourites"), Boolean)
            End Get
            Set
                Me("HideFavourites") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property HideSelviFenPrintButton() As Boolean
            Get
                Return CType(Me("HideSelviFenPrintButton"), Boolean)
            End Get
            Set
                Me("HideSelviFenPrintButton") = value
            End Set
        End Property

        ''' <summary>
        ''' Default 9600 like the display and scale speeds, but stored under its own key.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("9600")>
        Public Property ITUBaudRate() As Integer
            Get
                Return CType(Me("ITUBaudRate"), Integer)
            End Get
            Set
                Me("ITUBaudRate") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False; the port and speed settings keep their values whatever this
        ''' holds.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ITUInUse() As Boolean
            Get
                Return CType(Me("ITUInUse"), Boolean)
            End Get
            Set
                Me("ITUInUse") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, its own key beside ITUInUse.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ITUPopup() As Boolean
            Get
                Return CType(Me("ITUPopup"), Boolean)
            End Get
            Set
                Me("ITUPopup") = value
            End Set
        End Property

        ''' <summary>
        ''' Default COM1, the same default as DisplayPort.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("COM1")>
        Public Property ITUPort() As String
            Get
                Return CType(Me("ITUPort"), String)
            End Get
            Set
                Me("ITUPort") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0; what 0 means and the unit used are decided by the code that
        ''' reads it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property InactivityTimer() As Integer
            Get
                Return CType(Me("InactivityTimer"), Integer)
            End Get
            Set
                Me("InactivityTimer") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text, separate from Printer, CashPrinter and the label and picking list
        ''' printers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property InvoicePrinter() As String
            Get
                Return CType(Me("InvoicePrinter"), String)
            End Get
            Set
                Me("InvoicePrinter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ItuAskExtra() As Boolean
            Get
                Return CType(Me("ItuAskExtra"), Boolean)
            End Get
            Set
                Me("ItuAskExtra") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0; which driver each number selects is set by its readers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItuDriver() As Integer
            Get
                Return CType(Me("ItuDriver"), Integer)
            End Get
            Set
                Me("ItuDriver") = value
            End Set
        End Property

        ''' <summary>
        ''' Password text stored as assigned under the key ItuPassword.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ItuPassword() As String
            Get
                Return CType(Me("ItuPassword"), String)
            End Get
            Set
                Me("ItuPassword") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0, stored apart from ItuDriver.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property ItuProtocol() As Integer
            Get
                Return CType(Me("ItuProtocol"), Integer)
            End Get
            Set
                Me("ItuProtocol") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text for labels.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LabelPrinter() As String
            Get
                Return CType(Me("LabelPrinter"), String)
            End Get
            Set
                Me("LabelPrinter") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property LabelsWithNetPrice() As Boolean
            Get
                Return CType(Me("LabelsWithNetPrice"), Boolean)
            End Get
            Set
                Me("LabelsWithNetPrice") = value
            End Set
        End Property

        ''' <summary>
        ''' Default 1 rather than 0, so a user store with nothing saved reads 1 for this selector.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Language() As Integer
            Get
                Return CType(Me("Language"), Integer)
            End Get
            Set
                Me("Language") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, kept per user.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property LimitEmployeeToDep() As Boolean
            Get
                Return CType(Me("LimitEmployeeToDep"), Boolean)
            End Get
            Set
                Me("LimitEmployeeToDep") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer ID with default 0, stored apart from DepartmentID.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LocationID() As Integer
            Get
                Return CType(Me("LocationID"), Integer)
            End Get
            Set
                Me("LocationID") = value
            End Set
        End Property

        ''' <summary>
        ''' Text, here a path or name, which this class does not check.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Logo() As String
            Get
                Return CType(Me("Logo"), String)
            End Get
            Set
                Me("Logo") = value
            End Set
        End Property

        ''' <summary>
        ''' File name text, the import counterpart of ArticleExportFileName but under its own key.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OrderImportFileName() As String
            Get
                Return CType(Me("OrderImportFileName"), String)
            End Get
            Set
                Me("OrderImportFileName") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer template ID with default 0.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property OrderTemplateID() As Integer
            Get
                Return CType(Me("OrderTemplateID"), Integer)
            End Get
            Set
                Me("OrderTemplateID") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer layout selector with default 0.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property OrderTotalLayout() As Integer
            Get
                Return CType(Me("OrderTotalLayout"), Integer)
            End Get
            Set
                Me("OrderTotalLayout") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text, separate from the other printer keys.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PickingListPrinter() As String
            Get
                Return CType(Me("PickingListPrinter"), String)
            End Get
            Set
                Me("PickingListPrinter") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text is parsed into a Guid through its type converter when nothing is
        ''' stored. Reads always return a Guid structure, never Nothing.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("00000000-0000-0000-0000-000000000000")>
        Public Property PowerUserGUID() As Global.System.Guid
            Get
                Return CType(Me("PowerUserGUID"), Global.System.Guid)
            End Get
            Set
                Me("PowerUserGUID") = value
            End Set
        End Property

        ''' <summary>
        ''' Printer name text under the plain key Printer, distinct from every other printer key
        ''' here.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Printer() As String
            Get
                Return CType(Me("Printer"), String)
            End Get
            Set
                Me("Printer") = value
            End Set
        End Property

        ''' <summary>
        ''' Like BookingVatAccounts, it has no default value, so it reads Nothing until a
        ''' StringCollection is assigned.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property PurchaseStatisticsSetup() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("PurchaseStatisticsSetup"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("PurchaseStatisticsSetup") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property RememberCashEmployee() As Boolean
            Get
                Return CType(Me("RememberCashEmployee"), Boolean)
            End Get
            Set
                Me("RememberCashEmployee") = value
            End Set
        End Property

        ''' <summary>
        ''' A single String; any list format inside it is parsed by its reader, not here.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SMSNumbersSelviFenReport() As String
            Get
                Return CType(Me("SMSNumbersSelviFenReport"), String)
            End Get
            Set
                Me("SMSNumbersSelviFenReport") = value
            End Set
        End Property

        ''' <summary>
        ''' Password text, a separate key from SMSPasswordSelviFenReport.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SMSPassword() As String
            Get
                Return CType(Me("SMSPassword"), String)
            End Get
            Set
                Me("SMSPassword") = value
            End Set
        End Property

        ''' <summary>
        ''' Stored apart from SMSPassword, so the two can hold different values.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SMSPasswordSelviFenReport() As String
            Get
                Return CType(Me("SMSPasswordSelviFenReport"), String)
            End Get
            Set
                Me("SMSPasswordSelviFenReport") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property SelfServiceOrderForm() As Boolean
            Get
                Return CType(Me("SelfServiceOrderForm"), Boolean)
            End Get
            Set
                Me("SelfServiceOrderForm") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowA4Button() As Boolean
            Get
                Return CType(Me("ShowA4Button"), Boolean)
            End Get
            Set
                Me("ShowA4Button") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False, stored per user.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowExVat() As Boolean
            Get
                Return CType(Me("ShowExVat"), Boolean)
            End Get
            Set
                Me("ShowExVat") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowPickingListComment() As Boolean
            Get
                Return CType(Me("ShowPickingListComment"), Boolean)
            End Get
            Set
                Me("ShowPickingListComment") = value
            End Set
        End Property

        ''' <summary>
        ''' A StringCollection with no default value, like PurchaseStatisticsSetup, so it reads
        ''' Nothing until one is assigned.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property StatisticsSetup() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("StatisticsSetup"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("StatisticsSetup") = value
            End Set
        End Property

        ''' <summary>
        ''' A Guid built from the default text on first load when nothing is stored, and read back
        ''' through CType as a Guid value.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("00000000-0000-0000-0000-000000000000")>
        Public Property UniqueId() As Global.System.Guid
            Get
                Return CType(Me("UniqueId"), Global.System.Guid)
            End Get
            Set
                Me("UniqueId") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property UseInternalEmail() As Boolean
            Get
                Return CType(Me("UseInternalEmail"), Boolean)
            End Get
            Set
                Me("UseInternalEmail") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer customer number with default 0, kept apart from BookingCustomerNo.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property UserCashCustomer() As Integer
            Get
                Return CType(Me("UserCashCustomer"), Integer)
            End Get
            Set
                Me("UserCashCustomer") = value
            End Set
        End Property

        ''' <summary>
        ''' Address text for the web register; this class neither checks nor opens it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WebRegisterUrl() As String
            Get
                Return CType(Me("WebRegisterUrl"), String)
            End Get
            Set
                Me("WebRegisterUrl") = value
            End Set
        End Property

        ''' <summary>
        ''' The key is spelled WebregisterVersion with a lowercase r, unlike WebRegisterUrl. Its
        ''' default text "2" becomes Integer 2.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2")>
        Public Property WebregisterVersion() As Integer
            Get
                Return CType(Me("WebregisterVersion"), Integer)
            End Get
            Set
                Me("WebregisterVersion") = value
            End Set
        End Property

        ''' <summary>
        ''' Default 9600, like the display and terminal speeds, under its own key.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("9600")>
        Public Property WeightBaudRate() As Integer
            Get
                Return CType(Me("WeightBaudRate"), Integer)
            End Get
            Set
                Me("WeightBaudRate") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer data bits with default 8, converted from the text "8".
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("8")>
        Public Property WeightBits() As Integer
            Get
                Return CType(Me("WeightBits"), Integer)
            End Get
            Set
                Me("WeightBits") = value
            End Set
        End Property

        ''' <summary>
        ''' Command text sent as stored, with any suffix kept separately in WeightSendSuffix or
        ''' WeightSendSuffixHEX.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WeightCommand() As String
            Get
                Return CType(Me("WeightCommand"), String)
            End Get
            Set
                Me("WeightCommand") = value
            End Set
        End Property

        ''' <summary>
        ''' A Char setting, so the default text "." converts to that single character, and a stored
        ''' value must be exactly one character long.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute(".")>
        Public Property WeightDecimalSeparator() As Char
            Get
                Return CType(Me("WeightDecimalSeparator"), Char)
            End Get
            Set
                Me("WeightDecimalSeparator") = value
            End Set
        End Property

        ''' <summary>
        ''' Decimal with default 1. Settings text is converted with the invariant culture, so a
        ''' stored fraction is written with a period whatever the machine's culture.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property WeightFactor() As Decimal
            Get
                Return CType(Me("WeightFactor"), Decimal)
            End Get
            Set
                Me("WeightFactor") = value
            End Set
        End Property

        ''' <summary>
        ''' The key is spelled WeightHandShake with a capital S, unlike DisplayHandshake. Its
        ''' default "None" converts to Handshake.None.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("None")>
        Public Property WeightHandShake() As Global.System.IO.Ports.Handshake
            Get
                Return CType(Me("WeightHandShake"), Global.System.IO.Ports.Handshake)
            End Get
            Set
                Me("WeightHandShake") = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean with default False; the scale's port and line settings keep their values while
        ''' it is False.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property WeightInUse() As Boolean
            Get
                Return CType(Me("WeightInUse"), Boolean)
            End Get
            Set
                Me("WeightInUse") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 0.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WeightLength() As Integer
            Get
                Return CType(Me("WeightLength"), Integer)
            End Get
            Set
                Me("WeightLength") = value
            End Set
        End Property

        ''' <summary>
        ''' Decimal with default 0, converted with the invariant culture like WeightFactor.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WeightMinValue() As Decimal
            Get
                Return CType(Me("WeightMinValue"), Decimal)
            End Get
            Set
                Me("WeightMinValue") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "None" converts to Parity.None from System.IO.Ports, and a stored value
        ''' must name a Parity member.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("None")>
        Public Property WeightParity() As Global.System.IO.Ports.Parity
            Get
                Return CType(Me("WeightParity"), Global.System.IO.Ports.Parity)
            End Get
            Set
                Me("WeightParity") = value
            End Set
        End Property

        ''' <summary>
        ''' Default COM2, the only port default in this class that is not COM1.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("COM2")>
        Public Property WeightPort() As String
            Get
                Return CType(Me("WeightPort"), String)
            End Get
            Set
                Me("WeightPort") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer count with default 0.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WeightReadRetries() As Integer
            Get
                Return CType(Me("WeightReadRetries"), Integer)
            End Get
            Set
                Me("WeightReadRetries") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer with default 5000; the unit is set by whatever applies it.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5000")>
        Public Property WeightReadTimeout() As Integer
            Get
                Return CType(Me("WeightReadTimeout"), Integer)
            End Get
            Set
                Me("WeightReadTimeout") = value
            End Set
        End Property

        ''' <summary>
        ''' Plain text terminator, a separate key from WeightReceiveTerminatorHEX, and each is
        ''' stored independently.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WeightReceiveTerminator() As String
            Get
                Return CType(Me("WeightReceiveTerminator"), String)
            End Get
            Set
                Me("WeightReceiveTerminator") = value
            End Set
        End Property

        ''' <summary>
        ''' Default text "0D" is kept as a two-character string; nothing in this class turns it into
        ''' bytes.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0D")>
        Public Property WeightReceiveTerminatorHEX() As String
            Get
                Return CType(Me("WeightReceiveTerminatorHEX"), String)
            End Get
            Set
                Me("WeightReceiveTerminatorHEX") = value
            End Set
        End Property

        ''' <summary>
        ''' Plain text suffix, stored apart from WeightSendSuffixHEX.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WeightSendSuffix() As String
            Get
                Return CType(Me("WeightSendSuffix"), String)
            End Get
            Set
                Me("WeightSendSuffix") = value
            End Set
        End Property

        ''' <summary>
        ''' Hex text with the default "0D", like the receive terminator; converting it is left to
        ''' its readers.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0D")>
        Public Property WeightSendSuffixHEX() As String
            Get
                Return CType(Me("WeightSendSuffixHEX"), String)
            End Get
            Set
                Me("WeightSendSuffixHEX") = value
            End Set
        End Property

        ''' <summary>
        ''' Integer start position with default 0, stored apart from WeightLength.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WeightStartPos() As Integer
            Get
                Return CType(Me("WeightStartPos"), Integer)
            End Get
            Set
                Me("WeightStartPos") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "One" goes through the enum's type converter to StopBits.One, so a
        ''' stored value must name a member of System.IO.Ports.StopBits.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("One")>
        Public Property WeightStopBits() As Global.System.IO.Ports.StopBits
            Get
                Return CType(Me("WeightStopBits"), Global.System.IO.Ports.StopBits)
            End Get
            Set
                Me("WeightStopBits") = value
            End Set
        End Property

    End Class

End Namespace
