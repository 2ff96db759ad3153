/*
 * SMTP server and account settings plus company and user ids. The tests expect LoginName to be
 * stored as emailLogin, and CMLogin to arrive Base64-encoded in X-BRIVABEX-From.
 */
namespace BRIVABEX.MailTools
{
    public class SenderParams
    {
        public string ServerName { get; set; }
        public int Port { get; set; }
        public bool UseSSL { get; set; }
        public string LoginName { get; set; }
        public string Password { get; set; }
        public string Email { get; set; }
        public string Name { get; set; }
        public bool IsAdmin { get; set; }
        public string CMLogin { get; set; }
        public string CMPassword { get; set; }
        public int CompanyID { get; set; }
        public int UserID { get; set; }
    }
}
