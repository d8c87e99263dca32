// Plain stand-in for the MobilePayment library: Vipps mobile payments (a payment service, which is
// not rebuilt here) and the crypto helpers that come with it. No payment is ever made: StartPayment
// and StartRefund answer False and report the payment Declined through PaymentFinished, so the
// code runs its "not paid" paths. ShortUrl returns the address it was given (no shortening
// service). CryptoTools.GetHash is the SHA-256 of the running program file; the RSA helper reads a
// key in .NET XML form and otherwise gives a new key of its own.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace MobilePayment
{
    public enum PaymentResult
    {
        Ok,
        Success,
        Accepted,
        Declined,
        Abort
    }

    public class PaymentFinishedEventArgs : EventArgs
    {
        public PaymentResult Result { get; set; }
        public string Message { get; set; }
        public string TransactionId { get; set; }
        public decimal Amount { get; set; }
    }

    public class PaymentInfoReceivedEventArgs : EventArgs
    {
        public string ShortLink { get; set; }
        public string Message { get; set; }
        public string QR { get; set; }
    }

    /// <summary>Asks the caller for payment details a provider lacks (the code declares the event and sets no member).</summary>
    public class PaymentInfoNeededEventArgs : EventArgs
    {
    }

    public class UnitInfo
    {
        public string quantity { get; set; }
        public int unitPrice { get; set; }
    }

    /// <summary>One line of the receipt shown in the payer's app; amounts in øre.</summary>
    public class OrderLine
    {
        public string id { get; set; }
        public string name { get; set; }
        public int totalAmount { get; set; }
        public int totalAmountExcludingTax { get; set; }
        public int totalTaxAmount { get; set; }
        public int taxPercentage { get; set; }
        public int discount { get; set; }
        public UnitInfo unitInfo { get; set; } = new UnitInfo();
    }

    public class BottomLine
    {
        public int totalAmount { get; set; }
        public int totalTax { get; set; }
        public int totalDiscount { get; set; }
        public List<OrderLine> orderLines { get; set; } = new List<OrderLine>();
    }

    public class Receipt
    {
        public BottomLine bottomLine { get; set; } = new BottomLine();
    }

    /// <summary>A Vipps payment for one merchant; nothing reaches Vipps here, so it is never paid.</summary>
    public class Vipps
    {
        public Vipps(string clientId, string clientSecret, string subscriptionKey, string merchantSerialNumber, bool test, string orderIdPrefix)
        {
            MerchantSerialNumber = merchantSerialNumber;
            OrderIdPrefix = orderIdPrefix;
        }

        public string MerchantSerialNumber { get; private set; }
        public string OrderIdPrefix { get; private set; }

        public event EventHandler<PaymentInfoReceivedEventArgs> PaymentInfoReceived;
        public event EventHandler<PaymentFinishedEventArgs> PaymentFinished;

        /// <summary>Starts a payment of amount; the service can't be reached, so it is declined at once.</summary>
        public bool StartPayment(decimal amount, string callbackUrl, string phoneNumber, object receipt)
        {
            Finish(PaymentResult.Declined, "Vipps kan ikke nås", amount);
            return false;
        }

        public void AbortPayment()
        {
            Finish(PaymentResult.Abort, "Betaling avbrutt", 0m);
        }

        public bool StartRefund(string transactionId)
        {
            Finish(PaymentResult.Declined, "Vipps kan ikke nås", 0m);
            return false;
        }

        /// <summary>No shortening service here: the address itself.</summary>
        public static string ShortUrl(string url)
        {
            return url;
        }

        protected void OnPaymentInfoReceived(PaymentInfoReceivedEventArgs e)
        {
            PaymentInfoReceived?.Invoke(this, e);
        }

        private void Finish(PaymentResult result, string message, decimal amount)
        {
            PaymentFinished?.Invoke(this, new PaymentFinishedEventArgs { Result = result, Message = message, Amount = amount, TransactionId = string.Empty });
        }
    }

    public static class CryptoTools
    {
        /// <summary>SHA-256 (hex) of the running program file, the installation's own fingerprint.</summary>
        public static string GetHash()
        {
            Assembly program = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            using (var sha = SHA256.Create())
            using (var file = File.OpenRead(program.Location))
            {
                var text = new StringBuilder();
                foreach (byte b in sha.ComputeHash(file)) text.Append(b.ToString("x2"));
                return text.ToString();
            }
        }

        /// <summary>An RSA provider with the given key in .NET XML form; any other text gives a new key.</summary>
        public static RSACryptoServiceProvider CreateRsaProviderFromPrivateKey(string privateKey)
        {
            var rsa = new RSACryptoServiceProvider();
            if (privateKey != null && privateKey.TrimStart().StartsWith("<RSAKeyValue>", StringComparison.Ordinal))
                rsa.FromXmlString(privateKey);
            return rsa;
        }
    }
}
