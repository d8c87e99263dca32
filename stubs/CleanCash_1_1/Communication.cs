// Stand-in for the tax control unit's communication component (CleanCash_1_1.Communication). No
// control unit can be had here, so this class plays one, with only the members the project calls:
// Open takes the unit's connection string (refused when empty), the status check answers OK while
// open, and each receipt sent while open is registered under the unit's id and gets a control code
// worked out from the receipt's fields; every call made while closed fails.
using System;
using System.Security.Cryptography;
using System.Text;

namespace CleanCash_1_1
{
    public enum CommunicationResult
    {
        RC_SUCCESS = 0,
        RC_FAILURE = 1,
        RC_E_ILLEGAL = 2,
        RC_E_NOT_CONNECTED = 3
    }

    public enum CommunicationStatus
    {
        STATUS_UNKNOWN = -1,
        STATUS_OK = 0,
        STATUS_WARNING = 1,
        STATUS_PROTOCOL_ERROR = 2,
        STATUS_ERROR = 3,
        STATUS_FATAL_ERROR = 4,
        STATUS_BUSY = 5
    }

    public enum CommunicationReceipt
    {
        RECEIPT_NORMAL = 0,
        RECEIPT_COPY = 1,
        RECEIPT_PRO_FORMA = 2
    }

    public class Communication
    {
        private bool _open;

        public string UnitId { get; private set; } = string.Empty;
        public string posId { get; private set; } = string.Empty;
        public string LastControlCode { get; private set; } = string.Empty;
        public CommunicationStatus LastUnitStatus { get; private set; } = CommunicationStatus.STATUS_UNKNOWN;
        public string LastUnitStatusCodeList { get; private set; } = string.Empty;

        public CommunicationResult Open(string connectionString)
        {
            if (string.IsNullOrWhiteSpace(connectionString)) return CommunicationResult.RC_E_ILLEGAL;
            _open = true;
            UnitId = "CCSTANDIN" + Math.Abs(connectionString.GetHashCode() % 100000).ToString("00000");
            return CommunicationResult.RC_SUCCESS;
        }

        public CommunicationResult Close()
        {
            _open = false;
            LastUnitStatus = CommunicationStatus.STATUS_UNKNOWN;
            return CommunicationResult.RC_SUCCESS;
        }

        public CommunicationResult CheckStatusEx(string organisationNumber, string posId)
        {
            if (!_open) return CommunicationResult.RC_E_NOT_CONNECTED;
            this.posId = posId;
            LastUnitStatus = CommunicationStatus.STATUS_OK;
            LastUnitStatusCodeList = string.Empty;
            return CommunicationResult.RC_SUCCESS;
        }

        public CommunicationResult SendReceiptEx(string organisationNumber, string posId, string date, string receiptId, CommunicationReceipt type,
            string receiptTotal, string negativeTotal, string vat1, string vat2, string vat3, string vat4)
        {
            if (!_open) return CommunicationResult.RC_E_NOT_CONNECTED;
            if (string.IsNullOrEmpty(receiptId) || date == null || date.Length != 12) return CommunicationResult.RC_E_ILLEGAL;
            this.posId = posId;
            string receipt = string.Join(";", UnitId, organisationNumber, posId, date, receiptId, ((int)type).ToString(), receiptTotal, negativeTotal, vat1, vat2, vat3, vat4);
            using (var sha = SHA1.Create())
            {
                LastControlCode = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(receipt))).Replace("-", string.Empty);
            }
            LastUnitStatus = CommunicationStatus.STATUS_OK;
            return CommunicationResult.RC_SUCCESS;
        }
    }
}
