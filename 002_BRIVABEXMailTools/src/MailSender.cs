/*
 * Sends HTML mail over SMTP and calls web endpoints that store recipients, document approvals,
 * clients, bills, invoices, payments and notifications. Every web call is an HTTP GET through
 * WebClient with a token in the query string; most calls count as successful when the reply
 * contains the text "success", and structured payloads travel as JSON that is Base64-encoded and
 * then URL-encoded. SendMail first registers the recipient through UpdateBcc and then sends
 * asynchronously. Its completion handler may push the sender's settings and document info before
 * it raises OnSendingComplete. Longer server jobs run on separate threads and report through
 * events, and LastError keeps the text of the latest recorded failure.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web;

namespace BRIVABEX.MailTools
{
    /// <summary>
    /// Outcome of TriggerMailNotificationAsync: Result is true only when the reply contained
    /// "success", and Error is the exception message or null when no exception occurred.
    /// </summary>
    public class MailNotificationEventArgs : EventArgs
    {
        public NotificationType Type { get; set; }
        public bool Result { get; set; }
        public string Error { get; set; }
    }

    public class MailSender
    {
        /// <summary>
        /// Results of CheckMailAddress, from worst to best: bad syntax, a host without DNS
        /// addresses, a host that resolves but that the server's checker reports as "NotValid", and
        /// fully valid.
        /// </summary>
        public enum ValidationStatus
        {
            NotValidFormat,
            ServerDoesNotExist,
            PartiallyValidated,
            Valid
        }

        /// <summary>
        /// Not cleared between calls. Failing methods overwrite it, and the constructor leaves a
        /// TLS setup report in it.
        /// </summary>
        public string LastError { get; set; }
        /// <summary>
        /// Raised by SendMail, synchronously when recipient registration fails, or later from the
        /// SMTP completion callback.
        /// </summary>
        public event SendingComplete OnSendingComplete;

        /// <summary>
        /// Every endpoint below gets one of these in its query string. approveDocURL and paymentURL
        /// use the second one, and the rest use the first.
        /// </summary>
        private const string securityToken = "YOUR_SECURITY_TOKEN";
        private const string securityToken2 = "YOUR_SECURITY_TOKEN_2";
        private const string mailCheckURL = "https://mailservices.example/mailchecker.php?securityToken=" + securityToken;
        private const string updateUserURL = "https://mailservices.example/updateuser.php?securityToken=" + securityToken;
        private const string docInfoURL = "https://mailservices.example/adddocinfo.php?securityToken=" + securityToken;
        private const string approveDocURL = "https://mailservices.example/approvedoc.php?securityToken=" + securityToken2;
        private const string docApprovedURL = "https://mailservices.example/docapproved.php?securityToken=" + securityToken;
        private const string docApprovedDateURL = "https://mailservices.example/docapproveddate.php?securityToken=" + securityToken;
        private const string docsByDateApprovedURL = "https://mailservices.example/docsbydateapproved.php?securityToken=" + securityToken;
        private const string updateBccURL = "https://mailservices.example/updatebcc.php?securityToken=" + securityToken;
        private const string moveMailsURL = "https://mailservices.example/movemails.php?securityToken=" + securityToken;
        /// <summary>
        /// {0} is the company's host name and {1} the encoded info JSON. CreatePaymentLink may swap
        /// the page name to register.php.
        /// </summary>
        private const string paymentURL = "https://{0}/payments/payment.php?securityToken=" + securityToken2 + "&info={1}";
        private const string updateClientURL = "https://mailservices.example/updateclient.php?securityToken=" + securityToken + "&info={0}";
        private const string updateInvoiceURL = "https://mailservices.example/updateinvoice.php?securityToken=" + securityToken + "&info={0}";
        private const string updateBillURL = "https://mailservices.example/updatebill.php?securityToken=" + securityToken + "&info={0}";
        private const string getPaidBillsURL = "https://mailservices.example/getpaidbills.php?securityToken=" + securityToken;
        private const string getPaidInvoicesURL = "https://mailservices.example/getpaidinvoices.php?securityToken=" + securityToken;
        private const string getPaidOrdersURL = "https://mailservices.example/getpaidorders.php?securityToken=" + securityToken;
        private const string setPaidDocURL = "https://mailservices.example/setpaiddoc.php?securityToken=" + securityToken + "&info={0}";
        /// <summary>
        /// {0} is the encoded NotificationText JSON, {1} the numeric NotificationType and {2} the
        /// company id.
        /// </summary>
        private const string notifyURL = "https://mailservices.example/notifier.php?securityToken=" + securityToken + "&info={0}&type={1}&companyID={2}";
        private const string getLogoURL = "https://mailservices.example/getlogo.php?securityToken=" + securityToken + "&cid={0}";
        /// <summary>
        /// {2} receives 1 or 0 from the renesi flag.
        /// </summary>
        private const string tempLinkURL = "https://mailservices.example/gettemplink.php?securityToken=" + securityToken + "&companyID={0}&clientID={1}&renesi={2}";
        private const string linkURL = "https://mailservices.example/getlink.php?securityToken=" + securityToken + "&companyID={0}&link={1}";

        /// <summary>
        /// ServicePointManager settings apply to the whole process, so creating any MailSender
        /// changes TLS and Expect100Continue for every HTTP request in the application. Each
        /// protocol is ORed in its own try block, so one unsupported value does not stop the others
        /// from being added.
        /// </summary>
        public MailSender()
        {
            LastError = "";
            ServicePointManager.Expect100Continue = true;
            try
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11;
            }
            catch (Exception)
            {
                LastError = "Tls1.1 not supported!\n";
            }
            try
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls;
            }
            catch (Exception)
            {
                LastError += "Tls1.0 not supported!\n";
            }
            try
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
            }
            catch (Exception)
            {
                LastError += "Tls1.2 not supported\n!";
            }
            // Reports the combined flags as an integer. If exactly Tls, Tls11 and Tls12 are set,
            // this is 192 + 768 + 3072 = 4032.
            LastError += "Current SecurityProtocol value is " + (int)ServicePointManager.SecurityProtocol;
        }

        /// <summary>
        /// Downloads a company's logo text and decodes it as UTF-8, and SendMail pastes it over the
        /// #Logo marker. Any failure returns an empty string, so the marker then just disappears
        /// from the body.
        /// </summary>
        public string GetLogo (int companyID)
        {
            try
            {
                var client = new WebClient();
                var data = client.DownloadData(string.Format(getLogoURL, companyID));
                return System.Text.Encoding.UTF8.GetString(data);
            }
            catch(Exception)
            {
                return "";
            }
        }

        public ValidationStatus CheckMailAddress(string mailAddress)
        {
            if(string.IsNullOrEmpty(mailAddress))
            {
                return ValidationStatus.NotValidFormat;
            }
            try
            {
                MailAddress a = new MailAddress(mailAddress);
                if (a.Address != mailAddress)
                {
                    return ValidationStatus.NotValidFormat;
                }
                var client = new WebClient();
                // The checker is queried before DNS, but the DNS result wins. An empty address
                // list gives ServerDoesNotExist whatever the checker replied.
                var result = client.DownloadString(mailCheckURL + "&email=" + HttpUtility.UrlEncode(mailAddress) + "&host=" + HttpUtility.UrlEncode(a.Host));
                var entry = Dns.GetHostEntry(a.Host);
                if (entry.AddressList.Count() == 0)
                {
                    return ValidationStatus.ServerDoesNotExist;
                }
                else if (result == "NotValid")
                {
                    return ValidationStatus.PartiallyValidated;
                }
                return ValidationStatus.Valid;
            }
            catch (FormatException)
            {
                return ValidationStatus.NotValidFormat;
            }
            catch (SocketException)
            {
                return ValidationStatus.ServerDoesNotExist;
            }
        }

        

        /// <summary>
        /// Filled by plain string replacement rather than string.Format, so braces in the mail text
        /// need no escaping.
        /// </summary>
        string bodyTemplate = @"
<html>
<head>
</head>
<body>
<h3>{HEADING}</h3>
<div>{MAINBODY}</div>
<div style='margin-top: 10px'><i>{SIGNATURE}</i></div>
</body>
</html>
";
        /// <summary>
        /// Newlines become &lt;br&gt; so plain text keeps its line breaks in HTML: "Hi\nBob"
        /// becomes "Hi&lt;br&gt;Bob". The "&lt;body" swap for right-to-left direction runs before
        /// the user text goes in, so "&lt;body" inside the text is left alone. Heading, MainBody
        /// and Signature must be non-null, because each one is dereferenced.
        /// </summary>
        string ParseBodyTemplate (MailData data, bool rtl)
        {
            return bodyTemplate.Replace("<body", rtl ? "<body style='direction: rtl'" : "<body")
                               .Replace("{HEADING}", data.Heading.Replace("\n", "<br>"))
                               .Replace("{MAINBODY}", data.MainBody.Replace("\n", "<br>"))
                               .Replace("{SIGNATURE}", data.Signature.Replace("\n", "<br>"));
        }

        /// <summary>
        /// Registers the recipient with the server before any mail is sent, and succeeds when the
        /// reply contains "success". On an exception the out text is the message plus the request
        /// that was tried, and SendMail passes it to its error event. LastError is not touched.
        /// </summary>
        bool UpdateBcc(string targetEmail, out string exception)
        {
            try
            {
                var client = new WebClient();
                exception = "";
                return client.DownloadString(updateBccURL + "&bcc=" + HttpUtility.UrlEncode(targetEmail)).IndexOf("success") >= 0;
            }
            catch (Exception ex)
            {
                exception = ex.Message + "; URL is: " + updateBccURL + "&bcc=" + targetEmail;
                return false;
            }
        }

        /// <summary>
        /// Overload that drops the error text.
        /// </summary>
        bool UpdateBcc (string targetEmail)
        {
            string error;
            return UpdateBcc(targetEmail, out error);
        }

        /// <summary>
        /// Tells the server which documents were mailed to targetEmail for a company. A null docs
        /// value is sent as an empty parameter. Any exception goes to LastError and returns false.
        /// </summary>
        bool TransferDocInfoToServer (string targetEmail, string docs, int companyID)
        {
            try
            {
                var client = new WebClient();
                return client.DownloadString(docInfoURL + "&targetEmail=" + HttpUtility.UrlEncode(targetEmail) + "&docs=" + (string.IsNullOrEmpty(docs) ? "" : docs) + "&companyID=" + companyID).IndexOf("success") >= 0;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Overload that marks the document as paid without deleting.
        /// </summary>
        public bool SetPaidDoc (PaidDoc doc)
        {
            return SetPaidDoc(doc, false);
        }

        /// <summary>
        /// The doc's JSON is sent as URL-encoded Base64. Request exceptions are not caught here.
        /// </summary>
        public bool SetPaidDoc(PaidDoc doc, bool delete)
        {
            var client = new WebClient();
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            // Appended after the encoded info value, so it arrives as a separate query parameter.
            string strDelFlag = delete ? "&delete=1" : "";
            return client.DownloadString(string.Format(setPaidDocURL, HttpUtility.UrlEncode(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(jss.Serialize(doc)))) + strDelFlag)).IndexOf("success") >= 0;
        }

        /// <summary>
        /// True when the reply for this email, document and company contains "success". Network
        /// errors propagate.
        /// </summary>
        public bool IsDocumentApproved (string email, string docID, int companyID)
        {
            var client = new WebClient();
            return client.DownloadString(docApprovedURL + "&email=" + HttpUtility.UrlEncode(email) + "&docID=" + docID + "&companyID=" + companyID).IndexOf("success") >= 0;
        }

        /// <summary>
        /// An empty reply means no approval date and gives null. Any other reply is parsed with
        /// Convert.ToDateTime in the current culture, so non-date text throws FormatException.
        /// </summary>
        public DateTime? GetDocumentApproveDate (string email, string docID, int companyID)
        {
            var client = new WebClient();
            string result = client.DownloadString(docApprovedDateURL + "&email=" + HttpUtility.UrlEncode(email) + "&docID=" + docID + "&companyID=" + companyID);
            if (string.IsNullOrEmpty(result))
                return null;
            return Convert.ToDateTime(result);
        }

        /// <summary>
        /// One approved document from the approvals-by-date reply: id, approval time, name and
        /// surname.
        /// </summary>
        public class Doc
        {
            public int id { get; set; }
            public DateTime approveDate { get; set; }
            public string name { get; set; }
            public string surname { get; set; }
        }

        /// <summary>
        /// Shape of that reply. JavaScriptSerializer matches these property names to the JSON keys.
        /// </summary>
        class ApprovedDocsContainer
        {
            public bool success { get; set; }
            public List<Doc> docs { get; set; }
        }

        /// <summary>
        /// Raised by TriggerMoveMailsAsync, from the worker thread on completion or from the timer
        /// thread on timeout.
        /// </summary>
        public event MoveMailsComplete OnMoveMailsComplete;

        /// <summary>
        /// startDate is sent as yyyy-MM-dd, so its time of day is ignored. A reply without
        /// "success" is stored in LastError and gives null. Otherwise the JSON is deserialized, and
        /// docs can be null when the reply has no docs key.
        /// </summary>
        public List<Doc> GetApprovedDocsAfterDate (DateTime startDate, int companyID)
        {
            var client = new WebClient();
            string result = client.DownloadString(docsByDateApprovedURL + "&date=" + startDate.ToString("yyyy-MM-dd") + "&companyID=" + companyID);
            if (result.IndexOf("success") < 0)
            {
                LastError = result;
                return null;
            }
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            var container = jss.Deserialize<ApprovedDocsContainer>(result);
            if (container == null)
            {
                LastError = "Container is null";
                return null;
            }
            return container.docs;
        }

        /// <summary>
        /// Makes no network call; it only builds HTML: linkText, a line break, then an anchor whose
        /// href and visible text are the same approval URL. The info parameter is hand-built JSON
        /// of email, docID and companyID (written as a string), Base64-encoded from UTF-8 and then
        /// URL-encoded.
        /// </summary>
        public string CreateApproveDocLink (string linkText, string email, string docID, int companyID)
        {
            var url = approveDocURL + "&info=" + HttpUtility.UrlEncode(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("{\"email\":\"" + email + "\",\"docID\":\"" + docID + "\",\"companyID\":\"" + companyID + "\"}")));
            return linkText + "<br /><a href=\"" + url + "\">" + url + "</a>";
        }

        /// <summary>
        /// Overload that links to the payment page rather than registration.
        /// </summary>
        public string CreatePaymentLink (string linkText, string companyHttpsHost, int companyID, int clientID)
        {
            return CreatePaymentLink(linkText, companyHttpsHost, companyID, clientID, false);
        }

        /// <summary>
        /// Builds a long payment URL, asks the server for a short code for it, and returns linkText
        /// plus an anchor to the company host's /payments/ path followed by that code. For company
        /// 5 and client 12 the info JSON is {"company":5,"client":12}, encoded as ASCII Base64 and
        /// then URL-encoded. Any exception, including a failed request, gives null, so callers must
        /// check for it.
        /// </summary>
        public string CreatePaymentLink(string linkText, string companyHttpsHost, int companyID, int clientID, bool forRegister)
        {
            var client = new WebClient();
            try
            {
                string url = string.Format(paymentURL, companyHttpsHost, HttpUtility.UrlEncode(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("{\"company\":" + companyID + ",\"client\":" + clientID + "}"))));
                if (forRegister)
                {
                    url = url.Replace("payment.php", "register.php");
                }

                // The whole long URL is Base64-encoded again as the link parameter. The reply is
                // used verbatim as the path after /payments/.
                url = "https://" + companyHttpsHost + "/payments/" + client.DownloadString(string.Format(linkURL, companyID, HttpUtility.UrlEncode(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(url)))));
                return linkText + "<br /><a href=\"" + url + "\">" + url + "</a>";
            }
            catch(Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// JSON of the client, UTF-8 Base64 and then URL-encoded, goes in the info parameter. A
        /// reply containing "success" means stored. Network errors propagate.
        /// </summary>
        public bool TransferClient(ClientInfo client)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            string json = jss.Serialize(client);
            var wc = new WebClient();
            var result = wc.DownloadString( string.Format(updateClientURL, HttpUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(json)))) );
            return result.IndexOf("success") >= 0;
        }

        /// <summary>
        /// Same encoding and success test as TransferClient, applied to an invoice.
        /// </summary>
        public bool TransferInvoice(InvoiceInfo invoice)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            string json = jss.Serialize(invoice);
            var wc = new WebClient();
            var result = wc.DownloadString(string.Format(updateInvoiceURL, HttpUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(json)))));
            return result.IndexOf("success") >= 0;
        }

        /// <summary>
        /// Same encoding and success test as TransferClient, applied to a bill.
        /// </summary>
        public bool TransferBill(BillInfo bill)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            string json = jss.Serialize(bill);
            var wc = new WebClient();
            var result = wc.DownloadString(string.Format(updateBillURL, HttpUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(json)))));
            return result.IndexOf("success") >= 0;
        }

        /// <summary>
        /// Asks for bills paid since fromDate (date part only) for one client and company. Only
        /// deserialization errors are caught; they set LastError and return null, while a failed
        /// request throws.
        /// </summary>
        public List<BillInfo> GetPaidBills (int companyID, int clientID, DateTime fromDate)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            var wc = new WebClient();
            var result = wc.DownloadString(getPaidBillsURL + "&fromDate=" + fromDate.ToString("yyyy-MM-dd") + "&clientID=" + clientID + "&companyID=" + companyID);
            try
            {
                return jss.Deserialize<List<BillInfo>>(result);
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Drops anything before the first '[' so the rest parses as a JSON array: "notice[{...}]"
        /// becomes "[{...}]". Input with no '[' is returned unchanged.
        /// </summary>
        string SkipToJsonArray(string input)
        {
            var index = input.IndexOf("[");
            if (index >= 0)
            {
                return input.Substring(index);
            }
            return input;
        }

        /// <summary>
        /// Same flow as GetPaidBills, and the reply is parsed without cleanup.
        /// </summary>
        public List<InvoiceInfo> GetPaidInvoices (int companyID, int clientID, DateTime fromDate)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            var wc = new WebClient();
            var result = wc.DownloadString(getPaidInvoicesURL + "&fromDate=" + fromDate.ToString("yyyy-MM-dd") + "&clientID=" + clientID + "&companyID=" + companyID);
            try
            {
                return jss.Deserialize<List<InvoiceInfo>>(result);
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// The reply is cleaned before parsing. Text before the array is skipped, and each
        /// "0000-00-00", which is not a valid date, is replaced with DateTime.MinValue in the
        /// current culture's short date form (for example "1/1/0001" under en-US).
        /// </summary>
        public List<OrderInfo> GetPaidOrders (int companyID, int clientID, DateTime fromDate)
        {
            var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
            var wc = new WebClient();
            var result = wc.DownloadString(getPaidOrdersURL + "&fromDate=" + fromDate.ToString("yyyy-MM-dd") + "&clientID=" + clientID + "&companyID=" + companyID);
            result = SkipToJsonArray(result);
            result = result.Replace("0000-00-00", DateTime.MinValue.ToString("d"));
            try
            {
                return jss.Deserialize<List<OrderInfo>>(result);
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Sends the sender's mail login, password and address plus the account login, password and
        /// admin flag as separate URL-encoded query parameters. Name, CompanyID and UserID are
        /// added only when non-empty or non-zero. IsAdmin is sent as 1 or 0. Any exception goes to
        /// LastError and returns false.
        /// </summary>
        public bool TransferParamsToServer (SenderParams senderParams)
        {
            try
            {
                var client = new WebClient();
                return client.DownloadString(updateUserURL + 
                    "&emailLogin=" + HttpUtility.UrlEncode(senderParams.LoginName) +
                    "&emailPassword=" + HttpUtility.UrlEncode(senderParams.Password) + "&email=" + HttpUtility.UrlEncode(senderParams.Email) +
                    (!string.IsNullOrEmpty(senderParams.Name) ? "&name=" + HttpUtility.UrlEncode(senderParams.Name)  : "")+
                     "&admin=" + (senderParams.IsAdmin ? 1 : 0) + "&login=" + HttpUtility.UrlEncode(senderParams.CMLogin) + "&password=" + HttpUtility.UrlEncode(senderParams.CMPassword) + 
                     (senderParams.CompanyID != 0 ? "&companyID=" + senderParams.CompanyID : "") +
                     (senderParams.UserID != 0 ? "&userID=" + senderParams.UserID : "")).IndexOf("success") >= 0;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Raised on the thread started by TriggerMailNotificationAsync.
        /// </summary>
        public event TriggerMailNotificationComplete OnTriggerMailNotificationComplete;

        /// <summary>
        /// Runs the notification request on a new foreground thread and returns at once. Exceptions
        /// are caught into Error, so the completion event fires whether the request succeeds or
        /// fails.
        /// </summary>
        public void TriggerMailNotificationAsync (int companyID, NotificationType type, NotificationText text)
        {
            var nThread = new Thread((o) =>
            {
                var wClient = new WebClient();
                var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
                bool success = false;
                string error = null;
                try
                {
                    success = wClient.DownloadString(string.Format(notifyURL, 
                        HttpUtility.UrlEncode(Convert.ToBase64String(Encoding.UTF8.GetBytes(jss.Serialize(text)))), 
                        (int)type, companyID)).IndexOf("success") >= 0;
                }
                catch (Exception ex)
                {
                    error = ex.Message;
                }
                if (OnTriggerMailNotificationComplete != null)
                {
                    OnTriggerMailNotificationComplete(this, new MailNotificationEventArgs() { Result = success, Type = type, Error = error});
                }
            });
            nThread.Start();
        }

        /// <summary>
        /// The move-mails endpoint's JSON reply. It is also built locally to carry an exception
        /// message or a timeout text in stats.
        /// </summary>
        public class Stats
        {
            public bool success { get; set; }
            public string stats { get; set; }
            public List<string> errors { get; set; }
        }

        /// <summary>
        /// Overload with no email filter, so the server handles the whole company.
        /// </summary>
        public bool TriggerMoveMails(int companyID, out Stats stats)
        {
            return TriggerMoveMails(companyID, null, out stats);
        }

        /// <summary>
        /// Runs the server's mail-move job synchronously, optionally for one address, and returns
        /// the reply's success flag. A reply that deserializes to null gives false. On an exception
        /// stats is still set, with the message in stats.stats.
        /// </summary>
        public bool TriggerMoveMails(int companyID, string email, out Stats stats)
        {
            try
            {
                var client = new WebClient();
                var result = client.DownloadString(moveMailsURL + "&companyID=" + companyID + 
                    (!string.IsNullOrEmpty(email) ? "&email=" + HttpUtility.UrlEncode(email) : ""));
                var jss = new System.Web.Script.Serialization.JavaScriptSerializer();
                stats = jss.Deserialize<Stats>(result);
                if (stats != null)
                    return stats.success;
                return false;
            }
            catch (Exception ex)
            {
                stats = new Stats() { success = false, stats = ex.Message };
                return false;
            }
        }

        /// <summary>
        /// Overload for the whole company with no time limit.
        /// </summary>
        public void TriggerMoveMailsAsync (int companyID)
        {
            TriggerMoveMailsAsync(companyID, null);
        }

        /// <summary>
        /// -1 means no time limit, because the timer is created only for positive limits.
        /// </summary>
        public void TriggerMoveMailsAsync(int companyID, string email)
        {
            TriggerMoveMailsAsync(companyID, email, -1);
        }

        /// <summary>
        /// Runs TriggerMoveMails on a new thread and reports through OnMoveMailsComplete. With a
        /// positive limit, a one-shot timer fires after that many milliseconds; if the worker is
        /// still alive, it aborts the worker and raises the event with a timeout Stats. For
        /// example, a limit of 30000 gives "Timeout of 30000ms reached! ...". If the worker has
        /// already finished, the timer does nothing.
        /// </summary>
        public void TriggerMoveMailsAsync(int companyID, string email, long timeLimitMilliseconds)
        {
            Timer tOut = null;
            var moveMailsThread = new Thread((o) =>
            {
                Stats stats;
                TriggerMoveMails(companyID, email, out stats);
                if (OnMoveMailsComplete != null)
                {
                    OnMoveMailsComplete(this, new MoveMailsEventArgs() { Result = stats != null ? stats.success : false, Stats = stats });
                }
                // the running thread holds the time-limit timer, so it is not collected before it fires
                GC.KeepAlive(tOut);
            });
            moveMailsThread.Start();
            if (timeLimitMilliseconds > 0)
            {
                // Built with no due time, so it stays idle until Change below arms it. The
                // worker's closure reads tOut by reference and so sees this assignment.
                tOut = new Timer((state) =>
                {
                    if(moveMailsThread.IsAlive)
                    {
                        moveMailsThread.Abort();
                        if (OnMoveMailsComplete != null)
                        {
                            OnMoveMailsComplete(this, new MoveMailsEventArgs() { Result = false, Stats = new Stats() { stats = "Timeout of " + timeLimitMilliseconds + "ms reached! CompanyID= " + companyID + ", Email=" + (!string.IsNullOrEmpty(email) ? email : "null"), success = false } });
                        }
                    }
                });
                // Fires once after the limit, and Timeout.Infinite as the period stops it
                // repeating.
                tOut.Change(timeLimitMilliseconds, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Defaults: no settings upload and a right-to-left body.
        /// </summary>
        public string SendMail(SenderParams senderParams, MailData mailData)
        {
            return SendMail(senderParams, mailData, false);
        }

        /// <summary>
        /// Defaults rtl to true.
        /// </summary>
        public string SendMail(SenderParams senderParams, MailData mailData, bool transferParamsToServer)
        {
            return SendMail(senderParams, mailData, transferParamsToServer, true);
        }

        /// <summary>
        /// Returns the current time's ticks as an id that OnSendingComplete reports as MailID. An
        /// empty string means recipient registration failed, and the event has then already fired
        /// with Result false. SendAsync returns before delivery. Exceptions while building the
        /// message, such as a malformed address or a missing attachment file, are thrown to the
        /// caller.
        /// </summary>
        public string SendMail(SenderParams senderParams, MailData mailData, bool transferParamsToServer, bool rtl)
        {
            var id = DateTime.Now.Ticks.ToString();
            string errors;
            if(!UpdateBcc(mailData.To, out errors))
            {
                if (OnSendingComplete != null)
                {
                    OnSendingComplete(this, new SendingEventArgs { Error = "Recipient email transfer error! " + errors, MailID = "", Result = false });
                }
                return "";
            }
            var msg = new MailMessage();
            msg.SubjectEncoding = Encoding.UTF8;
            msg.From = new MailAddress(senderParams.Email, senderParams.Name);
            msg.IsBodyHtml = true;
            msg.To.Add(new MailAddress(mailData.To));
            // The sender receives a blind copy of every message.
            msg.Bcc.Add(msg.From);
            msg.BodyEncoding = Encoding.UTF8;
            msg.Body = ParseBodyTemplate(mailData, rtl);
            // #Logo anywhere in the heading, body or signature is replaced by the company logo,
            // which is fetched only when the marker is present.
            if (msg.Body.IndexOf("#Logo") >= 0)
            {
                msg.Body = msg.Body.Replace("#Logo", GetLogo(senderParams.CompanyID));
            }

            msg.Subject = mailData.Subject;
            // The account login goes in a custom header as Base64 of its UTF-8 bytes.
            var bytesText = Encoding.UTF8.GetBytes(senderParams.CMLogin);
            msg.Headers.Add("X-BRIVABEX-From", Convert.ToBase64String(bytesText));
            if (mailData.AttachFiles != null)
            {
                mailData.AttachFiles.ForEach(fileName =>
                {
                    msg.Attachments.Add(new Attachment(fileName));
                });
            }
            // Server, port, SSL and credentials all come from senderParams, with the mail login
            // used as the SMTP user.
            var client = new SmtpClient(senderParams.ServerName, senderParams.Port);
            client.Credentials = new NetworkCredential(senderParams.LoginName, senderParams.Password);
            client.DeliveryMethod = SmtpDeliveryMethod.Network;
            client.EnableSsl = senderParams.UseSSL;
            // Steps run in order and stop at the first failure: send error, then the settings
            // upload (only when requested), then the document info upload. t.UserState is the id
            // passed to SendAsync, so MailID matches the return value. Result is true only when no
            // step failed and the send was not cancelled.
            client.SendCompleted += (o, t) => {
                Exception ex = t.Error;
                if(ex == null && transferParamsToServer)
                {
                    if (!TransferParamsToServer(senderParams))
                    {
                        ex = new Exception("Mail seems to be sent successfully, but server side user data has not been updated!");
                    }
                }
                if( ex == null && !TransferDocInfoToServer(mailData.To, mailData.Documents, senderParams.CompanyID))
                {
                    ex = new Exception("Mail seems to be sent but docinfo has not been transferred!");
                }
                if (OnSendingComplete != null)
                {
                    OnSendingComplete(this, new SendingEventArgs { Error = ex != null ? ex.Message : "", MailID = t.UserState.ToString(), Result = ex == null && !t.Cancelled });
                }
            };
            client.SendAsync(msg, id);
            return id;
        }

        /// <summary>
        /// Returns the server's reply as the client's temporary link, or null on any exception.
        /// renesi is sent as 1 or 0.
        /// </summary>
        public string GetTempLink (int companyID, int clientID, bool renesi)
        {
            try
            {
                var client = new WebClient();
                return client.DownloadString(string.Format(tempLinkURL, companyID, clientID, renesi ? 1 : 0));
            }
            catch (Exception)
            {

            }
            return null;
        }
    }
}
