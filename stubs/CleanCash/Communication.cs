// Plain stand-in for the CleanCash control unit's communication library (CleanCash_1_1), the driver
// of a tax control unit that registers each cash receipt. No control unit can be had here, so Open
// finds none and answers RC_FAILURE; the program's CleanCash class then reports the unit as not
// started and the receipts print without a control code. Only the members the program calls.
namespace CleanCash_1_1
{
    public enum CommunicationResult { RC_SUCCESS = 0, RC_FAILURE = 1 }

    public enum CommunicationStatus
    {
        STATUS_OK, STATUS_UNKNOWN, STATUS_WARNING, STATUS_PROTOCOL_ERROR, STATUS_ERROR, STATUS_FATAL_ERROR, STATUS_BUSY
    }

    public enum CommunicationReceipt { RECEIPT_NORMAL, RECEIPT_COPY, RECEIPT_PRO_FORMA }

    public class Communication
    {
        public string UnitId { get; private set; } = string.Empty;
        public string posId { get; private set; } = string.Empty;
        public string LastControlCode { get; private set; } = string.Empty;
        public CommunicationStatus LastUnitStatus { get; private set; } = CommunicationStatus.STATUS_UNKNOWN;
        public string LastUnitStatusCodeList { get; private set; } = "No control unit";

        // The connection string names the unit's port; no unit answers on any port here.
        public CommunicationResult Open(string connectionString) { return CommunicationResult.RC_FAILURE; }

        public CommunicationResult Close() { return CommunicationResult.RC_SUCCESS; }

        public CommunicationResult CheckStatusEx(string companyNo, string posId) { return CommunicationResult.RC_FAILURE; }

        public CommunicationResult SendReceiptEx(string companyNo, string posId, string date, string receiptId,
            CommunicationReceipt receiptType, string total, string returnAmount,
            string vat1, string vat2, string vat3, string vat4)
        {
            return CommunicationResult.RC_FAILURE;
        }
    }
}
