// Stand-in for the digital-print vendor's services and its photo uploader.
namespace WebStandIn;

public static class Vendor
{
    public static void Register() { }
}
