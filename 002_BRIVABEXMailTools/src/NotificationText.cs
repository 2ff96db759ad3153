/*
 * Header and footer text that TriggerMailNotificationAsync serializes to JSON.
 */
namespace BRIVABEX.MailTools
{
    public class NotificationText
    {
        public string header { get; set; }   
        public string footer { get; set; }
    }
}
