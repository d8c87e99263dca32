Imports System.Runtime.InteropServices

''' <summary>
''' Marked non-CLS-compliant because the signatures use unsigned types (UShort, UInteger). Every
''' member wraps an export of ccc.dll, and each returns the native int result unchanged. String
''' arguments are marked LPStr, so they cross as null-terminated ANSI text. A StringBuilder passed
''' ByVal becomes a native buffer sized from its Capacity. The caller must set that Capacity large
''' enough for whatever the device writes back, such as cash counts, messages or the inventory list.
''' Parameters marked Out only take data back from the device, and anything placed in them
''' beforehand is not sent. Parameters marked In and Out send the current value and receive the
''' updated one, as with the amount passed to the dispense calls. The CCC_ and SP_ functions share
''' one library, so they load from the same module instance and state.
''' </summary>
<CLSCompliant(False)> _
Public Class SafePay
    ''' <summary>
    ''' Callback signature for CCC_RegisterEventHandler, using Cdecl to match the native function
    ''' pointer type. The param argument maps the native int pointer, so the handler can write a
    ''' value back to the device library. The delegate instance passed at registration must stay
    ''' referenced from managed code for as long as it is registered. If only the native side holds
    ''' it, the garbage collector may reclaim it, and a later event would call into freed memory.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Sub CCC_EventHandlerFuncDelegate(<[In]()> ByVal event_id As UShort, <[In]()> ByVal data As Integer, <[In](), Out()> ByRef param As Integer)

    'int CCC_ProtocolSelect(char *conn_str);
    Declare Function CCC_ProtocolSelect Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal conn_str As String) As Integer

    'int CCC_ProtocolStartV(short major_ver, short minor_ver);
    Declare Function CCC_ProtocolStartV Lib "ccc.dll" (<[In]()> ByVal major_ver As Short, <[In]()> ByVal minor_ver As Short) As Integer

    'int CCC_ProtocolStop(void);
    Declare Function CCC_ProtocolStop Lib "ccc.dll" () As Integer

    'int CCC_RegisterEventHandler(CCC_EventHandlerFunc *handler, uint8 evmask, int param);
    Declare Function CCC_RegisterEventHandler Lib "ccc.dll" (<[In]()> ByVal handler As CCC_EventHandlerFuncDelegate, <[In]()> ByVal evmask As Byte, <[In]()> ByVal param As Integer) As Integer

    'int CCC_LogIn(const char *oper, const char *datetime);
    Declare Function CCC_LogIn Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal oper As String, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal datetime As String) As Integer

    'int CCC_LogOut(void);
    Declare Function CCC_LogOut Lib "ccc.dll" () As Integer

    'int CCC_Deposit(int *amount);
    Declare Function CCC_Deposit Lib "ccc.dll" (<Out()> ByRef amount As Integer) As Integer

    'int CCC_GetDeposit(int *amount, uint8 trans_type, char *cash_cnt, const char **currency);
    Declare Function CCC_GetDeposit Lib "ccc.dll" (<Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <Out(), MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByVal currency As System.Text.StringBuilder) As Integer

    'int CCC_Dispense(int *amount, uint8 trans_type, char *cash_cnt, char **currency, uint8 exchange_mode);
    Declare Function CCC_Dispense Lib "ccc.dll" (<[In](), Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByVal currency As System.Text.StringBuilder, <[In]()> ByVal exchange_mode As Byte) As Integer

    'int CCC_SimulateDispense(int *amount, uint8 trans_type, char *cash_cnt, char **currency, uint8 exchange_mode);
    Declare Function CCC_SimulateDispense Lib "ccc.dll" (<[In](), Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByVal cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByVal currency As System.Text.StringBuilder, <[In]()> ByVal exchange_mode As Byte) As Integer

    'int CCC_DispenseCommence(int *amount, uint8 trans_type, char **cash_cnt, char **currency, uint8 exchange_mode);
    Declare Function CCC_DispenseCommence Lib "ccc.dll" (<[In](), Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency As System.Text.StringBuilder, <[In]()> ByVal exchange_mode As Byte) As Integer

    'int CCC_DispenseComplete(int *amount, uint8 trans_type, char **cash_cnt, const char **currency);
    Declare Function CCC_DispenseComplete Lib "ccc.dll" (<[In](), Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency As System.Text.StringBuilder) As Integer

    'int CCC_Status(int *status);
    Declare Function CCC_Status Lib "ccc.dll" (<Out()> ByRef status As Integer) As Integer

    'int CCC_FullStatus(int *fullstatus);
    Declare Function CCC_FullStatus Lib "ccc.dll" (<Out()> ByRef fullstatus As Integer) As Integer

    'int CCC_EmptyStatus(int *emptystatus);
    Declare Function CCC_EmptyStatus Lib "ccc.dll" (<Out()> ByRef emptystatus As Integer) As Integer

    'int CCC_Check(void);
    Declare Function CCC_Check Lib "ccc.dll" () As Integer

    'int CCC_Message(char *buf);
    Declare Function CCC_Message Lib "ccc.dll" (<Out(), MarshalAs(UnmanagedType.LPStr)> ByVal buf As System.Text.StringBuilder) As Integer

    'int CCC_OpenCover(uint8 cover_id);
    Declare Function CCC_OpenCover Lib "ccc.dll" (<[In]()> ByVal cover_id As Byte) As Integer

    'int CCC_NoteTransfer(uint8 cassette_loc, short dump_mode);
    Declare Function CCC_NoteTransfer Lib "ccc.dll" (<[In]()> ByVal cassette_loc As Byte, <[In]()> ByVal dump_mode As Short) As Integer

    'int CCC_SetCassetteState(uint8 cassette_loc, uint8 new_state);
    Declare Function CCC_SetCassetteState Lib "ccc.dll" (<[In]()> ByVal cassette_loc As Byte, <[In]()> ByVal new_state As Byte) As Integer

    'int CCC_GetCurrencyInfo(const char **currency_support, const char **currency_accept);
    Declare Function CCC_GetCurrencyInfo Lib "ccc.dll" (<Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency_support As System.Text.StringBuilder, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency_accept As System.Text.StringBuilder) As Integer

    'int CCC_GetCurrencyUnitInfo(const char *currency, const char **unit_support, const char **unit_accept);
    Declare Function CCC_GetCurrencyUnitInfo Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal currency As String, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef unit_support As System.Text.StringBuilder, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef unit_accept As System.Text.StringBuilder) As Integer

    'int CCC_GetCashCount(const char *currency, char **cash_cnt);
    Declare Function CCC_GetCashCount Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal currency As String, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder) As Integer

    'int CCC_GetInventoryList(char *inventory);
    Declare Function CCC_GetInventoryList Lib "ccc.dll" (<Out(), MarshalAs(UnmanagedType.LPStr)> ByVal inventory As System.Text.StringBuilder) As Integer

    'int CCC_ForceNoteAs(uint32 value);
    Declare Function CCC_ForceNoteAs Lib "ccc.dll" (<[In]()> ByVal value As UInteger) As Integer

    'int SP_Open(const char *oper, const char *datetime);
    Declare Function SP_Open Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal oper As String, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal datetime As String) As Integer

    'int SP_Close(void);
    Declare Function SP_Close Lib "ccc.dll" () As Integer

    'int SP_BeginDeposit(const char *currency);
    Declare Function SP_BeginDeposit Lib "ccc.dll" (<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal currency As String) As Integer

    'int SP_Deposit(int *amount, char **cash_cnt, const char **currency);
    Declare Function SP_Deposit Lib "ccc.dll" (<Out()> ByRef amount As Integer, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency As System.Text.StringBuilder) As Integer

    'int SP_GetDeposit(int *amount, uint8 trans_type, char **cash_cnt, char **currency);
    Declare Function SP_GetDeposit Lib "ccc.dll" (<Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder, <Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency As System.Text.StringBuilder) As Integer

    'int SP_EndDeposit(void);
    Declare Function SP_EndDeposit Lib "ccc.dll" () As Integer

    'int SP_Dispense(int *amount, uint8 trans_type, char **cash_cnt, char **currency);
    Declare Function SP_Dispense Lib "ccc.dll" (<[In](), Out()> ByRef amount As Integer, <[In]()> ByVal trans_type As Byte, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef cash_cnt As System.Text.StringBuilder, <[In](), Out(), MarshalAs(UnmanagedType.LPStr)> ByRef currency As System.Text.StringBuilder) As Integer


End Class
