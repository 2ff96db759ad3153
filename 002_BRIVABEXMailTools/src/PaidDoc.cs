/*
 * Marks a client's bill, invoice or order, named by docType, as paid on paidDate.
 */
using System;

namespace BRIVABEX.MailTools
{
    public class PaidDoc
    {
        public int id { get; set; }
        public string docType { get; set; }
        public int clientID { get; set; }
        public int companyID { get; set; }
        public DateTime paidDate { get; set; }
    }
}
