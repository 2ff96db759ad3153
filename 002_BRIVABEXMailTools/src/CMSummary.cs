/*
 * Data holders for an order's calculation. CalculationItem is one product line with its quantity,
 * unit price and discount. CalculationSummary holds the order-level figures: total, amount without
 * VAT, VAT, amount to pay, rounding, discount and delivery, plus owner and client contact details
 * and a short order link. InternetOrderInfo carries a list of items together with one summary.
 */
namespace BRIVABEX.MailTools
{
    public class CalculationItem
    {
        public int productID { get; set; }
        public int orderID { get; set; }
        public string name { get; set; }
        public string size { get; set; }
        public int quant { get; set; }
        public float itemPrice { get; set; }
        public float discount { get; set; }
    }

    /// <summary>
    /// One per order, keyed by orderID like each CalculationItem that belongs to it.
    /// </summary>
    public class CalculationSummary
    {
        public int orderID { get; set; }
        public float total { get; set; }
        public float totalWithoutVat { get; set; }
        public float vat { get; set; }
        public float toPay { get; set; }
        public int round { get; set; }
        public float discount { get; set; }
        public string owner { get; set; }
        public string client { get; set; }
        public string address { get; set; }
        public string telephone { get; set; }
        public string email { get; set; }
        public string reg { get; set; }
        public string shortOrderLink { get; set; }
        public string randomClientNum { get; set; }
        public float delivery { get; set; }
        public bool isRenesi { get; set; }
        public bool isFront { get; set; } 
    }
}
