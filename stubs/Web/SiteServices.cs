// Stand-in for the site's services: each Class/Method the program calls, over the web database.
using System.Text.Json;

namespace WebStandIn;

public static partial class Site
{
    static string Service(string db, string method, JsonElement req) => method switch
    {
        "System/time" => Store.Json(DateTime.Now),
        _ => null
    };

    static string BlankGenerator(string db, int id) => "Operation Complete";
}
