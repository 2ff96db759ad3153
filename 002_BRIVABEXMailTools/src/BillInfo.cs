/*
 * Plain data record for one bill: linking ids, amounts, bill and due dates, project name and
 * invoice id. MailSender.TransferBill sends it as JSON, and GetPaidBills reads lists of it back.
 */
using System;

namespace BRIVABEX.MailTools
{
    public class BillInfo
    {
        public int id { get; set; }
        public int clientID { get; set; }
        public int companyID { get; set; }
        public int orderID { get; set; }
        public int identityNumber { get; set; }
        public float toPay { get; set; }
        public float totalToPay { get; set; }
        public DateTime billDate { get; set; }
        public string projectName { get; set; }
        public int invoiceID { get; set; }
        public DateTime dueDate { get; set; }
    }
}
