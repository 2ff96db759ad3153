// Stand-in for the web servers: the shared file store folder and MariaDB access.
using System.Data;
using System.Text.Json;
using MySqlConnector;

namespace WebStandIn;

public static class Store
{
    public static string Files, MariaDb;

    public static MySqlConnection Open(string database)
    {
        var cs = new MySqlConnectionStringBuilder(MariaDb) { Database = database, AllowUserVariables = true, ConvertZeroDateTime = true };
        var c = new MySqlConnection(cs.ConnectionString); c.Open(); return c;
    }

    static MySqlCommand Cmd(MySqlConnection c, string sql, object[] args)
    {
        var cmd = new MySqlCommand(sql, c);
        for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
        return cmd;
    }

    // Rows as ordered name/value lists, so JSON keeps the column order of the SELECT.
    public static List<Dictionary<string, object>> Query(string db, string sql, params object[] args)
    {
        using var c = Open(db); using var r = Cmd(c, sql, args).ExecuteReader();
        var list = new List<Dictionary<string, object>>();
        while (r.Read())
        {
            var row = new Dictionary<string, object>();
            for (int i = 0; i < r.FieldCount; i++) row[r.GetName(i)] = r.IsDBNull(i) ? null : r.GetValue(i);
            list.Add(row);
        }
        return list;
    }

    public static object Scalar(string db, string sql, params object[] args) { using var c = Open(db); var v = Cmd(c, sql, args).ExecuteScalar(); return v is DBNull ? null : v; }

    public static int Exec(string db, string sql, params object[] args) { using var c = Open(db); return Cmd(c, sql, args).ExecuteNonQuery(); }

    public static string Json(object o) => JsonSerializer.Serialize(o, new JsonSerializerOptions { Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping, Converters = { new DateConverter() } });

    sealed class DateConverter : System.Text.Json.Serialization.JsonConverter<DateTime>
    {
        public override DateTime Read(ref Utf8JsonReader r, Type t, JsonSerializerOptions o) => DateTime.Parse(r.GetString());
        public override void Write(Utf8JsonWriter w, DateTime v, JsonSerializerOptions o) => w.WriteStringValue(v.ToString("yyyy-MM-dd HH:mm:ss"));
    }

    // A path in the file store; the remote path is relative to the store root, which is the FTP root:
    // as on a chrooted server, ".." at the root stays there (../telravex/Scans/x is telravex/Scans/x).
    public static string Local(string remote) => Path.Combine(Files, Path.GetFullPath("/" + remote.Replace('\\', '/')).TrimStart('/'));
}
