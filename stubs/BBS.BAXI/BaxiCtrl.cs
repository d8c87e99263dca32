// Stand-in for the payment terminal's SDK control (BBS.BAXI.BaxiCtrl). No terminal can be had
// here, so this control plays the terminal itself: with only the members the project calls, it
// accepts a request once Open has run and answers it from what it was sent (the amounts, type and
// administration code come back in the display, print and local-mode callbacks, raised in order
// on a pool thread), and refuses a request at once, with MethodRejectInfo, when it is not open or
// the amount is not positive. Bytes handed in from a terminal link are shown as display text.
using System;
using System.Text;
using System.Threading;

namespace BBS.BAXI
{
    public class TransferAmountArgs
    {
        public string OperID { get; set; }
        public int Type1 { get; set; }
        public int Amount1 { get; set; }
        public int Type2 { get; set; }
        public int Amount2 { get; set; }
        public int Type3 { get; set; }
        public int Amount3 { get; set; }
        public string HostData { get; set; }
        public string ArticleDetails { get; set; }
        public string PaymentConditionCode { get; set; }
        public string AuthCode { get; set; }
    }

    public class AdministrationArgs
    {
        public int AdmCode { get; set; }
        public string OperID { get; set; }
    }

    public class DisplayTextEventArgs : EventArgs
    {
        public string DisplayText { get; set; }
    }

    public class PrintTextEventArgs : EventArgs
    {
        public string PrintText { get; set; }
    }

    public class TLDReceivedArgs : EventArgs
    {
        public byte[] TldData { get; set; }
    }

    public class LastFinancialResultEventArgs : EventArgs
    {
        public int Result { get; set; }
    }

    public class LocalModeEventArgs : EventArgs
    {
        public int Result { get; set; }
        public int AccumulatorUpdate { get; set; }
        public int IssuerId { get; set; }
        public string CardIssuerName { get; set; }
        public string AID { get; set; }
        public int TotalAmount { get; set; }
        public int TipAmount { get; set; }
        public int SurchargeAmount { get; set; }
        public string SequenceNumber { get; set; }
        public int VerificationMethod { get; set; }
        public string OptionalData { get; set; }
    }

    public class BaxiCtrl : IDisposable
    {
        public event EventHandler<DisplayTextEventArgs> OnDisplayText;
        public event EventHandler<PrintTextEventArgs> OnPrintText;
        public event EventHandler<LocalModeEventArgs> OnLocalMode;
        public event EventHandler<TLDReceivedArgs> OnTLDReceived;
        public event EventHandler<LastFinancialResultEventArgs> OnLastFinancialResult;

        public string LogFilePrefix { get; set; }
        public string LogFilePath { get; set; }
        public int TraceLevel { get; set; }
        public int LogAutoDeleteDays { get; set; }
        public string SerialDriver { get; set; }
        public int BaudRate { get; set; }
        public int ComPort { get; set; }
        public int SocketListener { get; set; }
        public int SocketListenerPort { get; set; }
        public string DeviceString { get; set; }
        public int PowerCycleCheck { get; set; }
        public int TidSupervision { get; set; }
        public string HostIpAddress { get; set; }
        public int HostPort { get; set; }
        public int MsgRouterOn { get; set; }
        public string MsgRouterIpAddress { get; set; }
        public int MsgRouterPort { get; set; }
        public string VendorInfoExtended { get; set; }
        public int CutterSupport { get; set; }
        public int PrinterWidth { get; set; }
        public int DisplayWidth { get; set; }
        public int IndicateEotTransaction { get; set; }
        public int AutoGetCustomerInfo { get; set; }
        public int TerminalReady { get; set; }
        public int UseDisplayTextID { get; set; }
        public int UseExtendedLocalMode { get; set; }
        public int UseSplitDisplayText { get; set; }
        public int BluetoothTunnel { get; set; }
        public int AlwaysUseTotalAmountInExtendedLM { get; set; }
        public int UseMultiInstance { get; set; }
        public string MultiInstanceConfigFile { get; set; }
        public string ClientID { get; set; }
        public int UseMultiCurrency { get; set; }
        public string MultiCurrencyPath { get; set; }

        public string MethodRejectInfo { get; private set; } = string.Empty;

        private bool _open;
        private int _sequence;

        /// <summary>
        /// Open only sets a flag and always returns 1. The BAXI SDK's Open instead starts the link
        /// to the terminal configured in the properties above, and that can fail.
        /// </summary>
        public int Open()
        {
            _open = true;
            return 1;
        }

        public int Close()
        {
            _open = false;
            return 1;
        }

        /// <summary>
        /// No terminal is asked here. Any positive Amount1 on an open control is approved with a
        /// made-up receipt, while with the SDK the outcome depends on the terminal and the card.
        /// </summary>
        public int TransferAmount(TransferAmountArgs args)
        {
            if (!Accept(args.Amount1 > 0 ? null : "Invalid amount")) return 0;
            int seq = Interlocked.Increment(ref _sequence);
            string receipt = string.Format("OPER {0}\nTYPE {1}\nAMOUNT {2:0.00}\nSEQ {3:000000}", args.OperID, args.Type1, args.Amount1 / 100m, seq);
            Answer("APPROVED", receipt, new LocalModeEventArgs
            {
                Result = 0,
                AccumulatorUpdate = args.Type1,
                TotalAmount = args.Amount1,
                TipAmount = args.Amount3,
                SequenceNumber = seq.ToString("000000"),
                OptionalData = args.HostData
            });
            return 1;
        }

        public int Administration(AdministrationArgs args)
        {
            if (!Accept(null)) return 0;
            Answer("ADM " + args.AdmCode, string.Format("OPER {0}\nADM {1}", args.OperID, args.AdmCode), new LocalModeEventArgs { Result = 0, AccumulatorUpdate = 48 });
            return 1;
        }

        public void CoreReceiveMessageFromTerminal(byte[] buffer, int length)
        {
            OnDisplayText?.Invoke(this, new DisplayTextEventArgs { DisplayText = Encoding.ASCII.GetString(buffer, 0, length) });
        }

        public void Dispose()
        {
            _open = false;
        }

        private bool Accept(string reject)
        {
            MethodRejectInfo = !_open ? "Not open" : reject ?? string.Empty;
            return MethodRejectInfo.Length == 0;
        }

        private void Answer(string display, string print, LocalModeEventArgs result)
        {
            ThreadPool.QueueUserWorkItem(_ =>
            {
                OnDisplayText?.Invoke(this, new DisplayTextEventArgs { DisplayText = display });
                OnPrintText?.Invoke(this, new PrintTextEventArgs { PrintText = print });
                OnLocalMode?.Invoke(this, result);
            });
        }
    }
}
