/*
 * Client record that MailSender.TransferClient sends to the server as Base64-encoded JSON.
 */
namespace BRIVABEX.MailTools
{
    public class ClientInfo
    {
        public int id { get; set; }
        public int companyID { get; set; }
        public string clientName { get; set; }
        public string clientEmail { get; set; }
        public int adminID { get; set; }
        public int clientNum { get; set; }
    }
}
