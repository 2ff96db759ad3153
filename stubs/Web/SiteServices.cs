// Stand-in for the site's services: each Class/Method the program calls, over the web database.
// Bare numbers where the caller tests IsNumeric on the raw body; arrays where it reads a DataTable;
// dates the caller converts to Date go out as "yyyy-MM-ddTHH:mm:ss", which the JSON reader turns into dates.
using System.Globalization;
using System.Net;
using System.Text.Json;

namespace WebStandIn;

public static partial class Site
{
    static string Service(string db, string method, JsonElement req) => method switch
    {
        "System/time" => Store.Json(Store.Scalar(db, "SELECT NOW()")),
        "System/showTables" => HasTable(db, Str(req, "TableName")) ? Store.Json(new[] { Str(req, "TableName") }) : throw new KeyNotFoundException("Table " + Str(req, "TableName") + " not found"),
        "Param/getParamMySQL" => GetParam(db, req),
        "Param/setParamMySQL" => Done(Store.Exec(db, "INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (@p0, @p1, @p2) " +
            "ON DUPLICATE KEY UPDATE ParamValue = VALUES(ParamValue), Comment = IF(VALUES(Comment) = '', Comment, VALUES(Comment))",
            Str(req, "Param_Name"), Str(req, "Param_DefaultValue") ?? "", Str(req, "Param_Comment") ?? "")),
        "Branches/isCentral" => Store.Json(Store.Scalar(db, "SELECT IFNULL((SELECT IsCentral FROM TblBranches WHERE ID = @p0), 0)", Num(req, "Branch"))),
        "Branches/count" => Store.Json(Store.Scalar(db, "SELECT COUNT(*) FROM TblBranches")),
        "Procedure/checkStructureBase" => Store.Json(new { IsInternetPayment = HasTable(db, "InternetPay") ? 1 : 0, IsBranchOrders = HasTable(db, "DocumentsBranches") ? 1 : 0 }),
        "Procedure/getNewFromTblBlanks" => Store.Json(Store.Query(db, $"SELECT {Blank40} FROM TblBlanks WHERE ID > @p0 AND IFNULL(Sent, Updated) >= @p1 AND (@p3 = 1 OR {OfBranch("@p2")}) ORDER BY ID",
            Num(req, "localMaxID"), Str(req, "FirstDownloadDate"), Num(req, "Branch"), Num(req, "IsCenter"))),
        "Procedure/getOrderFromTblBlanks" => Store.Query(db, $"SELECT {Blank40} FROM TblBlanks WHERE ID = @p0 AND Status <> 0", Num(req, "OrderID")) is { Count: > 0 } order ? Store.Json(order) : "true",
        "Blanks/maxId" => Store.Json(Store.Scalar(db, "SELECT IFNULL(MAX(ID), 0) FROM TblBlanks")),
        "Blanks/getOrdersWithStatus" => Store.Json(Store.Query(db, "SELECT ID FROM TblBlanks WHERE SynchronizationStatus = @p0 AND ID <= @p1 ORDER BY ID", Num(req, "Status"), Num(req, "LastID"))),
        "Blanks/getCodesLength" => Store.Json(Store.Scalar(db, "SELECT IFNULL((SELECT CHAR_LENGTH(Codes) FROM TblBlanks WHERE ID = @p0), 0)", Num(req, "OrderID"))),
        "Blanks/udpadeSynchronizationStatus" => Done(Store.Exec(db, "UPDATE TblBlanks SET SynchronizationStatus = @p0 WHERE ID = @p1", Num(req, "Status"), Num(req, "OrderID"))),
        "Blanks/udpadeConfirmDate" => Done(Store.Exec(db, "UPDATE TblBlanks SET ConfirmDate = @p0 WHERE ID = @p1", Str(req, "ConfirmDate") is var d && d != "NULL" ? d : null, Num(req, "OrderID"))),
        "ScanFiles/getList" => Store.Json(Store.Query(db, $"SELECT ID, FileName, Status AS STATUS, {IsoDate("ModifDate")}, CAST(OrderNum AS CHAR) AS OrderNum FROM ScanFiles " +
            $"WHERE ModifDate >= @p1 AND OrderNum IN (SELECT ID FROM TblBlanks WHERE {OfBranch("@p0")}) ORDER BY ID", Num(req, "Branch"), Str(req, "FirstDownloadDate"))),
        "ScanFiles/getListStatus0" => Store.Json(Store.Query(db, "SELECT FileName FROM ScanFiles WHERE Status = 0 ORDER BY ID")),
        "ScanFiles/getListModifDate" => Store.Json(Store.Query(db, "SELECT FileName FROM ScanFiles WHERE ModifDate >= @p0 ORDER BY ID", Str(req, "FirstDownloadDate"))),
        "ScanFiles/udpadeStatus" => Done(Store.Exec(db, "UPDATE ScanFiles SET Status = @p0 WHERE ModifDate < @p1 AND Status <> @p0", Num(req, "Status"), Str(req, "LastDownloadDate"))),
        "ScanFiles/replaceScanFiles" => ReplaceScanFile(db, Str(req, "FileName").Replace("''", "'"), Str(req, "ModifDate"), Num(req, "Status")),
        "UpdateBase/maxId" => Store.Json(Store.Scalar(db, "SELECT IFNULL(MAX(ID), 0) FROM UpdateBase")),
        "UpdateBase/dbUpdates" => Store.Json(Store.Query(db, $"SELECT ID, CommandText, Status, Comment, {IsoDate("ModifDate")} FROM UpdateBase WHERE ID > @p0 ORDER BY ID", Num(req, "LocalUpdateBaseNum"))),
        "UpdateMySQLBase/maxIdStatusGT0" => Store.Json(Store.Scalar(db, "SELECT IFNULL(MAX(ID), 0) FROM UpdateMySQLBase WHERE Status > 0")),
        "UpdateMySQLBase/run" => RunMySqlUpdate(db, Num(req, "ID")),
        _ => null
    };

    // Columns 0..39 of an order, in the order the program reads them by position (StartImport);
    // Sent and ConfirmDate as the 'yyyyMMdd HH:mm:ss' text it splices into T-SQL (Sent '00000000 00:00:00' when unset).
    const string Blank40 = "ID, BranchId, Address, Owner, Telephone, Client, Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, " +
        "RequestType, PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, Status, " +
        "IFNULL(DATE_FORMAT(Sent, '%Y%m%d %H:%i:%s'), '00000000 00:00:00') AS Sent, IsCancelled, IFNULL(CancelReason, '') AS CancelReason, " +
        "DATE_FORMAT(ConfirmDate, '%Y%m%d %H:%i:%s') AS ConfirmDate, DstDelCompany, DstDelName, DstDelPhone, DstDelAddress, DstDelCity, DstDelComments, " +
        "SrcDelCompany, SrcDelName, SrcDelPhone, SrcDelWtg, SrcDelAddress, SrcDelCity, SrcDelComments, AlternateID, IsAlternate";

    // Orders a branch serves: its own and those of branches whose AlternateID points to it (as CheckState reads them).
    static string OfBranch(string p) => $"(BranchId = {p} OR BranchId IN (SELECT ID FROM TblBranches WHERE AlternateID = {p}))";

    static string IsoDate(string column) => $"DATE_FORMAT({column}, '%Y-%m-%dT%H:%i:%s') AS {column}";

    static string Done(int rows) => "true";

    static bool HasTable(string db, string name) =>
        Convert.ToInt64(Store.Scalar(db, "SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND LOWER(TABLE_NAME) = LOWER(@p0)", name)) > 0;

    // The value as bare text (the caller strips one pair of quotes if present); a missing parameter answers the default, stored first if asked.
    static string GetParam(string db, JsonElement r)
    {
        string name = Str(r, "Param_Name"), def = Str(r, "Param_DefaultValue") ?? "";
        if (Store.Scalar(db, "SELECT ParamValue FROM Param WHERE ParamName = @p0", name) is string value) return value;
        if (Num(r, "Param_CreateIfNotFound") == 1) Store.Exec(db, "INSERT IGNORE INTO Param (ParamName, ParamValue, Comment) VALUES (@p0, @p1, @p2)", name, def, Str(r, "Param_Comment") ?? "");
        return def;
    }

    // The caller doubles apostrophes for the server's SQL text; OrderNum is the order number the file is named after.
    static string ReplaceScanFile(string db, string name, string modifDate, long status) => Done(Store.Exec(db,
        "INSERT INTO ScanFiles (FileName, Status, ModifDate, OrderNum) VALUES (@p0, @p1, @p2, @p3) " +
        "ON DUPLICATE KEY UPDATE Status = VALUES(Status), ModifDate = VALUES(ModifDate), OrderNum = VALUES(OrderNum)",
        name, status, modifDate, int.TryParse(name.Split('.')[0], out var n) ? n : null));

    // Runs script ID of the central list (the one maxIdStatusGT0 counts, on copier.example) in this database.
    static string RunMySqlUpdate(string db, long id)
    {
        var script = Store.Query(Database("copier.example"), "SELECT CommandText FROM UpdateMySQLBase WHERE ID = @p0 AND Status > 0", id).FirstOrDefault()
            ?? throw new KeyNotFoundException($"UpdateMySQLBase {id} not found or not ready");
        return Done(Store.Exec(db, (string)script["CommandText"]));
    }

    // BlankGenerator.php?id=N: writes the order's form, made from its web row, where DownloadFTP (FTP_Dir/<md5(id)>) and
    // DownloadHTML (FTP_Dir/orders) look for <id>.html; FTP_Dir of a site is cm.<db>.copier.example/htdocs/upload/orders.
    static string BlankGenerator(string db, int id)
    {
        var row = Store.Query(db, "SELECT * FROM TblBlanks WHERE ID = @p0", id).FirstOrDefault();
        if (row == null) return $"Error: order {id} not found";
        string Text(object v) => WebUtility.HtmlEncode(v is DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(v, CultureInfo.InvariantCulture));
        var html = $"<!DOCTYPE html>\n<html><head><meta charset=\"utf-8\"><title>Order {id}</title></head><body>\n<h1>Order {id}</h1>\n<table>\n" +
            string.Concat(row.Take(40).Select(c => $"<tr><th>{c.Key}</th><td>{Text(c.Value)}</td></tr>\n")) + "</table>\n</body></html>\n";
        var dir = $"cm.{db}.copier.example/htdocs/upload/orders";
        foreach (var remote in new[] { $"{dir}/{Md5(id.ToString())}/{id}.html", $"{dir}/orders/{id}.html" })
        {
            var local = Store.Local(remote);
            Directory.CreateDirectory(Path.GetDirectoryName(local));
            File.WriteAllText(local, html);
        }
        return $"Blank {id} regenerated successfully. Operation Complete";
    }
}
