' Wraps two cash machine drivers behind one set of calls. Init picks the CashGuard or SafePay
' native library by CashMachineTypeEnum and stores the type in mCashMachineType. Every later
' public method branches on that field, so Init must succeed before Login, Deposit, Change and the
' rest do more than set Message and return a failure value. Amounts cross the native boundary as
' whole hundredths and are multiplied or divided by 100 at the edges. Native callbacks update
' shared state (inserted cash and the denomination warning list) and surface through
' PropertyChanged and ErrorMessage, some on the callback thread and some on a new thread.
Imports System.ComponentModel
Imports System.Threading
Imports PELLANOR.ALTALIO
Imports System.Text.RegularExpressions
Public Class CashMachine
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Triggres i en egen tråd - ikke modifiser GUI'en fra eventhandleren. Bruk BeginInvoke
    ''' </summary>
    Public Event ErrorMessage As EventHandler(Of ErrorMessageEventArgs)
    ''' <summary>
    ''' Raised only for InsertedCash: directly on the native callback thread from CGStatusEvent, and
    ''' on a fresh thread from SafepayEvent, so handlers also run off the UI thread.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum CashMachineTypeEnum
        None
        CashGuard
        Safepay
    End Enum
#Region " Variables "
    ''' <summary>
    ''' Shared by both makes: UpdateSafepayStatus rebuilds it from machine messages and full flags,
    ''' and CGLevelWarningEvent rebuilds it from CashGuard callbacks. DenominationLevelWarnings
    ''' hands out this same instance, so it is cleared and refilled in place rather than replaced,
    ''' and bound views follow the changes.
    ''' </summary>
    Private mDenominationLevelWarnings As New PELLANOR.ALTALIO.BindingList(Of DenominationLevel)
    ''' <summary>
    ''' Cash inserted so far, in currency units. The native callbacks write it, and it is set to 0
    ''' after a CashGuard sale or change completes.
    ''' </summary>
    Private mInsertedCash As Decimal
    ''' <summary>
    ''' Last error or status text. Methods set it before returning a failure value; successful calls
    ''' other than Refill leave it unchanged, so it can still hold text from an earlier call.
    ''' </summary>
    Private mMessage As String = String.Empty
    ''' <summary>
    ''' Change that the SafePay Deposit path paid out only in part, in currency units. It is reset
    ''' to 0 at the start of Change and of a SafePay Deposit.
    ''' </summary>
    Private mPartlyDispensed As Decimal
    ''' <summary>
    ''' -1 means nobody is logged in; CGErrorEvent logs back in after a lost connection only when
    ''' this is 0 or more.
    ''' </summary>
    Private mEmployeeId As Integer = -1
    ''' <summary>
    ''' Kept alongside the employee id so CGErrorEvent can repeat the same login.
    ''' </summary>
    Private mCashRegisterId As Integer = -1
    ''' <summary>
    ''' Set only when Init succeeds. It goes back to None on a successful Close, or when
    ''' CGErrorEvent gives up on recovery.
    ''' </summary>
    Private mCashMachineType As CashMachineTypeEnum
    ''' <summary>
    ''' Time of the last CashGuard level warning. It starts at Date's minimum value, so the first
    ''' warning always clears the list.
    ''' </summary>
    Private mLastCGLevelWarning As Date
    ''' <summary>
    ''' Saved by Init so CGErrorEvent can call Init again with the same connection string.
    ''' </summary>
    Private mCashMachineConString As String
#End Region
#Region " Cashguard Specifics "

    ''' <summary>
    ''' True when infoCG reports a nonzero log-on state at login; EnablePayin and DisablePayin
    ''' refuse to act without it. It keeps its previous value if infoCG fails.
    ''' </summary>
    Private mCashGuardNewerSystem As Boolean
    ''' <summary>
    ''' The delegates are held in fields so they stay referenced for the object's lifetime while
    ''' native code may call them. A temporary delegate passed straight from AddressOf could be
    ''' reclaimed by the garbage collector while still registered.
    ''' </summary>
    Private mCGStatusEventHandler As CashGuard.CGStatusEventDelegate = AddressOf CGStatusEvent
    Private mCGLevelWarningEventHandler As CashGuard.CGLevelWarningEventDelegate = AddressOf CGLevelWarningEvent
    Private mCGCashSessionEventHandler As CashGuard.CGCashSessionEventDelegate = AddressOf CGCashSessionEvent
    Private mCGErrorEventHandler As CashGuard.CGErrorEventDelegate = AddressOf CGErrorEvent
    ''' <summary>
    ''' Values count up from 0 in declaration order, so CG_STATUS_NOT_SUPPORTED is 12.
    ''' </summary>
    Private Enum CGStatusEnum
        CG_STATUS_OK = 0
        CG_STATUS_BUSY
        CG_STATUS_ERROR
        CG_STATUS_WARNING
        CG_STATUS_INPUT_PARAM_ERROR ' Input param fejl
        CG_STATUS_CLOSED
        CG_STATUS_TIMEOUT
        CG_STATUS_SENDFAILED
        CG_STATUS_PAYOUT_REST
        CG_STATUS_PORT_ERROR
        CG_STATUS_PAYCLEAR_ERROR
        CG_STATUS_PAYOUT_LIMIT
        CG_STATUS_NOT_SUPPORTED
    End Enum

#End Region
#Region " Safepay Specifics "

    ''' <summary>
    ''' Held in a field for the same reason as the CashGuard delegates, since the native side keeps
    ''' calling it after Init returns.
    ''' </summary>
    Private mSafepayEventHandler As SafePay.CCC_EventHandlerFuncDelegate = AddressOf SafepayEvent

    ''' <summary>
    ''' Each member is one bit, so values combine with And and Or. The Long base and the L suffix on
    ''' ConfigError keep &amp;H80000000 a positive value; without the suffix VB reads that literal
    ''' as a negative Integer.
    ''' </summary>
    <Flags()>
    Private Enum SafePayStatus As Long
        'The safe is already open \ closed 
        SafePayIsOpen = &H0&
        ' A dispense cycle is active 
        DispenseActive = &H1&
        ' A deposit cycle is active 
        DepositActive = &H4&
        ' Cash reception is fixed 
        DepositFixed = &H8&
        ' Tthere is a cash cassette present ?
        FrontCassettePresent = &H40&
        ' Tthere is a cash cassette present ?
        RearCasettePresent = &H80&
        CoinFeederRunning = &H100&
        ' The coin system reports that unfixed deposits are available
        UnfixedDepositsAvailiable = &H200&
        ' Service attention is required
        UrgentMessagePending = &H1000&
        ''' <summary>
        ''' UpdateSafepayStatus tests this bit to decide whether to read per-denomination full flags
        ''' with CCC_FullStatus.
        ''' </summary>
        FullStatus = &H2000&
        ' Coins need refilling
        EmptyStatus = &H4000&
        'Problem with the note unit (cassettes?)
        NoteUnitIOError = &H10000&
        ' Jam in path from cassette to transport unit or stacker 
        'Ligger et eller flere sedler bak kassetten ved kraftig krølling på setlene?
        JammingNoteFeeding = &H20000&
        ' Jam in note transport or stacker 
        JammingNoteTransition = &H40000&
        ' Some kind of tech error on note unit
        GeneralNoteUnitError = &H80000&
        ' Communication error between Safepay and noteReader
        NoteReaderIOError = &H100000&
        ' General error in note library
        NoteLibraryError = &H200000&
        ' Some kind of tech error on note Reader
        GeneralNoteReaderError = &H800000&
        ' Y communication error between Safepay and coin unit
        'prob with coin cartriges? -> have seanced reset somehow
        CoinUnitIOError = &H1000000
        ' A dispense of coins failed
        ' Jame in coin with note? To similar diameters?
        ErrorPayingOutCoins = &H2000000
        ' Jam in sorting or escrow 
        'Sortering av mynter, er noen mynter fastkilt? foreta reset?
        JammingCoinsSorting = &H4000000
        ' Some kind of tech error on coin unit
        ' Restart check if owerstate: restart class reset note trsancitions.
        ' Check note reader if it is save, open safepay, or resart it.
        GeneralCoinUnitError = &H8000000
        ' An internal error in the CPV layer did occur. 
        InternalError = &H10000000
        ' There is not enought memory to perform a given operation 
        ErrorInternalResources = &H20000000
        ' The safepay internal back is flat so the cashmodule cant save anything
        ' If power down, it piles up the values for some hours.. Hmmmm
        ' Have seen a reset backe at cash history values entry...
        NOVRAMBatteryFailure = &H40000000
        ' The configuration file on the card is damaged 
        ConfigError = &H80000000L

    End Enum
#End Region
    ''' <summary>
    ''' Connects the chosen make and returns True only when every setup call succeeded. The type and
    ''' connection string are stored only on success, so a failed Init leaves the previous type in
    ''' place and Message holding the reason. Both makes need a 32-bit process, tested as
    ''' IntPtr.Size = 4. Exceptions thrown by the native calls are caught and turned into a False
    ''' return.
    ''' </summary>
    Public Function Init(ByVal CashMachineType As CashMachineTypeEnum, ByVal CashMachineConString As String) As Boolean
        Select Case CashMachineType
            Case CashMachineTypeEnum.CashGuard
                If IntPtr.Size = 4 Then
                    Try
                        ' One 64-character buffer receives the error text from both CashGuard
                        ' calls; a nonzero return from either means failure.
                        Dim aPara As New System.Text.StringBuilder(64)
                        If CashGuard.registerEvents3CG(mCGStatusEventHandler, mCGErrorEventHandler, mCGLevelWarningEventHandler, mCGCashSessionEventHandler, aPara) <> 0 Then
                            mMessage = aPara.ToString
                            Return False
                        End If
                        If CashGuard.initCG(CashMachineConString, "LegacySystem:0;ForwardCallbackChangeOnly:0;", aPara) <> 0 Then
                            mMessage = aPara.ToString
                            Return False
                        End If
                    Catch ex As Exception
                        mMessage = "Error: " & ex.Message
                        Return False
                    End Try
                    mCashMachineType = CashMachineTypeEnum.CashGuard
                    mCashMachineConString = CashMachineConString
                    Return True
                Else
                    mMessage = "Kan ikke kjøre Cashguard på 64bit windows"
                    Return False
                End If
            Case CashMachineTypeEnum.Safepay
                If IntPtr.Size = 4 Then
                    Try
                        ' The steps run in a fixed order: select the protocol from the connection
                        ' string, start it, log out any earlier session, then register the event
                        ' handler. A failure at LogOut or at registration stops the protocol again
                        ' before returning.
                        If SafePay.CCC_ProtocolSelect(CashMachineConString) <> 0 Then
                            mMessage = "Oppkobling mot Safepay feilet (Feil connectionstring?)"
                            Return False
                        End If
                        Dim myRetVal As Integer = SafePay.CCC_ProtocolStartV(2, 3)
                        ' Unlike the other calls, CCC_ProtocolStartV signals success with a
                        ' positive value, so 0 and negative results fail.
                        If myRetVal <= 0 Then
                            mMessage = "Valg av protokol versjon på Safepay feilet (2.3)"
                            Return False
                        End If

                        myRetVal = SafePay.CCC_LogOut()
                        ' Both 0 and 2 count as success here, while Logout later accepts only 0.
                        If ((myRetVal <> 0) AndAlso (myRetVal <> 2)) Then
                            mMessage = "Kunne ikke logge av Safepay"
                            myRetVal = SafePay.CCC_ProtocolStop()
                            Return False
                        End If

                        myRetVal = SafePay.CCC_RegisterEventHandler(mSafepayEventHandler, 38, 0)
                        If myRetVal <> 0 Then
                            ' Three cases are told apart only to give the clerk a clearer message;
                            ' any nonzero code fails Init.
                            If myRetVal = 3 Then
                                mMessage = "Kunne ikke starte Safepay. Maskin er opptatt"
                            ElseIf myRetVal = -2147483645 Then
                                mMessage = "Ikke svar fra Safepay"
                            Else
                                mMessage = "Registrering av events feilet på Safepay"
                            End If
                            myRetVal = SafePay.CCC_ProtocolStop()
                            Return False
                        End If

                    Catch ex As Exception
                        mMessage = "Error: " & ex.Message
                        Return False
                    End Try
                    mCashMachineType = CashMachineTypeEnum.Safepay
                    mCashMachineConString = CashMachineConString
                    Return True
                Else
                    mMessage = "Kan ikke kjøre Safepay i 64bit modus"
                    Return False
                End If
            Case Else
                ' The enum is concatenated as its underlying number, so an unsupported None shows
                ' as 0 in the message.
                mMessage = "Kontantautomat " & CashMachineType & " støttes ikke"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Shuts down whichever make Init opened. The type returns to None only on success, so after a
    ''' failed Close Operational still reports True and Close can be tried again.
    ''' </summary>
    Public Function Close() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.exitCG(TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return False
                End If
                mCashMachineType = CashMachineTypeEnum.None
                Return True
            Case CashMachineTypeEnum.Safepay
                If SafePay.CCC_ProtocolStop() <> 0 Then
                    mMessage = "Kunne ikke stoppe Safepay"
                    Return False
                End If
                mCashMachineType = CashMachineTypeEnum.None
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Logs the clerk in and remembers the employee and register ids for the automatic re-login in
    ''' CGErrorEvent. The CashGuard branch identifies the clerk by number and does not use
    ''' EmployeeName; SafePay takes the name plus the current time in yyyyMMddHHmmss form.
    ''' </summary>
    Public Function Login(ByVal EmployeeId As Integer, ByVal CashRegisterId As Integer, ByVal EmployeeName As String) As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.loginCG(EmployeeId, CashRegisterId, TempSB) <> 0 Then
                    mMessage = "Login: " & TempSB.ToString
                    Return False
                End If
                Dim LogOnState As Integer = 0
                Dim PosId As New System.Text.StringBuilder(64)
                Dim CashRegisterNumber As New System.Text.StringBuilder(64)
                Dim RESERVED As New System.Text.StringBuilder(64)
                ' A failing infoCG is not treated as a login failure; only the newer-system flag
                ' keeps its old value.
                If CashGuard.infoCG(LogOnState, PosId, CashRegisterNumber, RESERVED, TempSB) = 0 Then
                    mCashGuardNewerSystem = (LogOnState <> 0)
                End If

                mEmployeeId = EmployeeId
                mCashRegisterId = CashRegisterId
                Return True
            Case CashMachineTypeEnum.Safepay
                Dim myRetVal As Integer = SafePay.CCC_LogIn(EmployeeName, Now.ToString("yyyyMMddHHmmss"))
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke logge på Safepay automaten"
                    Return False
                End If

                mEmployeeId = EmployeeId
                mCashRegisterId = CashRegisterId
                ' Reads machine messages and fill levels right after login, so the warning list is
                ' current before the first sale.
                UpdateSafepayStatus()

                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Resetting the employee id to -1 stops CGErrorEvent from logging back in after a later lost
    ''' connection; the register id is kept.
    ''' </summary>
    Public Function Logout() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.logoutCG(TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return False
                End If
                mEmployeeId = -1
                Return True
            Case CashMachineTypeEnum.Safepay
                Dim myRetVal As Integer = SafePay.CCC_LogOut()
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke logge av Safepay"
                    Return False
                End If

                mEmployeeId = -1
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Only a CashGuard that reported the newer system at login gets this call. An older CashGuard
    ''' returns False without changing Message, and any other type, SafePay included, gets the
    ''' type-not-set message.
    ''' </summary>
    Public Function DisablePayin() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                If Not mCashGuardNewerSystem Then
                    Return False
                End If

                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.disablePayinCG(TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return False
                End If
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Counterpart of DisablePayin with the same rules: it acts only for a newer CashGuard and
    ''' returns False otherwise.
    ''' </summary>
    Public Function EnablePayin() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                If Not mCashGuardNewerSystem Then
                    Return False
                End If

                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.enablePayinCG(TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return False
                End If
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function
    ''' <summary>
    ''' For SafePay only, freezes what has been inserted with CCC_GetDeposit mode 2 and reports the
    ''' total in Message. It then calls CCC_Dispense with mode 5 and a zero amount; a failure there
    ''' only adds a line asking the clerk to log out and in. The SafePay branch returns True even
    ''' when freezing failed, so callers must read Message to learn the outcome.
    ''' </summary>
    Public Function Refill() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                mMessage = "Cashguard fylles på fra backoffice..."
                Return False
            Case CashMachineTypeEnum.Safepay
                Dim TotalValue As Integer

                Dim AllWasteVensOUT As New System.Text.StringBuilder(10000)
                Dim MonIN_Flags As New System.Text.StringBuilder(10000)
                Dim myRetVal As Integer = SafePay.CCC_GetDeposit(TotalValue, 2, AllWasteVensOUT, MonIN_Flags)
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke fryse beløpet på SafePay automaten"
                Else
                    ' TotalValue is in hundredths: 50000 is reported as 500.
                    mMessage = "Fylt på " & TotalValue / 100 & " på SafePay automaten"
                End If
                Dim Pcount As Integer = 0
                ' Each native call in this class gets fresh output buffers rather than reusing the
                ' previous ones.
                AllWasteVensOUT = New System.Text.StringBuilder(10000)
                MonIN_Flags = New System.Text.StringBuilder(10000)

                myRetVal = SafePay.CCC_Dispense(Pcount, 5, AllWasteVensOUT, MonIN_Flags, 0)
                If myRetVal <> 0 Then
                    mMessage &= vbCrLf & "Klarte ikke å sette tilbake til depositmode...Logg av og på"
                End If
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' CashGuard covers open from the back office, so only SafePay is driven here, with argument 1.
    ''' On failure the return code is placed in Message.
    ''' </summary>
    Public Function OpenCover() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                mMessage = "Cashguard lokk åpnes fra backoffice..."
                Return False
            Case CashMachineTypeEnum.Safepay
                Dim myRetVal As Integer = SafePay.CCC_OpenCover(1)
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke åpne lokk på safepay (" & myRetVal & ")"
                    Return False
                End If
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Cancels the current payment. CashGuard does it through regretCG with argument 1; SafePay
    ''' dispenses a zero amount with mode 5, the same call Refill uses after freezing.
    ''' </summary>
    Public Function Regret() As Boolean
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim TempSB As New System.Text.StringBuilder(64)
                If CashGuard.regretCG(1, TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return False
                End If
                Return True
            Case CashMachineTypeEnum.Safepay
                ' Alle sedler tilbake til kunde!
                Dim ValueToDispense As Integer = 0
                ' Dispense money into the CHANGER . 
                Dim Wasted As New System.Text.StringBuilder(10000)
                Dim MonOut_Flags As New System.Text.StringBuilder(10000)
                Dim myRetVal As Integer = SafePay.CCC_Dispense(ValueToDispense, _
                                                              5, _
                                                              Wasted, MonOut_Flags, _
                                                              0)

                If myRetVal <> 0 Then
                    mMessage = "Feilmelding fra Safepay " & myRetVal
                    Return False
                End If
                Return True
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Changes inserted cash into other denominations without a sale. It returns 0 when done, -1
    ''' when the call failed or nothing was inserted, and a positive amount in currency units when
    ''' the cash was frozen but not all paid back; callers must tell these three cases apart. The
    ''' CashGuard path leaves all the work to changeCG.
    ''' </summary>
    Public Function Change() As Decimal
        ' Cleared up front and never set again in this method, so PartlyDispensed is always 0
        ' after Change.
        mPartlyDispensed = 0
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim aPara As New System.Text.StringBuilder(64)
                If CashGuard.changeCG(aPara) <> 0 Then
                    mMessage = aPara.ToString
                    Return -1
                End If
                mInsertedCash = 0
                Return 0
            Case CashMachineTypeEnum.Safepay
                Dim TotalValue As Integer
                ' TotalValue comes back in hundredths.
                Dim myRetVal As Integer = SafePay.CCC_Deposit(TotalValue)
                If myRetVal <> 0 Then
                    mMessage = "Safepay automaten svarte ikke da GaldeRel spurte om innbetalt beløp."
                    Return -1
                End If

                ' Check if this is deposits less than (or equal) change.......
                Dim AllWasteVens As New System.Text.StringBuilder(10000)
                Dim OutMON_FLAGS As New System.Text.StringBuilder(10000)

                ' Simulating a payout of the whole total before freezing means a machine that
                ' can't make the change fails here with nothing frozen. The status is refreshed so
                ' the warning list shows which denomination is short.
                myRetVal = SafePay.CCC_SimulateDispense(TotalValue, 0, AllWasteVens, OutMON_FLAGS, 0)
                If myRetVal <> 0 Then
                    mMessage = "Kan ikke veksle dette beløpet på maskinen. Sjekk at alt er ok med betalingsautomaten"
                    UpdateSafepayStatus()
                    Return -1
                End If

                ' FIX The Q and the "discovered" deposits to get an Ordre total!
                AllWasteVens = New System.Text.StringBuilder(10000)
                OutMON_FLAGS = New System.Text.StringBuilder(10000)
                ' Freezing rewrites TotalValue with the frozen total, and that figure is what the
                ' code below pays back.
                myRetVal = SafePay.CCC_GetDeposit(TotalValue, 4, AllWasteVens, OutMON_FLAGS)
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke fryse beløpet på SafePay automaten"
                    Return -1
                End If

                If TotalValue > 0 Then

                    Dim ValueToDispense As Integer
                    Dim NumberOfNotes As Integer = 0

                    ' AllWasteVens holds comma-separated pairs whose second colon field is a
                    ' count, and the sum of those counts picks the last Dispense argument. For
                    ' x:1,y:2 the sum is 3, so 0 is passed; a total of 0 or 1 passes 1. Adding the
                    ' string to an Integer converts it implicitly, so a count that isn't a number
                    ' throws out of Change.
                    Dim TheVenArray As String() = AllWasteVens.ToString.Split(",")
                    For Each myVal As String In TheVenArray
                        NumberOfNotes += myVal.Split(":")(1)
                    Next
                    AllWasteVens = New System.Text.StringBuilder(10000)
                    OutMON_FLAGS = New System.Text.StringBuilder(10000)
                    ValueToDispense = TotalValue
                    If NumberOfNotes > 1 Then
                        myRetVal = SafePay.CCC_Dispense(ValueToDispense, 4, AllWasteVens, OutMON_FLAGS, 0)
                    Else
                        myRetVal = SafePay.CCC_Dispense(ValueToDispense, 4, AllWasteVens, OutMON_FLAGS, 1)
                    End If
                    ' After a failed payout, the whole frozen total is returned as still owed.
                    If myRetVal <> 0 Then
                        mMessage = "Beløp fryst men klarte ikke å returnere veksel til kunde. Kontakt systemansvarlig"
                        Return TotalValue / 100
                    End If

                    ' Something dispensed, but all was not retunrnd :-(
                    If ValueToDispense <> TotalValue Then
                        mMessage = "Beløp fryst men klarte ikke å returnere all veksel til kunde. Prøv å utbedre feilen og prøv på nytt"
                        ' ValueToDispense after the call is read as the amount actually paid. With
                        ' 15000 frozen and 10000 paid out, 50 is returned as still owed.
                        Return (TotalValue - ValueToDispense) / 100
                    End If


                    UpdateSafepayStatus()
                    Return 0
                Else

                    ' If no refund is needed, return all notes so we can start fresh
                    AllWasteVens = New System.Text.StringBuilder(10000)
                    OutMON_FLAGS = New System.Text.StringBuilder(10000)
                    ' The return code of this call is not checked, and Change still reports -1
                    ' with a nothing-to-change message.
                    myRetVal = SafePay.CCC_Dispense(0, 0, AllWasteVens, OutMON_FLAGS, 0)

                    mMessage = "Ingenting å veksle"
                    Return -1
                End If

            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return -1
        End Select

    End Function

    ''' <summary>
    ''' Takes payment of Amount, in currency units, for OrderId. CashGuard is only told the amount
    ''' due in hundredths (149.50 becomes 14950), and the machine does the rest. SafePay is driven
    ''' step by step: read the inserted total, reject underpayment, test that the change can be
    ''' made, freeze, then pay back the change or a refund. Returns 0 on success, -1 when nothing is
    ''' held or the change was only partly paid (then PartlyDispensed is set), and a positive frozen
    ''' amount that the machine could not hand back.
    ''' </summary>
    Public Function Deposit(ByVal Amount As Decimal, ByVal OrderId As Integer) As Decimal
        Select Case mCashMachineType
            Case CashMachineTypeEnum.CashGuard
                Dim TempSB As New System.Text.StringBuilder(64)
                Dim Status As Integer
                If CashGuard.amountDueCG(Amount * 100, OrderId.ToString, Status, TempSB) <> 0 Then
                    mMessage = TempSB.ToString
                    Return -1
                End If
                ' Resets the displayed inserted amount; the next CGStatusEvent sets it again.
                mInsertedCash = 0
                Return 0
            Case CashMachineTypeEnum.Safepay
                mPartlyDispensed = 0

                Dim TotalValue As Integer
                Dim AllWasteVens As New System.Text.StringBuilder(10000)
                Dim OutMON_FLAGS As New System.Text.StringBuilder(10000)
                Dim myRetVal As Integer = SafePay.CCC_Deposit(TotalValue)

                If myRetVal <> 0 Then
                    mMessage = "SafePay automaten svarte ikke på forespørsel om beløp."
                    Return -1
                End If

                ' Converts hundredths to currency units: 20000 becomes 200.
                Dim DepositValue As Decimal = TotalValue / 100

                ' Paid to little....
                If DepositValue < Amount Then
                    ' Nothing has been frozen yet when this return happens.
                    mMessage = "Betalt for lite"
                    Return -1
                End If

                ' Paid to much....
                If DepositValue > Amount Then
                    ' For Amount 149.50 and 200 inserted, this simulates a payout of 5050
                    ' hundredths; a failure stops the sale before anything is frozen.
                    Dim SimulatedValue As Integer = (DepositValue - Amount) * 100
                    myRetVal = SafePay.CCC_SimulateDispense(SimulatedValue, 0, AllWasteVens, OutMON_FLAGS, 0)
                    If myRetVal <> 0 Then
                        mMessage = "Kan ikke gi igjen dette beløpet på maskinen. Sjekk at alt er ok med betalingsautomaten"
                        UpdateSafepayStatus()
                        Return -1
                    End If
                    AllWasteVens = New System.Text.StringBuilder(10000)
                    OutMON_FLAGS = New System.Text.StringBuilder(10000)
                End If


                ' Freezing rewrites TotalValue. The checks below use the frozen total, not the
                ' first reading, in case it changed in between.
                myRetVal = SafePay.CCC_GetDeposit(TotalValue, 0, AllWasteVens, OutMON_FLAGS)
                If myRetVal <> 0 Then
                    mMessage = "Kunne ikke fryse beløpet på SafePay automaten"
                    Return -1
                End If
                AllWasteVens = New System.Text.StringBuilder(10000)
                OutMON_FLAGS = New System.Text.StringBuilder(10000)

                Dim ValueToDispense As Integer
                DepositValue = TotalValue / 100
                ' To litle ........
                If DepositValue < Amount Then
                    ' Give the deposit back in note accaptor
                    ValueToDispense = TotalValue
                    myRetVal = SafePay.CCC_Dispense(ValueToDispense, 0, AllWasteVens, OutMON_FLAGS, 0)
                    If myRetVal <> 0 Then
                        ' If not dispensable - try once again, leaving the bills in the reject chute...
                        ValueToDispense = 0
                        myRetVal = SafePay.CCC_Dispense(ValueToDispense, 0, AllWasteVens, OutMON_FLAGS, 0)
                        If myRetVal <> 0 Then
                            ' A positive return here tells the caller that this much is frozen and
                            ' was not handed back.
                            If DepositValue > 0 Then
                                mMessage = "Innbetalt beløp fryst, men klarte ikke sette maskinen tilbake til å mottaksmodus. Kontakt systemansvarlig"
                                UpdateSafepayStatus()
                                Return DepositValue
                            Else
                                mMessage = "Betalt for lite, men klarte ikke sette maskinen tilbake til å mottaksmodus. Kontakt systemansvarlig"
                                UpdateSafepayStatus()
                                Return -1
                            End If

                        Else
                            If DepositValue > 0 Then
                                mMessage = "For lite innbetalt beløp, men klarte ikke å returnere det til kunde. Sjekk at det er nok penger i automaten og at alt fungerer."
                                UpdateSafepayStatus()
                                Return DepositValue
                            Else
                                mMessage = "Betalt for lite"
                                UpdateSafepayStatus()
                                Return -1
                            End If

                        End If
                    Else
                        ' A full refund still returns -1, since the sale has not been paid.
                        If ValueToDispense = (DepositValue * 100) Then
                            If DepositValue > 0 Then
                                mMessage = "Betalt for lite, beløpet returnert til kunde."
                                UpdateSafepayStatus()
                                Return -1
                            Else
                                mMessage = "Betalt for lite"
                                UpdateSafepayStatus()
                                Return -1
                            End If

                        Else
                            mMessage = "Innbetalt beløp fryst, men klarte ikke å returnere veksel til kunde."
                            ' Records the part not handed back: with 100 frozen and 40 refunded
                            ' (4000 hundredths), PartlyDispensed becomes 60.
                            mPartlyDispensed = DepositValue - ValueToDispense / 100
                            UpdateSafepayStatus()
                            Return -1
                        End If
                    End If
                End If

                ' Paid to much....
                If DepositValue > Amount Then
                    ' Change owed in hundredths: 200 paid for 149.50 gives 5050.
                    ValueToDispense = (DepositValue - Amount) * 100
                    myRetVal = SafePay.CCC_Dispense(ValueToDispense, 0, AllWasteVens, OutMON_FLAGS, 0)
                    If myRetVal <> 0 Then
                        ' If not dispensable - try once again, leaving the bills in the reject chute...
                        ValueToDispense = 0

                        myRetVal = SafePay.CCC_Dispense(ValueToDispense, 0, AllWasteVens, OutMON_FLAGS, 0)
                        If myRetVal <> 0 Then
                            If DepositValue > 0 Then
                                mMessage = "Innbetalt beløp fryst, retur av veksel feilet. Klarte ikke sette maskinen tilbake til å mottaksmodus heller."
                                UpdateSafepayStatus()
                                Return DepositValue
                            Else
                                mMessage = "Retur av veksel feilet. Klarte ikke sette maskinen tilbake til å mottaksmodus heller. Kontakt systemansvarlig"
                                UpdateSafepayStatus()
                                Return -1
                            End If

                        Else
                            If DepositValue > 0 Then
                                mMessage = "Innbetalt beløp fryst, men retur av veksel feilet."
                                UpdateSafepayStatus()
                                Return DepositValue
                            Else
                                mMessage = "Retur av veksel feilet."
                                UpdateSafepayStatus()
                                Return -1
                            End If
                        End If
                    Else
                        ' If less was paid out, for example 5000 of 5050, PartlyDispensed becomes
                        ' 200 - 50 = 150, which is the deposit less the change given.
                        If ValueToDispense <> (DepositValue - Amount) * 100 Then
                            mMessage = "Innbetalt beløp fryst, veksel ble ikke fullstendig tilbakebetalt."
                            mPartlyDispensed = DepositValue - ValueToDispense / 100
                            UpdateSafepayStatus()
                            Return -1
                        End If

                    End If
                Else
                    ' If everything is understod, just return the coin/deposit acceptor to "deposit mode"
                    ValueToDispense = 0
                    ' The return code is not checked; Deposit reports success either way.
                    myRetVal = SafePay.CCC_Dispense(ValueToDispense, 0, AllWasteVens, OutMON_FLAGS, 0)
                End If
                ' Refreshes the warning list after every completed sale.
                UpdateSafepayStatus()
                Return 0
            Case Else
                mMessage = "Kontantautomat type ikke satt"
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the denomination warning list from two SafePay sources. The first is the text
    ''' messages drained with CCC_Message after CCC_Check succeeds; the second, when the FullStatus
    ''' bit is set, is the per-denomination flags from CCC_FullStatus. The list is cleared only if
    ''' CCC_Check succeeds, and any exception ends the update quietly, leaving the list as far as it
    ''' had got.
    ''' </summary>
    Private Sub UpdateSafepayStatus()
        Try
            Dim TheStatus As SafePayStatus
            Dim myRetVal As Integer = SafePay.CCC_Check()
            If myRetVal = 0 Then
                Dim myStringBuilder As New System.Text.StringBuilder(2000)
                ' Group 1 is the denomination with an optional decimal comma and group 3 the count
                ' left; groups 2 and 4 are not used.
                Dim myEmptyReg As New Regex("Lav (\d+,?\d*)([A-Za-z]+) - (\d+)/(\d+) Fyll på!")
                Dim myJammedReg As New Regex("Låst hopper (\d+,?\d*)")
                If mDenominationLevelWarnings.Count > 0 Then
                    mDenominationLevelWarnings.Clear()
                End If
                ' Messages are read until the call fails or returns empty text. Each text is
                ' matched against the low-level pattern first, and against the jammed pattern only
                ' if that match fails.
                Do While SafePay.CCC_Message(myStringBuilder) = 0 AndAlso myStringBuilder.Length > 0
                    ' Lav 0,2Kr - 0/100 Fyll på!
                    Dim m As Match = myEmptyReg.Match(myStringBuilder.ToString)
                    If m.Success = True Then
                        Dim n As Decimal
                        Dim i As Integer
                        ' Decimal.TryParse uses the current culture, so a comma reads as a decimal
                        ' point only where the culture uses one. A failed parse skips the message.
                        If Decimal.TryParse(m.Groups(1).Value, n) AndAlso Integer.TryParse(m.Groups(3).Value, i) Then
                            Dim mDenominationLevel As DenominationLevel = Nothing
                            ' Keeps one entry per denomination: a repeated message updates the
                            ' existing entry instead of adding another.
                            For Each p As DenominationLevel In mDenominationLevelWarnings
                                If p.Denomination = n Then
                                    mDenominationLevel = p
                                    Exit For
                                End If
                            Next

                            If mDenominationLevel Is Nothing Then
                                mDenominationLevel = mDenominationLevelWarnings.AddNew
                                mDenominationLevel.SetDenomination(n)
                            End If

                            ' A count of 0 marks the denomination Empty; any higher count marks it
                            ' Low.
                            If i = 0 Then
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Empty)
                            Else
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Low)
                            End If
                            mDenominationLevel.SetCount(i)
                        End If
                    Else
                        m = myJammedReg.Match(myStringBuilder.ToString)
                        If m.Success = True Then
                            Dim n As Decimal
                            If Decimal.TryParse(m.Groups(1).Value, n) Then
                                Dim mDenominationLevel As DenominationLevel = Nothing
                                For Each p As DenominationLevel In mDenominationLevelWarnings
                                    If p.Denomination = n Then
                                        mDenominationLevel = p
                                        Exit For
                                    End If
                                Next

                                If mDenominationLevel Is Nothing Then
                                    mDenominationLevel = mDenominationLevelWarnings.AddNew
                                    mDenominationLevel.SetDenomination(n)
                                End If
                                ' A jammed hopper is stored as Fault with count 0, whatever level
                                ' it had before.
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Fault)
                                mDenominationLevel.SetCount(0)
                            End If
                        End If
                    End If
                Loop
            End If
            myRetVal = SafePay.CCC_Status(TheStatus)
            If myRetVal = 0 Then
                If (TheStatus And SafePayStatus.FullStatus) = SafePayStatus.FullStatus Then
                    Dim flags As Integer
                    myRetVal = SafePay.CCC_FullStatus(flags)
                    If myRetVal = 0 Then
                        ' flags carries two bits per denomination, tested with masks 3, 12, 48 and
                        ' 192 for 1, 5, 10 and 20. When only the lower bit of a pair is set the
                        ' entry is High, otherwise Full, and an Integer used as the If condition
                        ' counts as True when nonzero. For flags = 6, denomination 1 gets Full (6
                        ' And 3 = 2) and 5 gets High (6 And 12 = 4).
                        If flags And 3 Then
                            Dim Denomination As Decimal = 1
                            Dim mDenominationLevel As DenominationLevel = Nothing
                            For Each p As DenominationLevel In mDenominationLevelWarnings
                                If p.Denomination = Denomination Then
                                    mDenominationLevel = p
                                    Exit For
                                End If
                            Next

                            If mDenominationLevel Is Nothing Then
                                mDenominationLevel = mDenominationLevelWarnings.AddNew
                                mDenominationLevel.SetDenomination(Denomination)
                            End If
                            If (flags And 3) = 1 Then
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.High)
                            Else
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Full)
                            End If
                            ' 9999 is the count stored for High and Full entries, since these
                            ' flags carry no count.
                            mDenominationLevel.SetCount(9999)
                        End If

                        If flags And 12 Then
                            Dim Denomination As Decimal = 5
                            Dim mDenominationLevel As DenominationLevel = Nothing
                            For Each p As DenominationLevel In mDenominationLevelWarnings
                                If p.Denomination = Denomination Then
                                    mDenominationLevel = p
                                    Exit For
                                End If
                            Next

                            If mDenominationLevel Is Nothing Then
                                mDenominationLevel = mDenominationLevelWarnings.AddNew
                                mDenominationLevel.SetDenomination(Denomination)
                            End If
                            If (flags And 12) = 4 Then
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.High)
                            Else
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Full)
                            End If
                            mDenominationLevel.SetCount(9999)
                        End If

                        If flags And 48 Then
                            Dim Denomination As Decimal = 10
                            Dim mDenominationLevel As DenominationLevel = Nothing
                            For Each p As DenominationLevel In mDenominationLevelWarnings
                                If p.Denomination = Denomination Then
                                    mDenominationLevel = p
                                    Exit For
                                End If
                            Next

                            If mDenominationLevel Is Nothing Then
                                mDenominationLevel = mDenominationLevelWarnings.AddNew
                                mDenominationLevel.SetDenomination(Denomination)
                            End If
                            If (flags And 48) = 16 Then
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.High)
                            Else
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Full)
                            End If
                            mDenominationLevel.SetCount(9999)
                        End If

                        If flags And 192 Then
                            Dim Denomination As Decimal = 20
                            Dim mDenominationLevel As DenominationLevel = Nothing
                            For Each p As DenominationLevel In mDenominationLevelWarnings
                                If p.Denomination = Denomination Then
                                    mDenominationLevel = p
                                    Exit For
                                End If
                            Next

                            If mDenominationLevel Is Nothing Then
                                mDenominationLevel = mDenominationLevelWarnings.AddNew
                                mDenominationLevel.SetDenomination(Denomination)
                            End If
                            If (flags And 192) = 64 Then
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.High)
                            Else
                                mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Full)
                            End If
                            mDenominationLevel.SetCount(9999)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed, so a failed status read never reaches Login, Change or
            ' Deposit.
            Dim debug As Integer = 0
        End Try
    End Sub

    ''' <summary>
    ''' Asks the machine on every read instead of caching the answer. Any failure reads as closed
    ''' and leaves the reason in Message, and SafePay counts as open when the lowest status bit is
    ''' set.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Select Case mCashMachineType
                Case CashMachineTypeEnum.CashGuard
                    Dim Response As Integer
                    Dim aPara As New System.Text.StringBuilder(64)
                    If CashGuard.isOpenCG(Response, aPara) <> 0 Then
                        mMessage = aPara.ToString
                        Return False
                    End If
                    Return Response <> 0
                Case CashMachineTypeEnum.Safepay
                    Dim TheStatus As Integer
                    Dim myRetVal As Integer = SafePay.CCC_Status(TheStatus)
                    If myRetVal <> 0 Then
                        mMessage = "Kunne ikke hente status fra Safepay"
                        Return False
                    End If
                    If (TheStatus And 1) = 0 Then
                        mMessage = "Safepay er stengt"
                        Return False
                    Else
                        Return True
                    End If
                Case Else
                    mMessage = "Kontantautomat type ikke satt"
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' True from a successful Init until Close succeeds or CGErrorEvent gives up; it does not query
    ''' the machine.
    ''' </summary>
    Public ReadOnly Property Operational() As Boolean
        Get
            Return mCashMachineType <> CashMachineTypeEnum.None
        End Get
    End Property
    ''' <summary>
    ''' Kept current by the native callbacks; PropertyChanged for InsertedCash signals each change.
    ''' </summary>
    Public ReadOnly Property InsertedCash() As Decimal
        Get
            Return mInsertedCash
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    ''' <summary>
    ''' Nonzero only after a SafePay Deposit that paid out its change in part.
    ''' </summary>
    Public ReadOnly Property PartlyDispensed() As Decimal
        Get
            Return mPartlyDispensed
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so the callbacks may change it while a view is bound to
    ''' it.
    ''' </summary>
    Public ReadOnly Property DenominationLevelWarnings() As PELLANOR.ALTALIO.BindingList(Of DenominationLevel)
        Get
            Return mDenominationLevelWarnings
        End Get
    End Property

    ''' <summary>
    ''' CashGuard error callback. Code 0 is treated as lost contact: the clerk is warned, and if
    ''' someone was logged in Login is tried, then Close, Init and Login again. When recovery fails
    ''' the type falls back to None. Any other code is shown with its text and extra info, followed
    ''' by resetCG.
    ''' </summary>
    Private Sub CGErrorEvent(ByVal errorCode As Integer, ByVal errorText As String, ByVal extInfo As String)
        If errorCode = 0 Then
            ' Reinit CashGuard - if we were logged in :-)

            RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs("GaldeRel har mistet kontakten med betalingsautomaten." & vbCrLf & vbCrLf & "Sjekk at den har strøm og at alle kabler er i, og klikk på på OK for å prøve å koble til igjen"))
            ' RaiseEvent runs handlers synchronously, so the recovery below starts only after
            ' every handler has returned.
            If mEmployeeId >= 0 Then
                ' We were logged in, try to log in again
                If Login(mEmployeeId, mCashRegisterId, String.Empty) = False Then
                    ' Reiniauilze it was unscucesful
                    If Close() = False Then

                        RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs("Klarte ikke å lukke CashGuard DLL'ene" & vbCrLf & "(" & mMessage & ")" & vbCrLf & vbCrLf & "Du kan prøve å gå ut og inn av kassa for å se om det hjelper"))
                        ' Forced to None here because a failed Close leaves the type unchanged.
                        mCashMachineType = CashMachineTypeEnum.None
                    Else
                        ' Uses the connection string saved by the first Init.
                        If Init(CashMachineTypeEnum.CashGuard, mCashMachineConString) Then
                            If Login(mEmployeeId, mCashRegisterId, String.Empty) = False Then
                                RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs("Klarte ikke å logge inn på betalingsautomaten etter brutt forbindelse, går over til manuell kasseskuff" & vbCrLf & "(" & mMessage & ")" & vbCrLf & vbCrLf & "Du kan prøve å gå ut og inn av kassa for å se om det hjelper."))
                                If Close() = False Then
                                    ' A successful Close sets None by itself; only a failed Close
                                    ' needs this explicit assignment.
                                    mCashMachineType = CashMachineTypeEnum.None
                                End If
                            End If
                        Else
                            RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs("Klarte ikke å starte CashGuard DLL'ene" & vbCrLf & "(" & mMessage & ")" & vbCrLf & vbCrLf & "Du kan prøve å gå ut og inn av kassa for å se om det hjelper"))
                            If Close() = False Then
                                mCashMachineType = CashMachineTypeEnum.None
                            End If
                        End If
                    End If
                Else
                    RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs("Kontantautomaten er operativ igjen."))
                    ' The CasheMaCineSiteObject has maintained its established session toWAITERID.
                    ' and can be used again.
                End If
            End If


        Else
            ' Errors other than 0 are passed on to handlers, then resetCG is called; a failed
            ' reset is reported as a second message.
            RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs(errorText & vbCrLf & "(" & errorCode & " - " & extInfo & ")"))
            Dim Temp As New System.Text.StringBuilder(1000)
            If CashGuard.resetCG(Temp) <> 0 Then
                mMessage = Temp.ToString
                RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs(mMessage))
            End If
        End If
    End Sub

    ''' <summary>
    ''' CashGuard sends level warnings one denomination per call, and calls less than 2 seconds
    ''' apart are treated as one batch; a longer gap clears the list first. With calls at 0, 0.5 and
    ''' 1.2 seconds the list holds all three, and a call at 5 seconds starts a new list.
    ''' denomination arrives in hundredths, so 2000 is 20, and exceptions are swallowed so none
    ''' reaches the native caller.
    ''' </summary>
    Private Sub CGLevelWarningEvent(ByVal warningType As Short, ByVal denomination As Integer, ByVal numberOf As Short, ByVal typeString As String, ByVal denominationString As String, ByVal warningMessage As String, ByVal extInfo As String)
        Try
            ' Check if it has been more than 2 seconds since last event
            If (Now - mLastCGLevelWarning).TotalSeconds > 2 Then
                ' If this is a new event, clear the event collection.....
                mDenominationLevelWarnings.Clear()
            End If
            mLastCGLevelWarning = Now
            Dim mDenominationLevel As DenominationLevel = Nothing
            For Each p As DenominationLevel In mDenominationLevelWarnings
                If p.Denomination = (denomination / 100) Then
                    mDenominationLevel = p
                    Exit For
                End If
            Next

            If mDenominationLevel Is Nothing Then
                mDenominationLevel = mDenominationLevelWarnings.AddNew
                mDenominationLevel.SetDenomination(denomination / 100)
            End If
            ' A warningType outside 1 to 4 leaves the status as it was, though the count is still
            ' set.
            Select Case warningType
                Case 1
                    mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Empty)
                Case 2
                    mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Low)
                Case 3 ' Lastet hopper
                    mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.High)
                Case 4 ' Fullast
                    mDenominationLevel.SetStatus(DenominationLevel.StatusEnum.Full)
            End Select
            mDenominationLevel.SetCount(numberOf)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CGCashSessionEvent(ByVal infoType As Short, ByVal amount As Integer, ByVal extInfo As String)
        ' The infoType, amount and extInfo arguments are not used; the box is shown from the
        ' callback thread.
        MessageBox.Show("CashSession")
    End Sub

    ''' <summary>
    ''' amount is in hundredths. PropertyChanged is raised only when the value changes, and it is
    ''' raised on the thread that made the callback.
    ''' </summary>
    Private Sub CGStatusEvent(ByVal amount As Integer, ByVal status As Short, ByVal mode As Short)
        If mInsertedCash = amount / 100 Then
            Exit Sub
        End If
        mInsertedCash = amount / 100
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("InsertedCash"))
    End Sub


    ''' <summary>
    ''' SafePay callback. Event 2 carries the inserted total and event 5 a message, both passed as a
    ''' pointer in data; ids other than 1, 2 and 5 are ignored. Notifications go out through
    ''' FirePropertyChanged and FireErrorMessage, each on a new thread.
    ''' </summary>
    Private Sub SafepayEvent(ByVal event_id As UShort, ByVal data As Integer, ByRef param As Integer)
        ' DATA contains pointer to information recived
        ' PARAM contains status when return. Usually not used
        Select Case event_id
            ' Recived state of fault from SafePay
            Case 1
                ' data becomes an IntPtr from a 32-bit Integer, which holds a full address only
                ' because Init insists on a 32-bit process.
                Dim mStatus As SafePayStatus = System.Runtime.InteropServices.Marshal.ReadInt32(New IntPtr(data))
                If (mStatus And SafePayStatus.SafePayIsOpen) = 0 Then
                End If
            ' SafePay forwarded deposit value
            Case 2
                Dim depositInts As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(New IntPtr(data))
                ' Converts hundredths to currency units: 12500 becomes 125.
                mInsertedCash = depositInts / 100
                FirePropertyChanged("InsertedCash")
            Case 5
                ' Reads a null-terminated ANSI string from the pointer.
                Dim message As String = System.Runtime.InteropServices.Marshal.PtrToStringAnsi(New IntPtr(data))
                FireErrorMessage(message)

        End Select


    End Sub
    ''' <summary>
    ''' Raises the event on a new thread for each call, so the native callback returns without
    ''' waiting for handlers; two quick calls may reach handlers in either order.
    ''' </summary>
    Private Sub FirePropertyChanged(ByVal prop As String)
        Dim t As Thread = New Thread(Sub()
                                         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
                                     End Sub)
        t.Start()

    End Sub

    ''' <summary>
    ''' Uses the same new-thread pattern as FirePropertyChanged, so message order across quick calls
    ''' is not guaranteed either.
    ''' </summary>
    Private Sub FireErrorMessage(ByVal message As String)
        Dim t As Thread = New Thread(Sub()
                                         RaiseEvent ErrorMessage(Me, New ErrorMessageEventArgs(message))
                                     End Sub)
        t.Start()

    End Sub
End Class
