/*
 * Content of one mail. SendMail puts Heading, MainBody and Signature into its HTML template,
 * attaches AttachFiles by path and reports Documents to the server.
 */
using System.Collections.Generic;

namespace BRIVABEX.MailTools
{
    public class MailData
    {
        public string To { get; set; }
        public string Subject { get; set; }
        public string Heading { get; set; }
        public string MainBody { get; set; }
        public string Signature { get; set; }
        public List<string> AttachFiles { get; set; }
        public string Documents { get; set; }
    }
}
