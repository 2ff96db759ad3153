/*
 * Order record with exactly the members of InternetOrderInfo.
 */
namespace BRIVABEX.MailTools
{
    public class OrderInfo : InternetOrderInfo
    {
    }
}
