/*
 * Sends one mail whose body is an approval link and which carries a file attachment, then checks
 * whether document 1001 is approved and lists the company's documents approved in the last 30
 * days. The handler sets a ManualResetEvent, and WaitOne gives up after 30 seconds, so the checks
 * run even if no completion event arrives.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using BRIVABEX.MailTools;

// Sends a mail with an attachment and an approval link, then reads the approvals of the company.
//   mono Example.exe <smtp host> <smtp port> <to> <attachment> <company id>
class Program
{
    static void Main(string[] args)
    {
        var mail = new MailSender();
        int company = int.Parse(args[4]);
        var sender = new SenderParams { ServerName = args[0], Port = int.Parse(args[1]), Email = "office@copier.example", Name = "Office", LoginName = "office", Password = "", CMLogin = "clerk", CompanyID = company };
        var data = new MailData
        {
            To = args[2], Subject = "Your document", Heading = "Hello", Signature = "Office", Documents = "1001",
            MainBody = mail.CreateApproveDocLink("Please approve document 1001:", args[2], "1001", company),
            AttachFiles = new List<string> { args[3] }
        };
        var done = new ManualResetEvent(false);
        mail.OnSendingComplete += (s, e) => { Console.WriteLine("Sent: " + e.Result + " " + e.Error); done.Set(); };
        mail.SendMail(sender, data);
        done.WaitOne(30000);
        Console.WriteLine("Document 1001 approved: " + mail.IsDocumentApproved(args[2], "1001", company));
        // The ?? gives an empty list when GetApprovedDocsAfterDate returns null, so the loop still
        // runs.
        foreach (var d in mail.GetApprovedDocsAfterDate(DateTime.Today.AddDays(-30), company) ?? new List<MailSender.Doc>())
            Console.WriteLine("Approved: " + d.id + " " + d.approveDate + " " + d.name + " " + d.surname);
    }
}
