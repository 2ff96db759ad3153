// Stand-in for the mail service https://mailservices.example/*.php that BRIVABEX.MailTools calls.
namespace WebStandIn;

public static class Mail
{
    public static void Register() { }
}
