// Stand-in for the file service fileservice.php (the wire format BRIVABEX.FtpWebProxy speaks) and the download host software.example/d/...
using System.Text;
using System.Text.RegularExpressions;

namespace WebStandIn;

public static class Files
{
    public static async Task Handle(HttpContext ctx, string path)
    {
        if (path.StartsWith("/d/")) { await Send(ctx, Store.Local(path)); return; }
        if (path != "/fileservice.php") { ctx.Response.StatusCode = 404; return; }
        var payload = Encoding.UTF8.GetString(Convert.FromBase64String(ctx.Request.Query["data"].ToString())).Split('|');
        string op = payload[1], remote = payload.Length > 2 ? payload[2] : "";
        var local = Store.Local(remote);
        switch (op)
        {
            case "list":
                {
                    var mask = payload.Length > 3 && payload[3] != "" ? payload[3] : "*";
                    var names = Directory.Exists(local) ? Directory.GetFiles(local).Select(Path.GetFileName).Where(n => Like(n, mask)).OrderBy(n => n) : Enumerable.Empty<string>();
                    await ctx.Response.WriteAsync(string.Join("\n", names)); return;
                }
            case "filesize":
                if (!File.Exists(local)) { ctx.Response.StatusCode = 500; await ctx.Response.WriteAsync("Error: file not found " + remote); return; }
                await ctx.Response.WriteAsync(new FileInfo(local).Length.ToString()); return;
            case "download":
                if (!File.Exists(local)) { ctx.Response.StatusCode = 500; await ctx.Response.WriteAsync("Error: file not found " + remote); return; }
                await Send(ctx, local); return;
            case "delete":
                {
                    bool ok = File.Exists(local); if (ok) File.Delete(local);
                    await ctx.Response.WriteAsync(ok ? "True" : "False"); return;
                }
            case "create":
                Directory.CreateDirectory(local); return;
            case "upload":
                {
                    bool overwrite = payload.Length <= 3 || payload[3] != "False";
                    if (File.Exists(local) && !overwrite) { await ctx.Response.WriteAsync("Error: file exists " + remote); return; }
                    var body = new MemoryStream(); await ctx.Request.Body.CopyToAsync(body);
                    var data = Multipart(body.ToArray(), ctx.Request.ContentType);
                    Directory.CreateDirectory(Path.GetDirectoryName(local));
                    await File.WriteAllBytesAsync(local, data);
                    await ctx.Response.WriteAsync("OK"); return;
                }
        }
        ctx.Response.StatusCode = 400; await ctx.Response.WriteAsync("Error: unknown operation " + op);
    }

    static async Task Send(HttpContext ctx, string local)
    {
        if (!File.Exists(local)) { ctx.Response.StatusCode = 404; return; }
        ctx.Response.ContentType = "application/octet-stream";
        ctx.Response.ContentLength = new FileInfo(local).Length;
        await ctx.Response.SendFileAsync(local);
    }

    // The file part of a multipart body; the closing boundary may be missing.
    static byte[] Multipart(byte[] body, string contentType)
    {
        var boundary = Encoding.ASCII.GetBytes("--" + Regex.Match(contentType ?? "", "boundary=(.+)").Groups[1].Value.Trim('"'));
        int start = IndexOf(body, boundary, 0); if (start < 0) return body;
        int headEnd = IndexOf(body, Encoding.ASCII.GetBytes("\r\n\r\n"), start) + 4;
        int end = IndexOf(body, boundary, headEnd); if (end < 0) end = body.Length;
        if (end >= 2 && body[end - 2] == '\r' && body[end - 1] == '\n') end -= 2;
        return body[headEnd..end];
    }

    static int IndexOf(byte[] h, byte[] n, int from)
    {
        for (int i = from; i <= h.Length - n.Length; i++) { int j = 0; while (j < n.Length && h[i + j] == n[j]) j++; if (j == n.Length) return i; }
        return -1;
    }

    public static bool Like(string name, string mask) =>
        mask is "*" or "*.*" || Regex.IsMatch(name, "^" + Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
}
