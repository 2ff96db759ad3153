// Stand-in for the mail service https://mailservices.example/*.php that BRIVABEX.MailTools calls, over the database mailservice (mail.sql).
// Query values are read as a form parser reads them: '+' is a space, %XX a byte.
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace WebStandIn;

public static class Mail
{
    const string Db = "mailservice", Token = "YOUR_SECURITY_TOKEN", Token2 = "YOUR_SECURITY_TOKEN_2";

    public static void Register() => Handlers.Routes["mailservices.example"] = async (ctx, path) =>
    {
        var q = Args(ctx.Request.QueryString.Value);
        var name = Regex.Match(path, @"^/(\w+)\.php$").Groups[1].Value;
        if (q.GetValueOrDefault("securityToken") != (name == "approvedoc" ? Token2 : Token)) { ctx.Response.StatusCode = 403; await ctx.Response.WriteAsync("Wrong securityToken"); return; }
        var reply = name == "approvedoc" ? Approve(q) : Reply(name, q);
        if (reply == null) { ctx.Response.StatusCode = 404; return; }
        ctx.Response.ContentType = (name == "approvedoc" ? "text/html" : reply.StartsWith('{') || reply.StartsWith('[') ? "application/json" : "text/plain") + "; charset=utf-8";
        await ctx.Response.WriteAsync(reply);
    };

    static string Reply(string name, Dictionary<string, string> q)
    {
        string A(string k) => q.GetValueOrDefault(k);
        int I(string k) => int.TryParse(A(k), out var n) ? n : 0;
        string Ok(int rows, string what) => rows > 0 ? "success" : "Error: " + what;
        switch (name)
        {
            case "mailchecker":
                return Convert.ToInt64(Store.Scalar(Db, "SELECT COUNT(*) FROM notvalid WHERE address IN (@p0, @p1)", A("email"), A("host"))) > 0 ? "NotValid" : "Valid";
            case "getlogo":
                return (string)Store.Scalar(Db, "SELECT logo FROM logos WHERE companyID = @p0", I("cid")) ?? "";
            case "updateuser":
                return Ok(Store.Exec(Db, @"INSERT INTO users (companyID, login, password, userID, emailLogin, emailPassword, email, name, admin, updated)
                    VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, NOW()) ON DUPLICATE KEY UPDATE password = @p2, userID = COALESCE(@p3, userID),
                    emailLogin = @p4, emailPassword = @p5, email = @p6, name = COALESCE(@p7, name), admin = @p8, updated = NOW()",
                    I("companyID"), A("login") ?? "", A("password"), A("userID") == null ? null : I("userID"), A("emailLogin"), A("emailPassword"), A("email"), A("name"), I("admin")), "user not stored");
            case "updatebcc":
                return string.IsNullOrEmpty(A("bcc")) ? "Error: no bcc" :
                    Ok(Store.Exec(Db, "INSERT INTO bcc (email, sent, updated) VALUES (@p0, 1, NOW()) ON DUPLICATE KEY UPDATE sent = sent + 1, updated = NOW()", A("bcc")), "bcc not stored");
            case "adddocinfo":
                return Ok(Store.Exec(Db, "INSERT INTO docinfo (targetEmail, docs, companyID, sent) VALUES (@p0, @p1, @p2, NOW())", A("targetEmail") ?? "", A("docs"), I("companyID")), "docinfo not stored");
            case "setpaiddoc":
                {
                    var d = Info(A("info"));
                    object[] key = [Num(d, "companyID"), Str(d, "docType") ?? "", Num(d, "id")];
                    return A("delete") == "1"
                        ? Ok(Store.Exec(Db, "DELETE FROM paiddocs WHERE companyID = @p0 AND docType = @p1 AND id = @p2", key), "no such paid document")
                        : Ok(Store.Exec(Db, @"INSERT INTO paiddocs (companyID, docType, id, clientID, paidDate) VALUES (@p0, @p1, @p2, @p3, @p4)
                            ON DUPLICATE KEY UPDATE clientID = @p3, paidDate = @p4", [.. key, Num(d, "clientID"), Date(Str(d, "paidDate"))]), "paid document not stored");
                }
            case "docapproved":
                return ApproveDate(A("email"), A("docID"), I("companyID")) != null ? "success" : "Not approved";
            case "docapproveddate":
                return ApproveDate(A("email"), A("docID"), I("companyID"))?.ToString("yyyy-MM-dd HH:mm:ss") ?? "";
            case "docsbydateapproved":
                {
                    var docs = Store.Query(Db, "SELECT CAST(docID AS SIGNED) AS id, approveDate, name, surname FROM approvals WHERE companyID = @p0 AND approveDate >= @p1 ORDER BY approveDate, docID",
                        I("companyID"), Day(A("date")));
                    return Store.Json(new { success = true, docs });
                }
            case "updateclient": return Upsert("clients", A("info"), "id", "companyID", "clientName", "clientEmail", "adminID", "clientNum");
            case "updateinvoice": return Upsert("invoices", A("info"), "id", "clientID", "companyID", "orderID", "toPay", "totalToPay", "invoiceDate", "projectName", "receiptID", "dueDate");
            case "updatebill": return Upsert("bills", A("info"), "id", "clientID", "companyID", "orderID", "identityNumber", "toPay", "totalToPay", "billDate", "projectName", "invoiceID", "dueDate");
            case "getpaidbills": return Paid("bills", "bill", q);
            case "getpaidinvoices": return Paid("invoices", "invoice", q);
            case "getpaidorders": return Paid("orders", "order", q);
            case "notifier":
                {
                    var t = Info(A("info"));
                    return Ok(Store.Exec(Db, "INSERT INTO notifications (companyID, type, header, footer, created) VALUES (@p0, @p1, @p2, @p3, NOW())",
                        I("companyID"), I("type"), Str(t, "header"), Str(t, "footer")), "notification not stored");
                }
            case "movemails":
                {
                    int company = I("companyID");
                    var email = string.IsNullOrEmpty(A("email")) ? null : A("email");
                    int boxes = Convert.ToInt32(Store.Scalar(Db, "SELECT COUNT(*) FROM users WHERE companyID = @p0 AND (@p1 IS NULL OR email = @p1)", company, email));
                    if (boxes == 0) return Store.Json(new { success = false, stats = "0 mails moved", errors = new[] { $"No mailbox for companyID {company}" + (email != null ? ", email " + email : "") } });
                    int mails = Store.Exec(Db, "UPDATE docinfo SET moved = NOW() WHERE companyID = @p0 AND moved IS NULL", company);
                    Store.Exec(Db, "INSERT INTO moves (companyID, email, mailboxes, mails, moved) VALUES (@p0, @p1, @p2, @p3, NOW())", company, email, boxes, mails);
                    return Store.Json(new { success = true, stats = $"{mails} mails moved from {boxes} mailboxes", errors = Array.Empty<string>() });
                }
            case "getlink":
                {
                    var url = Encoding.UTF8.GetString(Base64(A("link")));
                    var code = (string)Store.Scalar(Db, "SELECT code FROM links WHERE companyID = @p0 AND link = @p1 AND expires IS NULL", I("companyID"), url);
                    if (code == null) Store.Exec(Db, "INSERT INTO links (code, companyID, link, created) VALUES (@p0, @p1, @p2, NOW())", code = NewCode(), I("companyID"), url);
                    return "link.php?c=" + code;
                }
            case "gettemplink":
                {
                    var code = NewCode();
                    return Store.Exec(Db, "INSERT INTO links (code, companyID, clientID, renesi, created, expires) VALUES (@p0, @p1, @p2, @p3, NOW(), NOW() + INTERVAL 1 DAY)",
                        code, I("companyID"), I("clientID"), I("renesi")) > 0 ? "https://mailservices.example/templink.php?c=" + code : "Error: link not stored";
                }
        }
        return null;
    }

    // approvedoc.php?securityToken=T2&info=base64({"email","docID","companyID"}): approves now (the first approval stands); the approver's
    // name and surname are the first word and the rest of the client name of that email in that company.
    static string Approve(Dictionary<string, string> q)
    {
        var i = Info(q.GetValueOrDefault("info"));
        string email = Str(i, "email"), docID = Str(i, "docID");
        long company = Num(i, "companyID");
        if (string.IsNullOrEmpty(email) || string.IsNullOrEmpty(docID)) return Page("The link is not valid", "");
        var client = ((string)Store.Scalar(Db, "SELECT clientName FROM clients WHERE companyID = @p0 AND clientEmail = @p1 LIMIT 1", company, email) ?? "").Trim().Split(' ', 2);
        Store.Exec(Db, "INSERT IGNORE INTO approvals (companyID, email, docID, approveDate, name, surname) VALUES (@p0, @p1, @p2, NOW(), @p3, @p4)",
            company, email, docID, client[0] == "" ? null : client[0], client.Length > 1 ? client[1].Trim() : null);
        return Page($"Document {docID} approved", $"{email}, {ApproveDate(email, docID, company):yyyy-MM-dd HH:mm}");
    }

    static string Page(string heading, string text) =>
        $"<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>{WebUtility.HtmlEncode(heading)}</title></head><body><h3>{WebUtility.HtmlEncode(heading)}</h3><p>{WebUtility.HtmlEncode(text)}</p></body></html>";

    static DateTime? ApproveDate(string email, string docID, long company) =>
        (DateTime?)Store.Scalar(Db, "SELECT approveDate FROM approvals WHERE companyID = @p0 AND email = @p1 AND docID = @p2", company, email ?? "", docID ?? "");

    // update<client|invoice|bill>.php?info=base64(JSON of the object): one row per companyID and id.
    static string Upsert(string table, string info, params string[] cols)
    {
        var j = Info(info);
        var sql = $"INSERT INTO {table} ({string.Join(", ", cols)}) VALUES ({string.Join(", ", cols.Select((_, i) => "@p" + i))}) ON DUPLICATE KEY UPDATE "
            + string.Join(", ", cols.Select((c, i) => $"{c} = @p{i}"));
        var rows = Store.Exec(Db, sql, cols.Select(c => c.EndsWith("Date") ? (object)Date(Str(j, c)) : Str(j, c)).ToArray());
        return rows > 0 ? "success" : "Error: " + table + " not stored";
    }

    // getpaid<bills|invoices|orders>.php?fromDate&clientID&companyID: the client's documents with a paiddocs row of that type paid on or after fromDate.
    static string Paid(string table, string docType, Dictionary<string, string> q)
    {
        var rows = Store.Query(Db, $@"SELECT d.* FROM {table} d JOIN paiddocs p ON p.companyID = d.companyID AND p.id = d.id AND p.docType LIKE @p3
            WHERE d.companyID = @p0 AND d.clientID = @p1 AND p.paidDate >= @p2 ORDER BY p.paidDate, d.id",
            int.Parse(q.GetValueOrDefault("companyID")), int.Parse(q.GetValueOrDefault("clientID")), Day(q.GetValueOrDefault("fromDate")), docType + "%");
        foreach (var r in rows)
            foreach (var c in new[] { "items", "summary" })
                if (r.TryGetValue(c, out var v) && v is string s) r[c] = JsonDocument.Parse(s).RootElement;
        return Store.Json(rows);
    }

    // The raw query: values percent-decoded, '+' kept.
    static Dictionary<string, string> Args(string query)
    {
        var d = new Dictionary<string, string>();
        foreach (var p in (query ?? "").TrimStart('?').Split('&', StringSplitOptions.RemoveEmptyEntries))
        {
            var kv = p.Split('=', 2);
            d.TryAdd(kv[0], kv.Length > 1 ? Uri.UnescapeDataString(kv[1].Replace('+', ' ')) : "");
        }
        return d;
    }

    static byte[] Base64(string s) => Convert.FromBase64String(s ?? "");
    static JsonElement Info(string b64) => JsonDocument.Parse(Encoding.UTF8.GetString(Base64(b64))).RootElement;
    static string Str(JsonElement r, string name) => r.TryGetProperty(name, out var v) ? (v.ValueKind == JsonValueKind.String ? v.GetString() : v.ValueKind == JsonValueKind.Null ? null : v.GetRawText()) : null;
    static long Num(JsonElement r, string name) => long.TryParse(Str(r, name), out var n) ? n : 0;
    static DateTime Day(string s) => DateTime.ParseExact(s ?? "", "yyyy-MM-dd", CultureInfo.InvariantCulture);

    // JavaScriptSerializer writes dates as "\/Date(ms since 1970 UTC)\/"; stored as local time. DateTime.MinValue (and any date
    // before MariaDB's year 1000) is stored as NULL, which goes back out as null and so reads as DateTime.MinValue again.
    static DateTime? Date(string s)
    {
        if (string.IsNullOrEmpty(s)) return null;
        var m = Regex.Match(s, @"^/Date\((-?\d+)");
        var d = m.Success ? DateTimeOffset.FromUnixTimeMilliseconds(long.Parse(m.Groups[1].Value)).LocalDateTime : DateTime.Parse(s, CultureInfo.InvariantCulture);
        return d.Year < 1000 ? null : d;
    }

    static string NewCode() => RandomNumberGenerator.GetString("abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789", 10);
}
