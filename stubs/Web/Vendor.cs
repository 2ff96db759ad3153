// Stand-in for the digital-print vendor's services (https://dp.vendor.example/<project>/[<Class>/]<Method>, renderer.php)
// and its photo uploader (https://upload.vendor.example/...), over the vendor's database dpvendor (vendor.sql).
using System.Globalization;
using System.Net;
using System.Text.Json;

namespace WebStandIn;

public static class Vendor
{
    const string Db = "dpvendor", Photos = "https://upload.vendor.example/photos/";

    public static void Register()
    {
        Handlers.Routes["dp.vendor.example"] = Dp;
        Handlers.Routes["upload.vendor.example"] = Uploader;
    }

    // The fields of getOrders/getLastWeekOrders, in the formats DataImport.DP parses; @p0 shop, @p1 StartNumberDP.
    const string Orders = "SELECT o.ID, o.RealID, c.ClientID IS NOT NULL AND c.ClientNum IS NULL AS AddClientToCM, o.ClientID, o.ClientName, o.ClientPhone," +
        " o.ClientCity, o.ClientAddress, o.ClientEMail, o.ClientCompany," +
        " CASE WHEN o.ClientID = 0 THEN s.RandomClientNum ELSE COALESCE(c.ClientNum, 0) END AS RandomClientNum," +
        " DATE_FORMAT(o.ReadyToExportDate, '%Y%m%d %H:%i:%s') AS ReadyToExportDate, o.FinalOrderPrice, o.OrderVat, o.Branch," +
        " o.PaymentAddress, o.PaymentPhone, o.PaymentName, o.PaymentProject, o.Date" +
        " FROM orders o JOIN settings s ON s.Shop = o.Shop LEFT JOIN clients c ON c.Shop = o.Shop AND c.ClientID = o.ClientID" +
        " WHERE o.Shop = @p0 AND o.ID >= @p1 AND o.Returned = 0 AND o.ReadyToExportDate IS NOT NULL ";

    static async Task Dp(HttpContext ctx, string path)
    {
        path = path.Trim('/');
        if (path == "webservices/renderer.php") { await Renderer(ctx, ctx.Request.Query["hash"].ToString()); return; }
        var req = await Body(ctx);
        // The code is md5(lower(shop) + salt), as ModuleMain.procSetup makes DpWebServiceCodeMD5.
        var shop = Store.Scalar(Db, "SELECT Shop FROM settings WHERE MD5(CONCAT(LOWER(Shop), @p1)) = @p0", Str(req, "code"), Site.Salt) as string;
        if (shop == null) { await Reply(ctx, "Wrong code", 403); return; }
        string reply = path switch
        {
            "telravex/Settings/getStartNumber" => Store.Scalar(Db, "SELECT StartNumber FROM settings WHERE Shop = @p0", shop).ToString(),
            "webservices/Telravex/getRandomClientNum" or "webservices/getRandomClientNum" =>
                Store.Scalar(Db, "SELECT RandomClientNum FROM settings WHERE Shop = @p0", shop).ToString(),
            "telravex/Orders/getOrders" => OrderList(Orders + "AND o.ReadyToExportDate >= @p2 ORDER BY o.ReadyToExportDate, o.ID LIMIT 2000",
                shop, Num(req, "StartNumberDP"), DateTime.Parse(Str(req, "str1"), CultureInfo.InvariantCulture)),
            "telravex/Orders/getLastWeekOrders" => OrderList(Orders + "AND o.ReadyToExportDate >= NOW() - INTERVAL 7 DAY ORDER BY o.ReadyToExportDate, o.ID LIMIT 2000",
                shop, Num(req, "StartNumberDP")),
            "webservices/Telravex/clientAdded" => ClientAdded(shop, Num(req, "id"), Num(req, "originalID"), Num(req, "clientNum")),
            // The update methods answer the number of orders found.
            "telravex/Orders/updateInBookkeepingAndDocNum" => Store.Exec(Db, "UPDATE orders SET InBookkeeping = 1, ReceiptID = @p2 WHERE Shop = @p0 AND ID = @p1",
                shop, Num(req, "ID"), Num(req, "ReceiptID")).ToString(),
            "telravex/Orders/updatePaidAndDocNum" => Store.Exec(Db, "UPDATE orders SET Paid = 1, DocText = @p2, PaidDate = NOW() WHERE Shop = @p0 AND ID = @p1",
                shop, Num(req, "OrderID"), Str(req, "DocText") ?? "").ToString(),
            "telravex/Orders/updatePaidAndDocNumAlternate" => Store.Exec(Db, "UPDATE orders SET Paid = 1, DocTextAlternate = @p2, PaidDate = NOW() WHERE Shop = @p0 AND ID = @p1",
                shop, Num(req, "OrderID"), Str(req, "DocText") ?? "").ToString(),
            // Of the listed orders, those the vendor has not yet seen paid: the caller sends their documents again.
            "telravex/Orders/checkPaidOrdersFull" => Store.Json(Store.Query(Db, "SELECT ID FROM orders WHERE Shop = @p0 AND Paid = 0 AND FIND_IN_SET(ID, @p1) ORDER BY ID",
                shop, string.Join(",", (Str(req, "str1") ?? "").Split(',').Select(s => long.TryParse(s.Trim(), out var n) ? n.ToString() : null).Where(s => s != null)))),
            "telravex/Orders/returnOrdersDP" => Store.Exec(Db, "UPDATE orders SET Returned = 1, ReturnedDate = NOW() WHERE Shop = @p0 AND ID = @p1", shop, Num(req, "ID")).ToString(),
            _ => null
        };
        if (reply == null) { await Reply(ctx, "Unknown method " + path, 404); return; }
        await Reply(ctx, reply);
    }

    static string OrderList(string sql, params object[] args)
    {
        var rows = Store.Query(Db, sql, args);
        foreach (var r in rows) r["AddClientToCM"] = Convert.ToInt64(r["AddClientToCM"]) != 0;
        return Store.Json(rows);
    }

    static string ClientAdded(string shop, long id, long originalID, long clientNum)
    {
        if (id <= 0 || originalID <= 0 || clientNum <= 0) return Store.Json(new { added = false, MesError = "Wrong id, originalID or clientNum" });
        bool added = Store.Exec(Db, "UPDATE clients SET ClientNum = @p2, OriginalID = @p3, AddedDate = NOW() WHERE Shop = @p0 AND ClientID = @p1", shop, id, clientNum, originalID) > 0;
        return Store.Json(new { added, MesError = added ? "" : "Client " + id + " not found" });
    }

    // The printable order form of the order whose md5(ID) is the hash.
    static async Task Renderer(HttpContext ctx, string hash)
    {
        var o = Store.Query(Db, "SELECT * FROM orders WHERE MD5(ID) = @p0", hash).FirstOrDefault();
        if (o == null) { await Reply(ctx, "Order not found", 404); return; }
        string Row(string label, params string[] cols) => "<tr><th>" + label + "</th><td>" +
            WebUtility.HtmlEncode(string.Join(" ", cols.Select(c => o[c] is DateTime d ? d.ToString("dd/MM/yyyy HH:mm") : Convert.ToString(o[c], CultureInfo.InvariantCulture)))) + "</td></tr>\n";
        var html = "<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>Order " + o["ID"] + "</title></head><body>\n" +
            "<h1>Order " + o["ID"] + " (" + o["RealID"] + ")</h1>\n<table>\n" +
            Row("Date", "Date") + Row("Ready", "ReadyToExportDate") + Row("Branch", "Branch") +
            Row("Client", "ClientName") + Row("Company", "ClientCompany") + Row("Phone", "ClientPhone") + Row("E-mail", "ClientEMail") +
            Row("Address", "ClientCity", "ClientAddress") + Row("Payer", "PaymentName") + Row("Payer phone", "PaymentPhone") +
            Row("Payer address", "PaymentAddress") + Row("Project", "PaymentProject") + Row("Work", "Description") +
            Row("Price", "FinalOrderPrice") + Row("VAT %", "OrderVat") + "</table>\n</body></html>\n";
        await Reply(ctx, html, 200, "text/html; charset=utf-8");
    }

    static async Task Uploader(HttpContext ctx, string path)
    {
        if (path.StartsWith("/photos/"))
        {
            var local = Store.Local("vendor/photos/" + Path.GetFileName(path));
            if (!File.Exists(local)) { ctx.Response.StatusCode = 404; return; }
            ctx.Response.ContentType = "application/zip";
            ctx.Response.ContentLength = new FileInfo(local).Length;
            await ctx.Response.SendFileAsync(local);
            return;
        }
        bool resized = path == "/photouploader/telravex/Orders/getResizedOrders";
        if (!resized && path != "/photouploader/telravex/Orders/getOrders") { ctx.Response.StatusCode = 404; return; }
        var req = await Body(ctx);
        // The code is md5(client + ".upload.vendor.example"), as procSetup makes DpCode.
        var shop = Store.Scalar(Db, "SELECT Shop FROM settings WHERE Shop = @p0 AND MD5(CONCAT(@p0, '.upload.vendor.example')) = @p1", Str(req, "client"), Str(req, "code")) as string;
        if (shop == null) { await Reply(ctx, "Wrong code", 403); return; }
        long limit = Num(req, "limit");
        // Compact JSON (the caller splits it on "},{"): [{orderID, productNum, updated, url}] updated after datetime.
        var rows = Store.Query(Db, "SELECT orderID, productNum, updated, CONCAT(@p2, " + (resized ? "COALESCE(ResizedZipFile, ZipFile)" : "ZipFile") + ") AS url" +
            " FROM photo_orders WHERE Shop = @p0 AND updated > @p1 ORDER BY updated, orderID, productNum" + (limit > 0 ? " LIMIT " + limit : ""),
            shop, DateTime.Parse(Str(req, "datetime"), CultureInfo.InvariantCulture), Photos);
        await Reply(ctx, Store.Json(rows));
    }

    static async Task<JsonElement> Body(HttpContext ctx) => JsonDocument.Parse(await new StreamReader(ctx.Request.Body).ReadToEndAsync()).RootElement;

    static async Task Reply(HttpContext ctx, string text, int status = 200, string type = null)
    {
        ctx.Response.StatusCode = status;
        ctx.Response.ContentType = type ?? (text.StartsWith('[') || text.StartsWith('{') ? "application/json" : "text/plain; charset=utf-8");
        await ctx.Response.WriteAsync(text);
    }

    static string Str(JsonElement r, string name) => r.TryGetProperty(name, out var v) ? (v.ValueKind == JsonValueKind.String ? v.GetString() : v.ValueKind == JsonValueKind.Null ? null : v.GetRawText()) : null;
    static long Num(JsonElement r, string name) => long.TryParse(Str(r, name), out var n) ? n : 0;
}
