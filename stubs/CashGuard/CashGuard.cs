// Stand-in for the CashGuard cash machine's driver library (entry points ending in CG). No cash
// machine can be had here, so this class plays one, with only the members the project calls: every
// call returns 0 on success, or 1 with the reason written into the caller's text buffer. initCG opens
// the machine (after registerEvents3CG), loginCG needs it open, and a sale (amountDueCG) stays open
// until changeCG closes it or regretCG cancels it; each of these reports the inserted amount through
// the status callback.
using System.Text;

public static class CashGuard
{
    public delegate void CGStatusEventDelegate(int amount, short status, short mode);
    public delegate void CGErrorEventDelegate(int errorCode, string errorText, string extInfo);
    public delegate void CGLevelWarningEventDelegate(short warningType, int denomination, short numberOf, string typeString, string denominationString, string warningMessage, string extInfo);
    public delegate void CGCashSessionEventDelegate(short infoType, int amount, string extInfo);

    private static CGStatusEventDelegate _status;
    private static bool _open;
    private static int _employee = -1;
    private static int _amountDue = -1;

    public static int registerEvents3CG(CGStatusEventDelegate status, CGErrorEventDelegate error, CGLevelWarningEventDelegate levelWarning, CGCashSessionEventDelegate cashSession, StringBuilder errorText)
    {
        _status = status;
        return 0;
    }

    public static int initCG(string connectString, string options, StringBuilder errorText)
    {
        if (_status == null) return Fail(errorText, "Events not registered");
        if (string.IsNullOrWhiteSpace(connectString)) return Fail(errorText, "No connect string");
        _open = true;
        return 0;
    }

    public static int exitCG(StringBuilder errorText)
    {
        _open = false;
        _employee = -1;
        _amountDue = -1;
        return 0;
    }

    public static int resetCG(StringBuilder errorText) => exitCG(errorText);

    public static int isOpenCG(ref int response, StringBuilder errorText)
    {
        response = _open ? 1 : 0;
        return 0;
    }

    public static int loginCG(int employeeId, int cashRegisterId, StringBuilder errorText)
    {
        if (!_open) return Fail(errorText, "Not open");
        _employee = employeeId;
        return 0;
    }

    public static int infoCG(ref int logOnState, StringBuilder posId, StringBuilder cashRegisterNumber, StringBuilder reserved, StringBuilder errorText)
    {
        if (!_open) return Fail(errorText, "Not open");
        logOnState = _employee >= 0 ? 1 : 0;
        return 0;
    }

    public static int logoutCG(StringBuilder errorText)
    {
        _employee = -1;
        return 0;
    }

    public static int enablePayinCG(StringBuilder errorText) => _employee >= 0 ? 0 : Fail(errorText, "Not logged in");

    public static int disablePayinCG(StringBuilder errorText) => _employee >= 0 ? 0 : Fail(errorText, "Not logged in");

    public static int amountDueCG(int amount, string orderId, ref int status, StringBuilder errorText)
    {
        if (_employee < 0) return Fail(errorText, "Not logged in");
        if (_amountDue >= 0) return Fail(errorText, "Sale in progress");
        _amountDue = amount;
        status = 0;
        _status?.Invoke(0, 0, 0);
        return 0;
    }

    public static int changeCG(StringBuilder errorText)
    {
        if (_amountDue < 0) return Fail(errorText, "No sale in progress");
        _status?.Invoke(_amountDue, 0, 0);
        _amountDue = -1;
        return 0;
    }

    public static int regretCG(int mode, StringBuilder errorText)
    {
        if (_amountDue < 0) return Fail(errorText, "No sale in progress");
        _amountDue = -1;
        _status?.Invoke(0, 0, 0);
        return 0;
    }

    private static int Fail(StringBuilder errorText, string reason)
    {
        errorText.Clear().Append(reason);
        return 1;
    }
}
