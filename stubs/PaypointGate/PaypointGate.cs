// Stand-in for the payment terminal's Paypoint.connect gate, the COM component that MineNix.GateClass
// wraps. No terminal and no COM can be had here, so this plain class takes the component's place:
// the terminal side takes the gate last opened (Gate.Current), fills the current request's values
// and calls TerminalGet (the terminal asks for an order) or TerminalResult (the terminal reports a
// payment); the till answers through sendPayment and sendStatus, whose last answer is kept in
// LastStatus, LastDisplayText and LastPayment.
// Calls made while the gate is not open are refused with -1; otherwise they return 0.
using System;

namespace PaypointGate
{
    public class Gate
    {
        public event Action OnRenvadorGet;
        public event Action OnRenvadorResult;

        /// <summary>The gate last opened on this machine, which the terminal talks to.</summary>
        public static Gate Current { get; private set; }

        public bool IsOpen { get; private set; }
        public string Version { get; private set; }
        public byte LastStatus { get; private set; }
        public string LastDisplayText { get; private set; }
        public string LastPayment { get; private set; }
        public string LastData { get; private set; }

        public string paymentRef { get; set; }
        public byte result { get; set; }
        public byte partPayment { get; set; }
        public string hostReferenceNumber { get; set; }
        public byte transactionType { get; set; }
        public int netAmount { get; set; }
        public int cashbackAmount { get; set; }
        public int extraAmount { get; set; }
        public int issuer { get; set; }
        public string operatorId { get; set; }
        public string trunkNumber { get; set; }
        public string enteredReference { get; set; }
        public string payTerminalId { get; set; }

        public int spgOpen(string version, byte logLevel, int config)
        {
            Version = version;
            IsOpen = true;
            Current = this;
            return 0;
        }

        public int spgClose()
        {
            IsOpen = false;
            return 0;
        }

        public int sendPayment(string payRefNum, int netAmount, int cashbackAmount, int extraAmount, byte status, string displayText)
        {
            if (!IsOpen) return -1;
            LastPayment = string.Format("{0};{1};{2};{3}", payRefNum, netAmount, cashbackAmount, extraAmount);
            return sendStatus(status, displayText);
        }

        public int sendStatus(byte status, string displayText)
        {
            if (!IsOpen) return -1;
            LastStatus = status;
            LastDisplayText = displayText;
            return 0;
        }

        public int setData(string data, short dataType)
        {
            if (!IsOpen) return -1;
            LastData = dataType + ":" + data;
            return 0;
        }

        /// <summary>The terminal asks for the order named by paymentRef.</summary>
        public void TerminalGet()
        {
            if (IsOpen) OnRenvadorGet?.Invoke();
        }

        /// <summary>The terminal reports the payment described by the current values.</summary>
        public void TerminalResult()
        {
            if (IsOpen) OnRenvadorResult?.Invoke();
        }
    }
}
