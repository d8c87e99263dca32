' Declares managed entry points into the native ccc.dll for a cash-handling machine, covering
' protocol start and stop, event registration, operator login, deposit, dispense, status, cover,
' cassette, currency and inventory queries. The class holds no state and contains no managed
' logic: each shared function is a P/Invoke stub whose Int32 return code goes back to the caller
' unchecked. Callers must therefore interpret results and keep whatever call order the native
' library demands. Strings cross as ANSI, and StringBuilder arguments act as caller-owned buffers
' that the native side writes into. Every declaration sets SetLastError, so
' Marshal.GetLastWin32Error can be read right after a call.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Marked non-CLS-compliant because the public surface uses unsigned types: the UInt16 event id in
''' the callback delegate and the UInteger argument of CCC_ForceNoteAs.
''' </summary>
<CLSCompliant(False)>
Public Class SafePay
    ''' <summary>
    ''' Callback signature for CCC_RegisterEventHandler, called with the Cdecl convention. param
    ''' arrives by reference, so the handler can read and overwrite the value the native side points
    ''' to. The caller must keep a reference to the delegate instance for as long as the native side
    ''' may call it, because the marshaled function pointer becomes invalid once the garbage
    ''' collector reclaims the delegate.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Delegate Sub CCC_EventHandlerFuncDelegate(
  <[In]> ByVal event_id As UInt16,
  <[In]> ByVal data As Int32,
  <[In], Out> ByRef param As Int32)

    ''' <summary>
    ''' ExactSpelling with CharSet.Ansi makes the marshaler bind only to an export with exactly this
    ''' name, without trying an A-suffixed variant; the same applies to every declaration below. The
    ''' connection string is passed as a null-terminated ANSI copy for the duration of the call.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function _
      CCC_ProtocolSelect(<[In], MarshalAs(UnmanagedType.LPStr)> ByVal conn_str As String) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function _
      CCC_ProtocolStartV(<[In]> ByVal major_ver As Int16,
                         <[In]> ByVal minor_ver As Int16) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_ProtocolStop() As Int32
    End Function

    ''' <summary>
    ''' The handler is marshaled as a function pointer made from the delegate. Only the pointer
    ''' reaches native code, so the caller keeps ownership of the delegate and must hold a reference
    ''' to it.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function _
      CCC_RegisterEventHandler(<[In]> ByVal handler As _
        CCC_EventHandlerFuncDelegate,
                               <[In]> ByVal evmask As Byte,
                               <[In]> ByVal param As Int32) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function _
      CCC_LogIn(<[In], MarshalAs(UnmanagedType.LPStr)> ByVal oper As String,
                <[In], MarshalAs(UnmanagedType.LPStr)> ByVal datetime As String) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_LogOut() As Int32
    End Function

    ''' <summary>
    ''' amount is filled in by the native side and is read back from the caller's variable after the
    ''' call.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_Deposit(<Out> ByRef amount As Int32) As Int32
    End Function

    ''' <summary>
    ''' cash_cnt is an output-only buffer and currency is both sent and written back. The caller
    ''' must create each StringBuilder with enough Capacity for the longest text the native side can
    ''' write, since the marshaler hands over a buffer sized from that capacity and copies the
    ''' result back on return.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_GetDeposit(<Out> ByRef amount As Int32,
                                          <[In]> ByVal trans_type As Byte,
                                          <Out, MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As StringBuilder,
                                          <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByVal currency As StringBuilder) _
                                          As Int32
    End Function

    ''' <summary>
    ''' amount is In/Out: the caller passes the requested value and reads back whatever the native
    ''' side writes. Both StringBuilder buffers are sent and copied back, so their capacity limits
    ''' what can be returned. trans_type and exchange_mode are single bytes passed by value.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_Dispense(<[In], Out> ByRef amount As Int32,
                                        <[In]> ByVal trans_type As Byte,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As StringBuilder,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByVal currency As StringBuilder,
                                        <[In]> ByVal exchange_mode As Byte) _
                                        As Int32
    End Function

    ''' <summary>
    ''' Same signature as CCC_Dispense, so the same buffers and values can be passed to either entry
    ''' point.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_SimulateDispense(<[In], Out> ByRef amount As Int32,
                                        <[In]> ByVal trans_type As Byte,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As StringBuilder,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByVal currency As StringBuilder,
                                        <[In]> ByVal exchange_mode As Byte) _
                                    As Int32
    End Function

    ''' <summary>
    ''' Pairs with CCC_DispenseComplete, which takes the same arguments except exchange_mode.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_DispenseCommence(<[In], Out> ByRef amount As Int32,
                                        <[In]> ByVal trans_type As Byte,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency As StringBuilder,
                                        <[In]> ByVal exchange_mode As Byte) _
                                        As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_DispenseComplete(<[In], Out> ByRef amount As Int32,
                                        <[In]> ByVal trans_type As Byte,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder,
                                        <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency As StringBuilder) _
                                        As Int32
    End Function

    ''' <summary>
    ''' Each status query returns its result in an Int32 out parameter separate from the function's
    ''' own return code, so the two values must not be confused.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_Status(<Out> ByRef status As Int32) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_FullStatus(<Out> ByRef fullstatus As Int32) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_EmptyStatus(<Out> ByRef emptystatus As Int32) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_Check() As Int32
    End Function

    ''' <summary>
    ''' buf must be created with sufficient Capacity before the call; the native text is copied into
    ''' it on return.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_Message(<Out, MarshalAs(UnmanagedType.LPStr)> ByVal buf As StringBuilder) _
    As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_OpenCover(<[In]> ByVal cover_id As Byte) _
    As Int32
    End Function
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_NoteTransfer(<[In]> ByVal cassette_loc As Byte,
                                            <[In]> ByVal dump_mode As Int16) _
                                            As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_SetCassetteState(
                                            <[In]> ByVal cassette_loc As Byte,
                                            <[In]> ByVal new_state As Byte) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_GetCurrencyInfo(
                                  <Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency_support As StringBuilder,
                                  <Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency_accept As StringBuilder) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_GetCurrencyUnitInfo(
                                   <[In], MarshalAs(UnmanagedType.LPStr)> ByVal currency As String,
                                   <Out, MarshalAs(UnmanagedType.LPStr)> ByRef unit_support As StringBuilder,
                                   <Out, MarshalAs(UnmanagedType.LPStr)> ByRef unit_accept As StringBuilder) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_GetCashCount(<[In], MarshalAs(UnmanagedType.LPStr)> ByVal currency As String,
                                            <Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder) _
                                            As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_GetInventoryList(
                                  <Out, MarshalAs(UnmanagedType.LPStr)> ByVal inventory As StringBuilder) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CCC_ForceNoteAs(<[In]> ByVal value As UInteger) As Int32
    End Function

    ''' <summary>
    ''' Takes the same operator and date-time strings as CCC_LogIn. Both are converted to
    ''' null-terminated ANSI strings, so characters outside the system ANSI code page may not
    ''' survive the conversion.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_Open(<[In], MarshalAs(UnmanagedType.LPStr)> ByVal oper As String,
                                   <[In], MarshalAs(UnmanagedType.LPStr)> ByVal datetime As String) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_Close() As Int32
    End Function

    ''' <summary>
    ''' SP_BeginDeposit, SP_Deposit, SP_GetDeposit and SP_EndDeposit are separate entry points. This
    ''' class enforces no order among them, so sequencing is left to the caller.
    ''' </summary>
    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_BeginDeposit(<[In], MarshalAs(UnmanagedType.LPStr)> ByVal currency As String) As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_Deposit(<Out> ByRef amount As Int32,
                                      <Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder,
                                      <Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency As StringBuilder) _
                                      As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_GetDeposit(<Out> ByRef amount As Int32,
                                         <[In]> ByVal trans_type As Byte,
                                         <Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder,
                                         <Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency As StringBuilder) _
                                         As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_EndDeposit() As Int32
    End Function

    <DllImport("ccc.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function SP_Dispense(<[In], Out> ByRef amount As Int32,
                                       <[In]> ByVal trans_type As Byte,
                                       <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As StringBuilder,
                                       <[In], Out, MarshalAs(UnmanagedType.LPStr)> ByRef currency As StringBuilder) _
                                       As Int32
    End Function

End Class
