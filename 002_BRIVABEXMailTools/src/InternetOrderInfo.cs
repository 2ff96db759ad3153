/*
 * Joins an internet order's header fields (ids, amounts, bill and due dates, project name) with
 * its calculation line items and summary, so one object describes the whole order.
 */
using System;
using System.Collections.Generic;

namespace BRIVABEX.MailTools
{
    public class InternetOrderInfo
    {
        public int id { get; set; }
        public int clientID { get; set; }
        public int companyID { get; set; }
        public int orderID { get; set; }
        public float toPay { get; set; }
        public float totalToPay { get; set; }
        public DateTime billDate { get; set; }
        public string projectName { get; set; }
        public DateTime dueDate { get; set; }
        public List<CalculationItem> items { get; set; }
        public CalculationSummary summary { get; set; }
    }
}
