/*
 * Integration tests of MailSender against a mail service, an SMTP server writing into the maildir
 * .servers/mail, and the mailservice MariaDB database, which Sql queries directly. Each test
 * instance picks a random company id, so rows written by different tests and runs rarely collide.
 * Completion events are awaited through ManualResetEvent with a 30-second limit, while effects on
 * the database are read back afterwards or polled.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using BRIVABEX.MailTools;
using Xunit;

// Against the mail service stand-in and the SMTP server of scripts/servers.sh (maildir .servers/mail).
public class MailSenderTests
{
    /// <summary>
    /// Five levels up from the test binaries' folder, where the server scripts keep the MariaDB
    /// socket and the maildir.
    /// </summary>
    static readonly string Servers = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../.servers"));
    readonly MailSender mail = new MailSender();
    /// <summary>
    /// Random.Next excludes its upper bound, so ids run from 100000 to 999998.
    /// </summary>
    readonly int company = new Random().Next(100000, 999999);

    /// <summary>
    /// Runs the query with the mariadb client as root over the socket; -N drops the header line, so
    /// the output is just the values, trimmed, and "" when no row matches. The query sits inside
    /// double quotes, so its strings must use single quotes.
    /// </summary>
    static string Sql(string query)
    {
        var p = Process.Start(new ProcessStartInfo("mariadb", $"--socket={Servers}/mysqld.sock -uroot -N mailservice -e \"{query}\"") { RedirectStandardOutput = true, UseShellExecute = false });
        var r = p.StandardOutput.ReadToEnd(); p.WaitForExit();
        return r.Trim();
    }

    /// <summary>
    /// Port 2525 is the local SMTP server's port.
    /// </summary>
    static SenderParams Sender(int company) => new SenderParams { ServerName = "127.0.0.1", Port = 2525, Email = "office@copier.example", Name = "Office", LoginName = "office", Password = "pw", CMLogin = "clerk1", CMPassword = "cm", CompanyID = company };

    /// <summary>
    /// Documents "inv-7" is what the docinfo assertions look for.
    /// </summary>
    static MailData Data(string to, string subject) => new MailData { To = to, Subject = subject, Heading = "Hello", MainBody = "Your order\nis ready", Signature = "Office", Documents = "inv-7" };

    [Fact]
    public void SendMailReachesTheSmtpServerAndTheStore()
    {
        var attach = Path.GetTempFileName(); File.WriteAllText(attach, "attached text");
        var subject = "Order " + Guid.NewGuid().ToString("N");
        var data = Data("client@copier.example", subject); data.AttachFiles = new List<string> { attach };
        SendingEventArgs done = null; var ev = new ManualResetEvent(false);
        mail.OnSendingComplete += (s, e) => { done = e; ev.Set(); };
        var id = mail.SendMail(Sender(company), data, true);
        Assert.True(ev.WaitOne(30000));
        Assert.True(done.Result, done.Error);
        // The id that SendMail returns must be the one the completion event reports.
        Assert.Equal(id, done.MailID);
        // The subject holds a new Guid, so exactly one maildir file may contain it; Single throws
        // on none or several.
        var message = Directory.GetFiles(Servers + "/mail/new").Select(File.ReadAllText).Single(m => m.Contains(subject));
        // CMLogin travels as Base64 of its UTF-8 bytes in the X-BRIVABEX-From header.
        Assert.Contains("X-BRIVABEX-From: " + Convert.ToBase64String(Encoding.UTF8.GetBytes("clerk1")), message);
        // The sender's own address has to appear among the X-RcptTo recipients.
        Assert.Matches("X-RcptTo: .*office@copier.example", message);
        // The attachment text shows up Base64-encoded in the message body.
        Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("attached text")), message);
        Assert.NotEqual("", Sql("SELECT email FROM bcc WHERE email = 'client@copier.example'"));
        Assert.Equal("inv-7", Sql($"SELECT docs FROM docinfo WHERE companyID = {company}"));
        Assert.Equal("office", Sql($"SELECT emailLogin FROM users WHERE companyID = {company}"));
        // with nobody listening the sender's parameters and the document info still reach the service
        new MailSender().SendMail(Sender(company + 1), Data("client@copier.example", subject + " quiet"), true);
        // Polls for up to 300 × 100 ms = 30 s, because the row is written asynchronously and Sql
        // returns "" until it exists.
        for (int i = 0; i < 300 && Sql($"SELECT docs FROM docinfo WHERE companyID = {company + 1}") == ""; i++) Thread.Sleep(100);
        Assert.Equal("inv-7", Sql($"SELECT docs FROM docinfo WHERE companyID = {company + 1}"));
        Assert.Equal("office", Sql($"SELECT emailLogin FROM users WHERE companyID = {company + 1}"));
    }

    [Fact]
    public void SendMailReportsAFailedBccUpdate()
    {
        SendingEventArgs done = null;
        mail.OnSendingComplete += (s, e) => done = e;
        // An empty recipient makes SendMail return "", and the event must already have fired when
        // it returns, since done is read right away without waiting.
        Assert.Equal("", mail.SendMail(Sender(company), Data("", "none")));
        Assert.False(done.Result);
        Assert.StartsWith("Recipient email transfer error!", done.Error);
    }

    [Fact]
    public void CheckMailAddress()
    {
        // Both an exact listed address and a "+old" variant must come back PartiallyValidated.
        Sql("INSERT INTO notvalid (address) VALUES ('gone@copier.example'), ('gone+old@copier.example')");
        Assert.Equal(MailSender.ValidationStatus.Valid, mail.CheckMailAddress("client@copier.example"));
        Assert.Equal(MailSender.ValidationStatus.PartiallyValidated, mail.CheckMailAddress("gone@copier.example"));
        Assert.Equal(MailSender.ValidationStatus.PartiallyValidated, mail.CheckMailAddress("gone+old@copier.example"));
        Assert.Equal(MailSender.ValidationStatus.NotValidFormat, mail.CheckMailAddress("no at sign"));
    }

    [Fact]
    public void GetLogo()
    {
        // GetLogo must return the stored text unchanged.
        Sql($"INSERT INTO logos (companyID, logo) VALUES ({company}, 'iVBORw0KGgo=')");
        Assert.Equal("iVBORw0KGgo=", mail.GetLogo(company));
    }

    [Fact]
    public void ApprovalLinkApprovesTheDocument()
    {
        Assert.False(mail.IsDocumentApproved("boss@copier.example", "42", company));
        var link = mail.CreateApproveDocLink("Approve:", "boss@copier.example", "42", company);
        // Takes the URL from the first href in the returned HTML; a plain GET to it records the
        // approval.
        var url = Regex.Match(link, "href=\"([^\"]+)\"").Groups[1].Value;
        new WebClient().DownloadString(url);
        Assert.True(mail.IsDocumentApproved("boss@copier.example", "42", company));
        // The recorded approval date must be today.
        Assert.Equal(DateTime.Today, mail.GetDocumentApproveDate("boss@copier.example", "42", company).Value.Date);
        Assert.Contains(mail.GetApprovedDocsAfterDate(DateTime.Today, company), d => d.id == 42);
        // an address in Hebrew letters
        new WebClient().DownloadString(Regex.Match(mail.CreateApproveDocLink("Approve:", "דנה@copier.example", "43", company), "href=\"([^\"]+)\"").Groups[1].Value);
        Assert.True(mail.IsDocumentApproved("דנה@copier.example", "43", company));
    }

    [Fact]
    public void PaymentAndTemporaryLinks()
    {
        var link = mail.CreatePaymentLink("Pay:", "copier.example", company, 7);
        Assert.Matches("https://copier.example/payments/\\S+", link);
        // The same arguments must give the identical link, so the link is deterministic.
        Assert.Equal(link, mail.CreatePaymentLink("Pay:", "copier.example", company, 7));
        Assert.StartsWith("https://", mail.GetTempLink(company, 7, false));
    }

    [Fact]
    public void TransferredDocumentsComeBackWhenPaid()
    {
        Assert.True(mail.TransferClient(new ClientInfo { id = 7, companyID = company, clientName = "Dana Levi", clientEmail = "dana@copier.example", clientNum = 70 }));
        Assert.True(mail.TransferBill(new BillInfo { id = 11, clientID = 7, companyID = company, toPay = 100, totalToPay = 117, billDate = DateTime.Today, dueDate = DateTime.Today.AddDays(30), projectName = "P" }));
        Assert.True(mail.TransferInvoice(new InvoiceInfo { id = 12, clientID = 7, companyID = company, toPay = 50, totalToPay = 58.5f, invoiceDate = DateTime.Today, dueDate = DateTime.Today, projectName = "P" }));
        // The order row is written straight into the database, since no order transfer is called
        // here.
        Sql($"INSERT INTO orders (id, clientID, companyID, orderID, toPay, totalToPay, billDate, projectName, dueDate) VALUES (13, 7, {company}, 13, 10, 11.7, CURDATE(), 'P', CURDATE())");
        // Nothing is paid yet, so the list must be empty.
        Assert.Empty(mail.GetPaidBills(company, 7, DateTime.Today));
        Assert.True(mail.SetPaidDoc(new PaidDoc { id = 11, docType = "bill", clientID = 7, companyID = company, paidDate = DateTime.Now }));
        Assert.True(mail.SetPaidDoc(new PaidDoc { id = 12, docType = "invoice", clientID = 7, companyID = company, paidDate = DateTime.Now }));
        Assert.True(mail.SetPaidDoc(new PaidDoc { id = 13, docType = "order", clientID = 7, companyID = company, paidDate = DateTime.Now }));
        // The bill comes back with the totalToPay it was sent with, 117.
        Assert.Equal(117, mail.GetPaidBills(company, 7, DateTime.Today).Single().totalToPay);
        Assert.Equal(12, mail.GetPaidInvoices(company, 7, DateTime.Today).Single().id);
        Assert.Equal(13, mail.GetPaidOrders(company, 7, DateTime.Today).Single().orderID);
        // With true the paid mark is removed; a second removal finds nothing and must return
        // false.
        Assert.True(mail.SetPaidDoc(new PaidDoc { id = 11, docType = "bill", clientID = 7, companyID = company }, true));
        Assert.Empty(mail.GetPaidBills(company, 7, DateTime.Today));
        Assert.False(mail.SetPaidDoc(new PaidDoc { id = 11, docType = "bill", clientID = 7, companyID = company }, true));
    }

    [Fact]
    public void NotificationRaisesItsEvent()
    {
        MailNotificationEventArgs done = null; var ev = new ManualResetEvent(false);
        mail.OnTriggerMailNotificationComplete += (s, e) => { done = e; ev.Set(); };
        mail.TriggerMailNotificationAsync(company, NotificationType.Sms, new NotificationText { header = "H", footer = "F" });
        Assert.True(ev.WaitOne(30000));
        Assert.True(done.Result, done.Error);
        Assert.Equal(NotificationType.Sms, done.Type);
        // Exactly one notifications row is expected for this company.
        Assert.Equal("1", Sql($"SELECT COUNT(*) FROM notifications WHERE companyID = {company}"));
    }

    [Fact]
    public void MoveMails()
    {
        // '&' and '+' in the password check that the parameters are encoded on the way; the stored
        // value must match exactly.
        var sender = Sender(company); sender.Password = "p&w+1";
        Assert.True(mail.TransferParamsToServer(sender));
        Assert.Equal("p&w+1", Sql($"SELECT emailPassword FROM users WHERE companyID = {company}"));
        // stats.stats is used as the assertion's failure message.
        Assert.True(mail.TriggerMoveMails(company, out var stats), stats.stats);
        // A company with no data and an unknown address must give false.
        Assert.False(mail.TriggerMoveMails(company + 1, "nobody@copier.example", out stats));
        MoveMailsEventArgs done = null; var ev = new ManualResetEvent(false);
        mail.OnMoveMailsComplete += (s, e) => { done = e; ev.Set(); };
        // The result arrives only through OnMoveMailsComplete, awaited for up to 30 s.
        mail.TriggerMoveMailsAsync(company, null, 20000);
        Assert.True(ev.WaitOne(30000));
        Assert.True(done.Result);
    }
}
