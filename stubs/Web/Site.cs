// Stand-in for the site's services at https://<PathServer>.copier.example/telravex/<Class>/<Method> and the site's small pages.
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace WebStandIn;

public static partial class Site
{
    public const string Salt = "<WEB_SERVICE_SALT>", CopierCode = "<COPIER_SERVICE_CODE>";

    // The web database of a host: <PathServer>.copier.example serves the database of that name; copier.example the central one.
    public static string Database(string host) => host == "copier.example" || host.StartsWith("www.") ? "copier_cm" : host[..host.IndexOf('.')] switch
    {
        "test2" => "copier_new", "shop1" => "sylerio_cm", "shop2" => "renvato", "shop3" => "laserprint", "shop4" => "jalnorio2000_cm", "shop5" => "cyrovik_cm", "shop6" => "c-copy_new", var n => n
    };

    public static string Md5(string s) => Convert.ToHexString(MD5.HashData(Encoding.ASCII.GetBytes(s))).ToLowerInvariant();

    public static async Task Handle(HttpContext ctx, string host, string path)
    {
        string db = Database(host);
        if (path.StartsWith("/d/last_DIS_2019_exe.php")) { LastDis(ctx); return; }
        if (path == "/BlankGenerator.php") { await ctx.Response.WriteAsync(BlankGenerator(db, int.Parse(ctx.Request.Query["id"]))); return; }
        var parts = path.Trim('/').Split('/');
        if (parts.Length != 3 || parts[0] != "telravex") { ctx.Response.StatusCode = 404; return; }
        var body = await new StreamReader(ctx.Request.Body).ReadToEndAsync();
        var req = JsonDocument.Parse(body).RootElement;
        var code = req.TryGetProperty("code", out var c) ? c.GetString() : "";
        if (code != (host == "copier.example" ? CopierCode : Md5(db + Salt))) { ctx.Response.StatusCode = 403; await ctx.Response.WriteAsync("Wrong code"); return; }
        var reply = Service(db, parts[1] + "/" + parts[2], req);
        if (reply == null) { ctx.Response.StatusCode = 404; await ctx.Response.WriteAsync("Unknown method " + parts[1] + "/" + parts[2]); return; }
        ctx.Response.ContentType = "application/json";
        await ctx.Response.WriteAsync(reply);
    }

    // The newest DIS2019_<version>.exe in the store's d/ folder.
    static void LastDis(HttpContext ctx)
    {
        var dir = Store.Local("d");
        var last = Directory.Exists(dir) ? Directory.GetFiles(dir, "DIS2019_*.exe").Select(Path.GetFileName).OrderBy(n => n).LastOrDefault() : null;
        if (last == null) { ctx.Response.StatusCode = 404; return; }
        ctx.Response.Redirect("https://software.example/d/" + last);
    }

    static string Str(JsonElement r, string name) => r.TryGetProperty(name, out var v) ? (v.ValueKind == JsonValueKind.String ? v.GetString() : v.ValueKind == JsonValueKind.Null ? null : v.GetRawText()) : null;
    static long Num(JsonElement r, string name) => long.TryParse(Str(r, name), out var n) ? n : 0;
}
