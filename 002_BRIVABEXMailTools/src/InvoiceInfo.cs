/*
 * Invoice record with ids, amounts, invoice and due dates, project name and receipt id.
 * TransferInvoice sends it as Base64 JSON, and GetPaidInvoices deserializes lists of it.
 */
using System;

namespace BRIVABEX.MailTools
{
    public class InvoiceInfo
    {
        public int id { get; set; }
        public int clientID { get; set; }
        public int companyID { get; set; }
        public int orderID { get; set; }
        public float toPay { get; set; }
        public float totalToPay { get; set; }
        public DateTime invoiceDate { get; set; }
        public string projectName { get; set; }
        public int receiptID { get; set; }
        public DateTime dueDate { get; set; }
    }
}
