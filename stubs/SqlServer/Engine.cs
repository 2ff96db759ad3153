// Stand-in for Microsoft SQL Server: runs T-SQL batches and procedures on a MariaDB connection.
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using MySqlConnector;

namespace SqlServerStandIn;

public sealed class Column { public string Name; public Type Type; public string DbType; public int Size, Precision, Scale; }

public interface IResults
{
    void Columns(List<Column> cols);
    void Row(object[] values);
    void Done(int curCmd, long count, bool hasCount, bool inProc);
    void Error(int number, string message, byte cls, string proc);
    void Info(string message);
}

public sealed class SqlError : Exception
{
    public int Number; public byte Class; public bool Abort;
    public SqlError(int n, string m, byte cls = 16, bool abort = true) : base(m) { Number = n; Class = cls; Abort = abort; }
}

sealed class ReturnSignal : Exception { public object Value; }
sealed class LoopSignal : Exception { public bool Break; }

public sealed class Engine : IScope
{
    public MySqlConnection Conn;
    public IResults Out;
    public string Database { get; private set; }
    readonly Dictionary<string, string> vars = new(StringComparer.OrdinalIgnoreCase);      // @name -> declared type
    readonly HashSet<string> tableVars = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, (List<Tok> select, List<object[]> rows, int pos)> cursors = new(StringComparer.OrdinalIgnoreCase);
    long rowCount; int error, fetchStatus = -1, tranCount, procDepth;
    bool xactAbort;

    public Engine(MySqlConnection conn, string database) { Conn = conn; Database = database; }

    // IScope
    public bool IsTableVar(string n) => tableVars.Contains(n);
    public bool IsCharVar(string n) => vars.TryGetValue(n, out var t) && t.Contains("char", StringComparison.OrdinalIgnoreCase);
    public string SysVar(string n) => n.ToUpperInvariant() switch
    {
        "@@ROWCOUNT" => rowCount.ToString(), "@@ERROR" => error.ToString(), "@@FETCH_STATUS" => fetchStatus.ToString(),
        "@@VERSION" => Tr.Lit("Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) Express Edition (stand-in on MariaDB)"), _ => "NULL"
    };

    // ---- running ----

    public void Batch(string sql)
    {
        error = 0;
        try { Run(Parser.Parse(sql)); }
        catch (ReturnSignal) { }
        catch (SqlError e) { Fail(e); }
    }

    void Fail(SqlError e)
    {
        error = e.Number;
        Out.Error(e.Number, e.Message, e.Class, null);
        if (xactAbort && tranCount > 0) { Exec("ROLLBACK"); tranCount = 0; }
    }

    void Run(Stmt s)
    {
        switch (s)
        {
            case Block b: foreach (var x in b.Body) Run(x); break;
            case IfStmt f: if (Truth(f.Cond)) Run(f.Then); else if (f.Else != null) Run(f.Else); break;
            case WhileStmt w:
                while (Truth(w.Cond))
                {
                    try { Run(w.Body); }
                    catch (LoopSignal l) { if (l.Break) break; }
                }
                break;
            case Control c: throw new LoopSignal { Break = c.Word == "BREAK" };
            case Simple x:
                try { Statement(x.T); }
                catch (SqlError e) when (!e.Abort && !xactAbort) { error = e.Number; Out.Error(e.Number, e.Message, e.Class, null); }
                break;
        }
    }

    bool Truth(List<Tok> cond)
    {
        var v = Scalar("SELECT CASE WHEN " + Tr.Expr(cond, this) + " THEN 1 ELSE 0 END");
        return Convert.ToInt32(v) == 1;
    }

    // ---- MariaDB access ----

    MySqlCommand Cmd(string sql) => new MySqlCommand(sql, Conn) { CommandTimeout = 0 };

    public object Scalar(string sql)
    {
        try { using var c = Cmd(sql); return c.ExecuteScalar(); }
        catch (MySqlException e) { throw Map(e, sql); }
    }

    long Exec(string sql)
    {
        try { using var c = Cmd(sql); return c.ExecuteNonQuery(); }
        catch (MySqlException e) { throw Map(e, sql); }
    }

    public void SetVar(string name, object value)
    {
        using var c = Cmd($"SET {name} = @p0");
        if (value is string s) value = Tr.DateString(s);
        c.Parameters.AddWithValue("@p0", value ?? DBNull.Value);
        c.ExecuteNonQuery();
    }

    public object GetVar(string name) => Scalar("SELECT " + name);

    // Streams a query's rows to the client; returns the row count.
    long Query(string sql, bool send)
    {
        try
        {
            using var c = Cmd(sql);
            using var r = c.ExecuteReader();
            long n = 0;
            do
            {
                if (r.FieldCount == 0) continue;
                var cols = new List<Column>();
                var schema = r.GetColumnSchema();
                for (int i = 0; i < r.FieldCount; i++)
                    cols.Add(new Column { Name = Regex.IsMatch(r.GetName(i), @"[( ]|^'") ? "" : r.GetName(i), Type = r.GetFieldType(i), DbType = r.GetDataTypeName(i), Size = schema[i].ColumnSize ?? 0, Precision = schema[i].NumericPrecision ?? 18, Scale = schema[i].NumericScale ?? 0 });
                if (send) Out.Columns(cols);
                var vals = new object[r.FieldCount];
                while (r.Read())
                {
                    for (int i = 0; i < vals.Length; i++) { try { vals[i] = r.GetValue(i); } catch (InvalidCastException) { vals[i] = DBNull.Value; } }
                    if (send) Out.Row(vals);
                    n++;
                }
                if (send) Out.Done(0xC1, n, true, procDepth > 0);
            } while (r.NextResult());
            return n;
        }
        catch (MySqlException e) { throw Map(e, sql); }
    }

    List<object[]> Rows(string sql)
    {
        var list = new List<object[]>();
        try
        {
            using var c = Cmd(sql); using var r = c.ExecuteReader();
            while (r.Read()) { var v = new object[r.FieldCount]; r.GetValues(v); list.Add(v); }
        }
        catch (MySqlException e) { throw Map(e, sql); }
        return list;
    }

    static SqlError Map(MySqlException e, string sql)
    {
        string m = e.Message, name = Regex.Match(m, @"'([^']*)'").Groups[1].Value;
        if (name.Contains('.')) name = name[(name.LastIndexOf('.') + 1)..];
        Console.Error.WriteLine($"MariaDB {e.Number}: {m}\n  in: {sql}");
        return e.Number switch
        {
            1146 => new SqlError(208, $"Invalid object name '{name}'."),
            1054 => new SqlError(207, $"Invalid column name '{name}'."),
            1050 => new SqlError(2714, $"There is already an object named '{name}' in the database.", 16, false),
            1062 => new SqlError(2627, $"Violation of PRIMARY KEY constraint. Cannot insert duplicate key. The duplicate key value is ({name}).", 14, false),
            1048 => new SqlError(515, $"Cannot insert the value NULL into column '{name}'; column does not allow nulls. INSERT fails.", 16, false),
            1451 or 1452 => new SqlError(547, "The statement conflicted with a FOREIGN KEY constraint.", 16, false),
            1007 => new SqlError(1801, $"Database '{name}' already exists. Choose a different database name.", 16, false),
            1049 => new SqlError(911, $"Database '{name}' does not exist. Make sure that the name is entered correctly."),
            1060 => new SqlError(2705, $"Column names in each table must be unique. Column name '{name}' is specified more than once.", 16, false),
            1064 => new SqlError(102, "Incorrect syntax: " + m),
            1305 => new SqlError(2812, $"Could not find stored procedure '{name}'."),
            1044 or 1045 or 1142 => new SqlError(229, "The permission was denied: " + m, 14),
            _ => new SqlError(50000, m, 16, false)
        };
    }

    // ---- statements ----

    void Statement(List<Tok> t)
    {
        if (t.Count == 0) return;
        string v = t[0].Kind == K.Word ? t[0].Upper : t[0].IsOp("(") ? "SELECT" : "";
        switch (v)
        {
            case "SELECT": Select(t); return;
            case "INSERT": case "DELETE": case "TRUNCATE": Dml(t, v); return;
            case "UPDATE": Update(t); return;
            case "DECLARE": Declare(t); return;
            case "SET": Set(t); return;
            case "EXEC": case "EXECUTE": ExecStmt(t); return;
            case "CREATE": Create(t); return;
            case "ALTER": Alter(t); return;
            case "DROP": Drop(t); return;
            case "OPEN": { var c = cursors[t[1].Text]; cursors[t[1].Text] = (c.select, Rows(Tr.Expr(c.select, this)), 0); return; }
            case "FETCH": Fetch(t); return;
            // CLOSE does nothing here, so FETCH still returns rows after it, while SQL Server
            // rejects a fetch from a closed cursor.
            case "CLOSE": case "DEALLOCATE": if (v == "DEALLOCATE") cursors.Remove(t[^1].Text); return;
            // Nested transactions differ from SQL Server: START TRANSACTION inside an open MariaDB
            // transaction commits that transaction, and any COMMIT below commits all the work even
            // while tranCount is above 1, whereas SQL Server only decrements @@TRANCOUNT until the
            // outermost COMMIT.
            case "BEGIN": Exec("START TRANSACTION"); tranCount++; return;
            case "COMMIT": if (tranCount > 0) Exec("COMMIT"); tranCount = Math.Max(0, tranCount - 1); return;
            case "ROLLBACK": Exec("ROLLBACK"); tranCount = 0; return;
            case "RETURN": throw new ReturnSignal { Value = t.Count > 1 ? Scalar("SELECT " + Tr.Expr(t.Skip(1).ToList(), this)) : 0 };
            case "PRINT": Out.Info(Convert.ToString(Scalar("SELECT " + Tr.Expr(t.Skip(1).ToList(), this)))); return;
            case "RAISERROR": RaisError(t); return;
            case "USE": Use(t[1].Text); return;
            case "GO": return;
        }
        throw new SqlError(102, "Incorrect syntax near '" + t[0].Text + "'.");
    }

    public void Use(string db)
    {
        try { Conn.ChangeDatabase(db); }
        catch (MySqlException e) { throw Map(e, "USE " + db); }
        Database = db;
    }

    void Select(List<Tok> t)
    {
        // SELECT ... INTO new_table FROM ...
        int into = Depth0(t, "INTO");
        int from = Depth0(t, "FROM");
        if (into > 0 && (from < 0 || into < from) && t[into + 1].Kind != K.Var)
        {
            var target = Tr.Expr(new List<Tok> { t[into + 1] }, this);
            var rest = t.Take(into).Concat(t.Skip(into + 2)).ToList();
            long n = Exec($"CREATE {(t[into + 1].Text.StartsWith("#") && !t[into + 1].Text.StartsWith("##") ? "TEMPORARY " : "")}TABLE {target} AS {Tr.Expr(rest, this)}");
            rowCount = n; Out.Done(0xC1, n, true, procDepth > 0); return;
        }
        // SELECT @v = expr, ... : assignments, no result set
        var list = SelectList(t);
        if (list.Count > 0 && list[0].Count >= 2 && list[0][0].Kind == K.Var && list[0][1].IsOp("="))
        {
            var r = new List<Tok>(t);
            foreach (var item in list) { int at = r.IndexOf(item[1]); r[at] = new Tok(K.Op, ":="); }
            rowCount = Query(Tr.Expr(r, this), false);
            return;
        }
        rowCount = Query(Tr.Expr(t, this), true);
    }

    static int Depth0(List<Tok> t, string word, int from = 0)
    {
        int d = 0;
        for (int k = from; k < t.Count; k++) { if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--; else if (d == 0 && t[k].Is(word)) return k; }
        return -1;
    }

    // The items of the outer select list (between SELECT [TOP n] and FROM).
    static List<List<Tok>> SelectList(List<Tok> t)
    {
        int b = 1; if (b < t.Count && t[b].Is("DISTINCT")) b++;
        if (b < t.Count && t[b].Is("TOP")) b += t[b + 1].IsOp("(") ? Tr.Close(t, b + 1) - b + 1 : 2;
        int e = Depth0(t, "FROM"); if (e < 0) e = t.Count;
        foreach (var w in new[] { "UNION", "ORDER", "WHERE" }) { int x = Depth0(t, w); if (x > 0 && x < e) e = x; }
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        for (int k = b; k < e; k++)
        {
            if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
            if (d == 0 && t[k].IsOp(",")) { r.Add(cur); cur = new List<Tok>(); continue; }
            cur.Add(t[k]);
        }
        if (cur.Count > 0) r.Add(cur);
        return r;
    }

    void Dml(List<Tok> t, string v)
    {
        if (v == "TRUNCATE") { Exec("TRUNCATE TABLE " + Tr.Expr(t.Skip(2).ToList(), this)); Out.Done(0xC4, 0, false, procDepth > 0); return; }
        if (v == "INSERT")
        {
            int ex = t.FindIndex(x => x.Is("EXEC") || x.Is("EXECUTE"));
            if (ex > 0) throw new SqlError(102, "INSERT ... EXEC is not supported by this stand-in.");
        }
        long n = Exec(Tr.Expr(t, this));
        rowCount = n; Out.Done(v == "INSERT" ? 0xC3 : 0xC4, n, true, procDepth > 0);
    }

    // UPDATE a SET ... FROM a JOIN b ... WHERE  ->  UPDATE a JOIN b ... SET ... WHERE
    void Update(List<Tok> t)
    {
        int set = Depth0(t, "SET"), from = Depth0(t, "FROM", Math.Max(set, 0));
        List<Tok> sql = t;
        if (set > 0 && from > set)
        {
            int where = Depth0(t, "WHERE", from); if (where < 0) where = t.Count;
            var target = t.GetRange(1, set - 1);
            var source = t.GetRange(from + 1, where - from - 1);
            bool aliasTarget = target.Count == 1 && !source.Any(x => x.Kind == target[0].Kind && x.Text.Equals(target[0].Text, StringComparison.OrdinalIgnoreCase));
            sql = new List<Tok> { t[0] };
            if (aliasTarget) { sql.AddRange(target); sql.Add(new Tok(K.Op, ",")); }
            sql.AddRange(source);
            sql.AddRange(t.GetRange(set, from - set));
            sql.AddRange(t.Skip(where));
        }
        long n = Exec(Tr.Expr(sql, this));
        rowCount = n; Out.Done(0xC5, n, true, procDepth > 0);
    }

    void Declare(List<Tok> t)
    {
        int k = 1;
        while (k < t.Count)
        {
            var name = t[k];
            if (name.Kind != K.Var)
            {
                // DECLARE c CURSOR ... FOR select
                int f = t.FindIndex(k, x => x.Is("FOR"));
                var sel = t.Skip(f + 1).ToList();
                int fr = Depth0(sel, "FOR"); if (fr > 0) sel = sel.Take(fr).ToList();
                cursors[name.Text] = (sel, null, 0);
                return;
            }
            k++; if (k < t.Count && t[k].Is("AS")) k++;
            if (t[k].Is("TABLE"))
            {
                int c = Tr.Close(t, k + 1);
                tableVars.Add(name.Text);
                Exec($"DROP TEMPORARY TABLE IF EXISTS `{name.Text}`");
                Exec($"CREATE TEMPORARY TABLE `{name.Text}` ({ColumnDefs(t.GetRange(k + 2, c - k - 2))})");
                k = c + 1;
            }
            else
            {
                int e = k, d = 0;
                while (e < t.Count && !(d == 0 && (t[e].IsOp(",") || t[e].IsOp("=")))) { if (t[e].IsOp("(")) d++; else if (t[e].IsOp(")")) d--; e++; }
                vars[name.Text] = string.Join(" ", t.GetRange(k, e - k).Select(x => x.Text));
                string val = "NULL";
                if (e < t.Count && t[e].IsOp("="))
                {
                    int s = ++e; d = 0;
                    while (e < t.Count && !(d == 0 && t[e].IsOp(","))) { if (t[e].IsOp("(")) d++; else if (t[e].IsOp(")")) d--; e++; }
                    val = Typed(name.Text, Tr.Expr(t.GetRange(s, e - s), this));
                }
                Exec($"SET {name.Text} = {val}");
                k = e;
            }
            if (k < t.Count && t[k].IsOp(",")) k++;
        }
    }

    public void Declare(string name, string type) => vars[name] = type;

    string Typed(string var, string expr) =>
        vars.TryGetValue(var, out var type) && type.StartsWith("date", StringComparison.OrdinalIgnoreCase) ? $"CAST({expr} AS DATETIME(3))" : expr;

    void Set(List<Tok> t)
    {
        if (t.Count > 2 && t[1].Kind == K.Var)
        {
            string op = t[2].Text; var e = t.Skip(3).ToList();
            var rhs = Tr.Expr(e, this);
            if (op.Length == 2) rhs = IsCharVar(t[1].Text) && op == "+=" ? $"CONCAT({t[1].Text}, {rhs})" : $"{t[1].Text} {op[0]} ({rhs})";
            Exec($"SET {t[1].Text} = {Typed(t[1].Text, rhs)}");
            return;
        }
        string opt = t.Count > 1 ? t[1].Upper : "";
        // SET NOCOUNT ON changes nothing here, so row counts are still reported; SQL Server stops
        // sending them.
        if (opt == "XACT_ABORT") xactAbort = t[^1].Is("ON");
        // NOCOUNT, IDENTITY_INSERT, ANSI_*, DATEFORMAT, TRANSACTION ISOLATION LEVEL ...: nothing to do on MariaDB
    }

    void Fetch(List<Tok> t)
    {
        int k = 1;
        // FETCH FIRST returns the next row like FETCH NEXT, while SQL Server goes back to the
        // first row; other fetch directions are not handled.
        if (t[k].Is("NEXT") || t[k].Is("FIRST")) k++;
        if (t[k].Is("FROM")) k++;
        var name = t[k].Text; var c = cursors[name];
        var targets = t.Skip(k + 2).Where(x => x.Kind == K.Var).ToList();
        if (c.rows == null || c.pos >= c.rows.Count) { fetchStatus = -1; return; }
        var row = c.rows[c.pos];
        for (int i = 0; i < targets.Count && i < row.Length; i++) SetVar(targets[i].Text, row[i]);
        cursors[name] = (c.select, c.rows, c.pos + 1);
        fetchStatus = 0;
    }

    void RaisError(List<Tok> t)
    {
        int c = Tr.Close(t, 1); var a = Tr.Args(t, 1, c);
        string fmt = Convert.ToString(Scalar("SELECT " + Tr.Expr(a[0], this)));
        byte sev = Convert.ToByte(Scalar("SELECT " + Tr.Expr(a[1], this)));
        int arg = 3;
        string msg = Regex.Replace(fmt, @"%[-+ 0#]*\d*(\.\d+)?[disuxXo]", m => arg < a.Count ? Convert.ToString(Scalar("SELECT " + Tr.Expr(a[arg++], this))) : m.Value);
        if (sev > 10) throw new SqlError(50000, msg, sev, false);
        Out.Info(msg);
    }

    // ---- DDL ----

    void Create(List<Tok> t)
    {
        int k = 1; if (t[k].Is("OR")) k += 2;
        string what = t[k].Upper;
        switch (what)
        {
            case "TABLE":
                {
                    var name = t[k + 1]; int open = k + 2; while (!t[open].IsOp("(")) open++;
                    int c = Tr.Close(t, open);
                    string table = Tr.Expr(t.GetRange(k + 1, open - k - 1), this);
                    bool temp = name.Text.StartsWith("#") && !name.Text.StartsWith("##");
                    // A ## table is created as an ordinary, non-temporary table, so it remains
                    // after every session ends, unlike a SQL Server global temporary table.
                    if (name.Text.StartsWith("##")) Exec("CREATE DATABASE IF NOT EXISTS tempdb");
                    Exec($"CREATE {(temp ? "TEMPORARY " : "")}TABLE {table} ({ColumnDefs(t.GetRange(open + 1, c - open - 1))}){Seed}");
                    Seed = "";
                    return;
                }
            case "DATABASE": Exec("CREATE DATABASE " + Tr.Expr(new List<Tok> { t[k + 1] }, this)); return;
            case "PROC": case "PROCEDURE": SaveProc(t, k + 1, t[1].Is("OR")); return;
            // CREATE VIEW, INDEX, FUNCTION, TRIGGER and other kinds fail here with error 102,
            // though SQL Server accepts them.
            default: throw new SqlError(102, "Incorrect syntax near 'CREATE'.");
        }
    }

    string Seed = "";

    // Column and constraint definitions of CREATE TABLE / DECLARE TABLE / ALTER TABLE ADD.
    string ColumnDefs(List<Tok> t)
    {
        var defs = Tr.Args(t, -1, t.Count); var outDefs = new List<string>(); var keys = new List<string>();
        string pkCol = null, identity = null;
        foreach (var d in defs)
        {
            if (d.Count == 0) continue;
            if (d[0].Is("CONSTRAINT") || d[0].Is("PRIMARY") || d[0].Is("UNIQUE") || d[0].Is("FOREIGN") || d[0].Is("INDEX"))
            {
                int k = d[0].Is("CONSTRAINT") ? 2 : 0;
                int open = d.FindIndex(x => x.IsOp("("));
                if (open < 0) continue;
                var cols = string.Join(", ", Tr.Args(d, open, Tr.Close(d, open)).Select(a => "`" + a[0].Text + "`"));
                if (d[k].Is("PRIMARY")) { keys.Add($"PRIMARY KEY ({cols})"); pkCol = cols; }
                else if (d[k].Is("UNIQUE")) keys.Add($"UNIQUE ({cols})");
                continue;
            }
            var (sql, isId, isPk) = ColumnDef(d);
            outDefs.Add(sql);
            if (isId) identity = d[0].Text;
            if (isPk) pkCol = "`" + d[0].Text + "`";
        }
        if (identity != null && pkCol != "`" + identity + "`") keys.Add($"KEY (`{identity}`)");
        return string.Join(", ", outDefs.Concat(keys));
    }

    (string, bool, bool) ColumnDef(List<Tok> d)
    {
        var sb = new StringBuilder("`" + d[0].Text + "` ");
        int k = 1; var type = new List<Tok> { d[k++] };
        if (k < d.Count && d[k].IsOp("(")) { int c = Tr.Close(d, k); type.AddRange(d.GetRange(k, c - k + 1)); k = c + 1; }
        sb.Append(Tr.Type(type, false));
        bool id = false, pk = false;
        while (k < d.Count)
        {
            var x = d[k];
            if (x.Is("IDENTITY"))
            {
                id = true; sb.Append(" AUTO_INCREMENT"); k++;
                // Only the seed is used; the increment in IDENTITY(seed, increment) is ignored, so
                // values always rise by 1, unlike SQL Server.
                if (k < d.Count && d[k].IsOp("(")) { int c = Tr.Close(d, k); var seed = d[k + 1].Text; if (seed != "1") Seed = " AUTO_INCREMENT=" + seed; k = c + 1; }
            }
            else if (x.Is("NOT") && k + 1 < d.Count && d[k + 1].Is("NULL")) { sb.Append(" NOT NULL"); k += 2; }
            else if (x.Is("NULL")) { sb.Append(" NULL"); k++; }
            else if (x.Is("CONSTRAINT")) k += 2;
            else if (x.Is("DEFAULT"))
            {
                int e = k + 1, dd = 0;
                while (e < d.Count && !(dd == 0 && (d[e].Is("NOT") || d[e].Is("NULL") || d[e].Is("PRIMARY") || d[e].Is("CONSTRAINT") || d[e].Is("UNIQUE") || d[e].Is("IDENTITY"))))
                { if (d[e].IsOp("(")) dd++; else if (d[e].IsOp(")")) dd--; e++; }
                var expr = Tr.Expr(d.GetRange(k + 1, e - k - 1), this);
                sb.Append(" DEFAULT (" + expr + ")"); k = e;
            }
            else if (x.Is("PRIMARY")) { pk = true; sb.Append(" PRIMARY KEY"); k += 2; if (k < d.Count && (d[k].Is("CLUSTERED") || d[k].Is("NONCLUSTERED"))) k++; }
            else if (x.Is("UNIQUE")) { sb.Append(" UNIQUE"); k++; }
            else k++;
        }
        return (sb.ToString(), id, pk);
    }

    void Alter(List<Tok> t)
    {
        if (t[1].Is("PROC") || t[1].Is("PROCEDURE")) { SaveProc(t, 2, true); return; }
        if (!t[1].Is("TABLE")) return;   // ALTER DATABASE ... : nothing to do
        int k = 2; while (k < t.Count && !(t[k].Is("ADD") || t[k].Is("ALTER") || t[k].Is("DROP"))) k++;
        string table = Tr.Expr(t.GetRange(2, k - 2), this);
        if (t[k].Is("ADD"))
        {
            var defs = Tr.Args(t, k, t.Count);
            foreach (var d in defs) if (d.Count > 0) Exec($"ALTER TABLE {table} ADD COLUMN {ColumnDef(d).Item1}");
        }
        else if (t[k].Is("ALTER")) Exec($"ALTER TABLE {table} MODIFY COLUMN {ColumnDef(t.Skip(k + 2).ToList()).Item1}");
        else if (t[k].Is("DROP") && t[k + 1].Is("COLUMN")) Exec($"ALTER TABLE {table} DROP COLUMN `{t[k + 2].Text}`");
    }

    void Drop(List<Tok> t)
    {
        int k = 2; bool ifExists = false;
        if (k + 1 < t.Count && t[k].Is("IF") && t[k + 1].Is("EXISTS")) { ifExists = true; k += 2; }
        // DROP VIEW, FUNCTION, DATABASE and any other kind fall through and do nothing here, while
        // SQL Server drops the object.
        switch (t[1].Upper)
        {
            case "TABLE":
                var name = t[k].Text; var target = Tr.Expr(t.Skip(k).ToList(), this);
                if (name.StartsWith("#") && !name.StartsWith("##")) Exec($"DROP TEMPORARY TABLE {(ifExists ? "IF EXISTS " : "")}{target}");
                else Exec($"DROP TABLE {(ifExists ? "IF EXISTS " : "")}{target}");
                return;
            case "PROC": case "PROCEDURE":
                // Dropping a procedure that does not exist raises no error here, even without IF
                // EXISTS; SQL Server raises one.
                Exec($"DELETE FROM tsql_sys.procs WHERE db = {Tr.Lit(Database)} AND name = {Tr.Lit(t[k].Text)}"); return;
        }
    }

    // ---- procedures ----

    sealed class Proc { public string Name; public List<(string name, string type, List<Tok> def, bool output)> Params = new(); public Block Body; }

    void SaveProc(List<Tok> t, int k, bool replace)
    {
        string name = ProcName(t, ref k);
        var text = string.Join(" ", t.Select(x => x.ToString()));
        bool exists = Scalar($"SELECT 1 FROM tsql_sys.procs WHERE db = {Tr.Lit(Database.ToLowerInvariant())} AND name = {Tr.Lit(name.ToLowerInvariant())}") != null;
        if (exists && !replace) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        Exec($"REPLACE INTO tsql_sys.procs (db, name, body) VALUES ({Tr.Lit(Database.ToLowerInvariant())}, {Tr.Lit(name.ToLowerInvariant())}, {Tr.Lit(text)})");
    }

    static string ProcName(List<Tok> t, ref int k)
    {
        string name = t[k++].Text;
        while (k + 1 < t.Count && t[k].IsOp(".")) { name = t[k + 1].Text; k += 2; }
        return name;
    }

    Proc LoadProc(string name)
    {
        string db = Database;
        if (name.Contains('.')) { var p = name.Split('.'); name = p[^1]; if (p.Length >= 3 && p[0] != "") db = p[0]; }
        var body = Scalar($"SELECT body FROM tsql_sys.procs WHERE db = {Tr.Lit(db.ToLowerInvariant())} AND name = {Tr.Lit(name.ToLowerInvariant())}") as string;
        if (body == null) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var t = Lexer.Lex(body);
        int k = 1; if (t[k].Is("OR")) k += 2; k++;
        var proc = new Proc { Name = ProcName(t, ref k) };
        if (k < t.Count && t[k].IsOp("(")) k++;
        while (k < t.Count && !t[k].Is("AS"))
        {
            if (t[k].Kind == K.Var)
            {
                string pn = t[k++].Text; var type = new List<Tok>(); List<Tok> def = null; bool output = false;
                int d = 0;
                while (k < t.Count && !(d == 0 && (t[k].IsOp(",") || t[k].Is("AS") || t[k].IsOp("=") || t[k].Is("OUTPUT") || t[k].Is("OUT"))))
                { if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) { if (d == 0) break; d--; } type.Add(t[k++]); }
                if (k < t.Count && t[k].IsOp("=")) { k++; def = new List<Tok> { t[k++] }; if (def[0].IsOp("-")) def.Add(t[k++]); }
                if (k < t.Count && (t[k].Is("OUTPUT") || t[k].Is("OUT"))) { output = true; k++; }
                proc.Params.Add((pn, string.Join(" ", type.Select(x => x.Text)), def, output));
            }
            else k++;
        }
        proc.Body = Parser.Parse(t.Skip(k + 1).ToList());
        return proc;
    }

    // Runs a procedure with argument values by position or name; returns the return status and output values.
    public (int status, List<(int index, string name, object value)> outputs) CallProc(string name, List<(string name, object value, bool output)> args)
    {
        var proc = LoadProc(name);
        var saved = new Dictionary<string, object>();
        foreach (var p in proc.Params) saved[p.name] = vars.ContainsKey(p.name) ? GetVar(p.name) : null;
        var savedTypes = proc.Params.ToDictionary(p => p.name, p => vars.TryGetValue(p.name, out var ty) ? ty : null);
        for (int i = 0; i < proc.Params.Count; i++)
        {
            var p = proc.Params[i];
            var a = args.FirstOrDefault(x => string.Equals(x.name, p.name, StringComparison.OrdinalIgnoreCase));
            if (a.name == null && i < args.Count && args[i].name == null) a = args[i];
            vars[p.name] = p.type;
            // A parameter with neither an argument nor a default is silently set to NULL here,
            // while SQL Server refuses the call because the parameter was not supplied.
            if (a.name != null || (i < args.Count && args[i].name == null)) SetVar(p.name, a.value);
            else Exec($"SET {p.name} = {(p.def != null ? Tr.Expr(p.def, this) : "NULL")}");
        }
        int status = 0;
        procDepth++;
        try { Run(proc.Body); }
        catch (ReturnSignal r) { status = Convert.ToInt32(r.Value ?? 0); }
        finally { procDepth--; }
        var outputs = new List<(int, string, object)>();
        for (int i = 0; i < proc.Params.Count; i++) if (proc.Params[i].output) outputs.Add((i, proc.Params[i].name, GetVar(proc.Params[i].name)));
        foreach (var p in proc.Params)
        {
            if (savedTypes[p.name] == null) vars.Remove(p.name); else vars[p.name] = savedTypes[p.name];
            if (saved[p.name] != null) SetVar(p.name, saved[p.name]);
        }
        return (status, outputs);
    }

    void ExecStmt(List<Tok> t)
    {
        int k = 1;
        if (t[k].IsOp("("))
        {
            var sql = Convert.ToString(Scalar("SELECT " + Tr.Expr(t.GetRange(k + 1, Tr.Close(t, k) - k - 1), this)));
            // The dynamic batch shares the caller's variables here; in SQL Server, EXEC(string)
            // cannot see them.
            Run(Parser.Parse(sql)); return;
        }
        string name = t[k++].Text;
        while (k + 1 < t.Count && (t[k].IsOp(".") || t[k].IsOp(".."))) { name += "." + t[k + 1].Text; k += 2; }
        var args = new List<(string, object, bool)>(); var outVars = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var parts = Tr.Args(t, k - 1, t.Count);
        int pos = 0;
        foreach (var a in parts)
        {
            if (a.Count == 0) continue;
            string pn = null; var e = a;
            if (a.Count > 2 && a[0].Kind == K.Var && a[1].IsOp("=")) { pn = a[0].Text; e = a.Skip(2).ToList(); }
            bool output = e.Count > 1 && (e[^1].Is("OUTPUT") || e[^1].Is("OUT"));
            if (output) { e = e.Take(e.Count - 1).ToList(); outVars[pn ?? "#" + pos] = e[0].Text; }
            args.Add((pn, Scalar("SELECT " + Tr.Expr(e, this)), output));
            pos++;
        }
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var sql = Convert.ToString(args[0].Item2);
            // The parameter definition string (the second argument) is ignored, and the named
            // parameters stay declared in the calling batch afterwards; in SQL Server they exist
            // only inside the dynamic batch.
            foreach (var a in args.Skip(2)) if (a.Item1 != null) { vars[a.Item1] = ""; SetVar(a.Item1, a.Item2); }
            Run(Parser.Parse(sql)); return;
        }
        var (_, outputs) = CallProc(name, args);
        foreach (var o in outputs) if (outVars.TryGetValue(o.name, out var target) || outVars.TryGetValue("#" + o.index, out target)) SetVar(target, o.value);
    }
}
