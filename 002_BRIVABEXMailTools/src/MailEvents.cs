/*
 * Notification channels, plus the argument classes and delegates for the completion events:
 * sending reports a success flag, mail id and error text, and moving mails reports a flag and the
 * Stats.
 */
namespace BRIVABEX.MailTools
{
    public enum NotificationType
    {
        Mail,
        Sms
    }

    public class SendingEventArgs : System.EventArgs
    {
        public bool Result { get; set; }
        public string MailID { get; set; }
        public string Error { get; set; }
    }

    public class MoveMailsEventArgs : System.EventArgs
    {
        public bool Result { get; set; }
        public MailSender.Stats Stats { get; set; }
    }

    public delegate void SendingComplete(object sender, SendingEventArgs e);
    public delegate void MoveMailsComplete(object sender, MoveMailsEventArgs e);
    public delegate void TriggerMailNotificationComplete(object sender, MailNotificationEventArgs e);
}
