// Stand-in for Microsoft SQL Server: translation of T-SQL expressions and statements into MariaDB SQL.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

/// <summary>
/// Turns T-SQL token lists into MariaDB SQL text. Expr first rewrites ORDER BY after a UNION, then
/// moves TOP to a LIMIT. An Emitter then walks the tokens: it turns '+' chains with a string
/// operand into CONCAT, maps multi-part names, system views and functions, and asks IScope about
/// variables, system variables and the current database.
/// </summary>
public interface IScope
{
    bool IsTableVar(string name);
    bool IsCharVar(string name);
    string SysVar(string name);
    string Database { get; }
}

public static class Tr
{
    static readonly HashSet<string> StringFuncs = new(StringComparer.OrdinalIgnoreCase)
    { "REPLACE", "LTRIM", "RTRIM", "LEFT", "RIGHT", "SUBSTRING", "UPPER", "LOWER", "CHAR", "NCHAR", "SPACE", "DATENAME", "STR" };
    static readonly HashSet<string> Breakers = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT","FROM","WHERE","AND","OR","NOT","ON","AS","THEN","ELSE","WHEN","CASE","END","IS","LIKE","IN","BETWEEN","SET","VALUES",
        "ORDER","BY","GROUP","HAVING","UNION","ALL","INTO","JOIN","INNER","LEFT","RIGHT","OUTER","CROSS","DISTINCT","TOP","EXISTS","ASC","DESC","RETURN","IF","WHILE"
    };
    static readonly Regex DateLit = new(@"^(\d{4})(\d{2})(\d{2}) +(\d{1,2}):(\d{2})(:(\d{2})(\.\d+)?)?$");

    public static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    // 'yyyyMMdd HH:mm[:ss[.fff]]' is read by SQL Server as a date; MariaDB needs the dashes there (a bare 'yyyyMMdd' it reads itself).
    public static string DateString(string s)
    {
        var m = DateLit.Match(s.Trim());
        if (!m.Success) return s;
        return $"{m.Groups[1].Value}-{m.Groups[2].Value}-{m.Groups[3].Value} {int.Parse(m.Groups[4].Value):00}:{m.Groups[5].Value}:{(m.Groups[7].Success ? m.Groups[7].Value : "00")}{m.Groups[8].Value}";
    }

    public static string Unit(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "YEAR", "qq" or "q" or "quarter" => "QUARTER", "mm" or "m" or "month" => "MONTH",
        "dd" or "d" or "day" or "dy" or "y" or "dayofyear" => "DAY", "wk" or "ww" or "week" => "WEEK", "hh" or "hour" => "HOUR",
        "mi" or "n" or "minute" => "MINUTE", "ss" or "s" or "second" => "SECOND", "ms" or "millisecond" => "MICROSECOND",
        "dw" or "weekday" => "WEEKDAY", _ => p.ToUpperInvariant()
    };

    // MariaDB column or cast type for a T-SQL type given as tokens (e.g. NVARCHAR ( 20 )).
    public static string Type(List<Tok> t, bool cast)
    {
        string name = t.Count > 0 ? t[0].Text.ToLowerInvariant() : "";
        var args = t.Where(x => x.Kind == K.Num || x.Is("MAX")).Select(x => x.Text).ToList();
        bool max = args.Count > 0 && args[0].Equals("max", StringComparison.OrdinalIgnoreCase);
        string a0 = args.Count > 0 && !max ? args[0] : null;
        if (cast)
            return name switch
            {
                "nvarchar" or "varchar" or "nchar" or "char" or "ntext" or "text" or "sysname" => a0 != null ? $"CHAR({a0})" : "CHAR",
                "int" or "smallint" or "tinyint" or "bigint" or "bit" => "SIGNED",
                "float" or "real" => "DOUBLE",
                "decimal" or "numeric" => args.Count >= 2 ? $"DECIMAL({args[0]},{args[1]})" : a0 != null ? $"DECIMAL({a0})" : "DECIMAL(18,0)",
                "money" or "smallmoney" => "DECIMAL(19,4)",
                "datetime" or "datetime2" or "smalldatetime" => "DATETIME(3)",
                "date" => "DATE", "time" => "TIME",
                "varbinary" or "binary" or "image" => "BINARY",
                _ => "CHAR"
            };
        return name switch
        {
            "nvarchar" or "varchar" or "sysname" => max || a0 == null ? (name == "sysname" ? "VARCHAR(128)" : "LONGTEXT") : int.Parse(a0) > 4000 ? "LONGTEXT" : $"VARCHAR({a0})",
            "nchar" or "char" => $"CHAR({a0 ?? "1"})",
            "ntext" or "text" or "xml" => "LONGTEXT",
            "int" => "INT", "smallint" => "SMALLINT", "tinyint" => "TINYINT UNSIGNED", "bigint" => "BIGINT", "bit" => "TINYINT(1)",
            "float" => "DOUBLE", "real" => "FLOAT",
            "decimal" or "numeric" => args.Count >= 2 ? $"DECIMAL({args[0]},{args[1]})" : a0 != null ? $"DECIMAL({a0},0)" : "DECIMAL(18,0)",
            "money" => "DECIMAL(19,4)", "smallmoney" => "DECIMAL(10,4)",
            "datetime" or "datetime2" => "DATETIME(3)", "smalldatetime" => "DATETIME", "date" => "DATE", "time" => "TIME(3)",
            "varbinary" or "binary" or "image" => "LONGBLOB",
            "uniqueidentifier" => "CHAR(36)",
            _ => name.ToUpperInvariant()
        };
    }

    public static int Close(List<Tok> t, int open)
    {
        int d = 0;
        for (int k = open; k < t.Count; k++)
        {
            if (t[k].IsOp("(")) d++;
            else if (t[k].IsOp(")") && --d == 0) return k;
        }
        return t.Count - 1;
    }

    public static List<List<Tok>> Args(List<Tok> t, int open, int close)
    {
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        for (int k = open + 1; k < close; k++)
        {
            var x = t[k];
            if (x.IsOp("(")) d++; else if (x.IsOp(")")) d--;
            if (d == 0 && x.IsOp(",")) { r.Add(cur); cur = new List<Tok>(); continue; }
            cur.Add(x);
        }
        if (cur.Count > 0 || r.Count > 0) r.Add(cur);
        return r;
    }

    public static string Expr(List<Tok> t, IScope sc) => new Emitter(sc).Run(Top(UnionOrder(t)));

    // After a UNION, ORDER BY T.col means the result's column col (MariaDB refuses the table name there, 1250), and it may
    // name a column of the first SELECT by its source (InvoiceID AS DocID ... ORDER BY InvoiceID), as SQL Server allows;
    // MariaDB knows only the output name, so such a name becomes the alias.
    static List<Tok> UnionOrder(List<Tok> t)
    {
        int d = 0, union = -1, order = -1, from = -1;
        for (int k = 0; k < t.Count; k++)
        {
            if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
            else if (d == 0 && t[k].Is("FROM") && from < 0) from = k;
            else if (d == 0 && t[k].Is("UNION") && union < 0) union = k;
            else if (d == 0 && t[k].Is("ORDER") && union >= 0) order = k;
        }
        if (order < 0 || from < 0 || !t[0].Is("SELECT")) return t;
        var r = new List<Tok>(t);
        for (int j = r.Count - 3; j > order; j--) if (r[j].Kind is K.Word or K.QId && r[j + 1].IsOp(".") && r[j + 2].Kind is K.Word or K.QId) r.RemoveRange(j, 2);
        var alias = new Dictionary<string, Tok>(StringComparer.OrdinalIgnoreCase);
        for (int k = 2; k < from - 1; k++)
            if (t[k].Is("AS") && (t[k - 1].Kind is K.Word or K.QId) && (k + 2 == from || t[k + 2].IsOp(","))) alias.TryAdd(t[k - 1].Text, t[k + 1]);
        for (int k = order + 2; k < r.Count; k++)
            if ((r[k].Kind is K.Word or K.QId) && alias.TryGetValue(r[k].Text, out var a) && !alias.Values.Any(v => v.Text.Equals(r[k].Text, StringComparison.OrdinalIgnoreCase))) r[k] = a;
        return r;
    }

    // Moves TOP n of each SELECT (and UPDATE / DELETE) to a LIMIT at the end of its scope.
    static List<Tok> Top(List<Tok> t)
    {
        if (!t.Any(x => x.Is("TOP"))) return t;
        var r = new List<Tok>(t);
        for (int k = 0; k < r.Count; k++)
        {
            if (!(r[k].Is("SELECT") || r[k].Is("UPDATE") || r[k].Is("DELETE"))) continue;
            int p = k + 1; if (p < r.Count && (r[p].Is("DISTINCT") || r[p].Is("ALL"))) p++;
            if (p >= r.Count || !r[p].Is("TOP")) continue;
            List<Tok> n; int after;
            if (r[p + 1].IsOp("(")) { int c = Close(r, p + 1); n = r.GetRange(p + 2, c - p - 2); after = c + 1; }
            else { n = new List<Tok> { r[p + 1] }; after = p + 2; }
            // PERCENT is dropped, so TOP 10 PERCENT becomes LIMIT 10 rows rather than ten percent
            // of them.
            if (after < r.Count && r[after].Is("PERCENT")) after++;
            r.RemoveRange(p, after - p);
            // the end of this select: a closing parenthesis of its level, a UNION, FOR, or the end
            int d = 0, e = k + 1; bool union = k > 0 && (r[k - 1].Is("UNION") || r[k - 1].Is("ALL")), wrap = false;
            for (; e < r.Count; e++)
            {
                if (r[e].IsOp("(")) d++;
                else if (r[e].IsOp(")")) { if (d == 0) break; d--; }
                else if (d == 0 && (r[e].Is("UNION") || r[e].Is("EXCEPT") || r[e].Is("INTERSECT"))) { wrap = true; break; }
                else if (d == 0 && r[e].Is("FOR")) break;
                else if (d == 0 && union && r[e].Is("ORDER")) break;
            }
            wrap |= union;
            var lim = new List<Tok> { new Tok(K.Word, "LIMIT") }; lim.AddRange(n);
            if (wrap) lim.Add(new Tok(K.Op, ")"));
            r.InsertRange(e, lim);
            if (wrap) r.Insert(k, new Tok(K.Op, "(")); 
            if (wrap) k++;
        }
        return r;
    }

    sealed class Emitter
    {
        readonly IScope sc; readonly StringBuilder sb = new();
        public Emitter(IScope s) { sc = s; }

        public string Run(List<Tok> t) { Group(t, 0, t.Count); return sb.ToString(); }

        void W(string s) { if (sb.Length > 0 && !char.IsWhiteSpace(sb[^1]) && sb[^1] != '(' && s != ")" && s != "," && s != "." && !(sb[^1] == '.')) sb.Append(' '); sb.Append(s); }

        // A run of tokens; '+' chains with a string operand become CONCAT.
        void Group(List<Tok> t, int b, int e)
        {
            int k = b;
            while (k < e)
            {
                // find the extent of a segment without breakers, at depth 0
                int s = k, d = 0, plus = 0;
                while (k < e)
                {
                    var x = t[k];
                    if (x.IsOp("(")) d++;
                    else if (x.IsOp(")")) d--;
                    else if (d == 0 && (x.IsOp(",") || x.IsOp("=") || x.IsOp("<") || x.IsOp(">") || x.IsOp("<=") || x.IsOp(">=") || x.IsOp("<>") || x.IsOp("!=") || x.IsOp(";") || x.IsOp(":=") || (x.Kind == K.Word && Breakers.Contains(x.Text)))) break;
                    else if (d == 0 && x.IsOp("+")) plus++;
                    k++;
                }
                if (plus > 0 && k > s) Segment(t, s, k); else Items(t, s, k);
                if (k < e) { Item(t, ref k); }
            }
        }

        void Segment(List<Tok> t, int b, int e)
        {
            var terms = new List<(int, int)>(); int d = 0, s = b; bool minus = false;
            for (int k = b; k < e; k++)
            {
                if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
                else if (d == 0 && t[k].IsOp("+") && k > s) { terms.Add((s, k)); s = k + 1; }
                else if (d == 0 && t[k].IsOp("-") && k > s) minus = true;
            }
            terms.Add((s, e));
            if (minus || !terms.Any(x => Stringy(t, x.Item1, x.Item2))) { Items(t, b, e); return; }
            W("CONCAT("); bool first = true;
            foreach (var (x, y) in terms) { if (!first) sb.Append(", "); first = false; Items(t, x, y); }
            sb.Append(')');
        }

        bool Stringy(List<Tok> t, int b, int e)
        {
            if (e - b == 1) return t[b].Kind == K.Str || (t[b].Kind == K.Var && sc.IsCharVar(t[b].Text));
            var f = t[b];
            if (f.Kind != K.Word || e - b < 3 || !t[b + 1].IsOp("(")) return false;
            if (StringFuncs.Contains(f.Text)) return true;
            if (f.Is("CONVERT")) return t[b + 2].Kind == K.Word && t[b + 2].Text.ToLowerInvariant().Contains("char");
            if (f.Is("CAST")) return t.Skip(b).Take(e - b).Any(x => x.Kind == K.Word && x.Text.ToLowerInvariant().Contains("char"));
            if (f.Is("ISNULL") || f.Is("COALESCE")) return Args(t, b + 1, Close(t, b + 1)).Any(a => a.Count > 0 && Stringy(a, 0, a.Count));
            return false;
        }

        void Items(List<Tok> t, int b, int e) { int k = b; while (k < e) Item(t, ref k); }

        void Item(List<Tok> t, ref int k)
        {
            var x = t[k];
            switch (x.Kind)
            {
                case K.Str: W(Lit(DateString(x.Text))); k++; return;
                case K.Num: W(x.Text); k++; return;
                case K.Bin: W("X'" + x.Text + "'"); k++; return;
                case K.SysVar: W(sc.SysVar(x.Text)); k++; return;
                case K.Var: W(sc.IsTableVar(x.Text) ? "`" + x.Text + "`" : x.Text); k++; return;
                case K.Op:
                    if (x.IsOp("(")) { int c = Close(t, k); W("("); Group(t, k + 1, c); sb.Append(')'); k = c + 1; return; }
                    W(x.Text == "!<" ? ">=" : x.Text == "!>" ? "<=" : x.Text); k++; return;
            }
            if (x.Kind == K.Word && k + 1 < t.Count && t[k + 1].IsOp("(") && Func(t, ref k)) return;
            Name(t, ref k);
        }

        // Multi-part names: [db].[dbo].[t], db..t, dbo.t, #temp, ##global, sys.* and INFORMATION_SCHEMA.
        void Name(List<Tok> t, ref int k)
        {
            var parts = new List<Tok> { t[k] }; int j = k + 1; bool dd = false;
            while (j + 1 < t.Count && (t[j].IsOp(".") || t[j].IsOp("..")) && (t[j + 1].Kind == K.Word || t[j + 1].Kind == K.QId || t[j + 1].IsOp("*")))
            { if (t[j].IsOp("..")) { dd = true; parts.Add(new Tok(K.Word, "dbo")); } parts.Add(t[j + 1]); j += 2; }
            k = j;
            if (parts.Count == 1)
            {
                var p = parts[0];
                if (p.Kind == K.QId) { W(Q(p.Text)); return; }
                if (p.Text.StartsWith("##")) { W("`tempdb`." + Q(p.Text)); return; }
                if (p.Text.StartsWith("#")) { W(Q(p.Text)); return; }
                if (p.Is("sysdatabases")) { W(SysView("sysdatabases")); return; }
                W(Word(p.Text)); return;
            }
            string first = parts[0].Text.ToLowerInvariant();
            if (parts.Count == 2 && first == "sys") { W(SysView(parts[1].Text)); return; }
            if (parts.Count == 2 && first == "information_schema") { W($"(SELECT * FROM information_schema.{parts[1].Text.ToUpperInvariant()} WHERE TABLE_SCHEMA = DATABASE()) AS {Q(parts[1].Text)}"); return; }
            if (parts[^1].Is("sysdatabases")) { W(SysView("sysdatabases")); return; }
            if (parts.Count >= 3) parts = parts.Skip(parts.Count - 3).ToList();
            if (parts.Count == 3) { if (parts[2].Text.StartsWith("##")) { W("`tempdb`." + Q(parts[2].Text)); return; } W(Q(parts[0].Text) + "." + Q(parts[2].Text)); return; }
            if (first == "dbo" && parts.Count == 2) { W(Q(parts[1].Text)); return; }
            // A two-part name whose schema is not dbo is emitted as it stands, and MariaDB reads
            // its first part as a database name.
            W(string.Join(".", parts.Select(p => p.IsOp("*") ? "*" : Q(p.Text))));
        }

        static string Word(string w) => w.ToUpperInvariant() switch
        {
            "GETDATE" => "NOW(3)",
            _ => w
        };

        static string Q(string s) => "`" + s.Replace("`", "``") + "`";

        static string SysView(string v) => v.ToLowerInvariant() switch
        {
            "databases" or "sysdatabases" => "(SELECT SCHEMA_NAME AS name, 0 AS database_id, 150 AS compatibility_level FROM information_schema.SCHEMATA) AS `" + v + "`",
            "database_scoped_configurations" => "(SELECT 'LEGACY_CARDINALITY_ESTIMATION' AS name, 0 AS value, 1 AS is_value_default) AS `database_scoped_configurations`",
            _ => "sys_" + v
        };

        bool Func(List<Tok> t, ref int k)
        {
            string f = t[k].Upper; int c = Close(t, k + 1); var a = Args(t, k + 1, c);
            string A(int i) => i < a.Count ? Expr(a[i], sc) : "NULL";
            string r;
            switch (f)
            {
                case "GETDATE": case "CURRENT_TIMESTAMP": r = "NOW(3)"; break;
                case "ISNULL": r = $"IFNULL({A(0)}, {A(1)})"; break;
                case "LEN": r = $"CHAR_LENGTH(RTRIM({A(0)}))"; break;
                case "DATALENGTH": r = $"OCTET_LENGTH({A(0)})"; break;
                case "NEWID": r = "UUID()"; break;
                case "DB_NAME": r = "DATABASE()"; break;
                case "IIF": r = $"IF({A(0)}, {A(1)}, {A(2)})"; break;
                // Accepts only an optionally signed run of digits with at most one point. SQL
                // Server's ISNUMERIC also returns 1 for forms such as '1e5' or '$12'.
                case "ISNUMERIC": r = $"(IFNULL(TRIM({A(0)}), '') REGEXP '^[-+]?[0-9]*[.]?[0-9]+$')"; break;
                case "ISDATE": r = $"({ToDate(A(0))} IS NOT NULL)"; break;
                case "SERVERPROPERTY": r = Lit(ServerProperty(a[0].Count > 0 ? a[0][0].Text : "")); break;
                case "OBJECT_ID": r = ObjectId(a[0].Count > 0 ? a[0][0].Text : ""); break;
                case "DATEADD": r = $"TIMESTAMPADD({Unit(a[0][0].Text)}, {A(1)}, {ToDate(A(2))})"; break;
                case "DATEDIFF": r = DateDiff(Unit(a[0][0].Text), ToDate(A(1)), ToDate(A(2))); break;
                case "DATEPART": { var u = Unit(a[0][0].Text); r = u == "WEEKDAY" ? $"DAYOFWEEK({ToDate(A(1))})" : $"EXTRACT({u} FROM {ToDate(A(1))})"; } break;
                case "CONVERT":
                    {
                        var style = a.Count > 2 ? a[2].FirstOrDefault()?.Text : null;
                        r = Convert(a[0], A(1), style);
                    }
                    break;
                case "CAST":
                    {
                        var inner = t.GetRange(k + 2, c - k - 2); int asAt = -1, d = 0;
                        for (int i = 0; i < inner.Count; i++) { if (inner[i].IsOp("(")) d++; else if (inner[i].IsOp(")")) d--; else if (d == 0 && inner[i].Is("AS")) asAt = i; }
                        r = Convert(inner.Skip(asAt + 1).ToList(), Expr(inner.Take(asAt).ToList(), sc), null);
                    }
                    break;
                default:
                    if (sc.IsTableVar(t[k].Text) || t[k].Kind != K.Word) return false;
                    r = null; break;
            }
            if (r == null)
            {
                // a function MariaDB knows under the same name, or a table name followed by a column list
                Name(t, ref k); int cc = Close(t, k); sb.Append('('); Group(t, k + 1, cc); sb.Append(')'); k = cc + 1; return true;
            }
            W(r); k = c + 1; return true;
        }

        static string ToDate(string e) => e.StartsWith("'") ? $"CAST({e} AS DATETIME(3))" : e;

        /// <summary>
        /// WEEK, QUARTER and the other units fall to TIMESTAMPDIFF, which counts whole intervals.
        /// SQL Server counts boundaries crossed, so results such as DATEDIFF(week, ...) can differ
        /// by one.
        /// </summary>
        static string DateDiff(string u, string a, string b) => u switch
        {
            "YEAR" => $"(YEAR({b}) - YEAR({a}))",
            "MONTH" => $"((YEAR({b}) * 12 + MONTH({b})) - (YEAR({a}) * 12 + MONTH({a})))",
            "DAY" => $"DATEDIFF({b}, {a})",
            "HOUR" => $"TIMESTAMPDIFF(HOUR, DATE_FORMAT({a}, '%Y-%m-%d %H:00:00'), DATE_FORMAT({b}, '%Y-%m-%d %H:00:00'))",
            "MINUTE" => $"TIMESTAMPDIFF(MINUTE, DATE_FORMAT({a}, '%Y-%m-%d %H:%i:00'), DATE_FORMAT({b}, '%Y-%m-%d %H:%i:00'))",
            "SECOND" => $"TIMESTAMPDIFF(SECOND, DATE_FORMAT({a}, '%Y-%m-%d %H:%i:%s'), DATE_FORMAT({b}, '%Y-%m-%d %H:%i:%s'))",
            _ => $"TIMESTAMPDIFF({u}, {a}, {b})"
        };

        string Convert(List<Tok> type, string e, string style)
        {
            string n = type.Count > 0 ? type[0].Text.ToLowerInvariant() : "";
            if (n.StartsWith("datetime") || n == "smalldatetime" || n == "date")
            {
                var d = $"COALESCE(CAST({e} AS DATETIME(3)), STR_TO_DATE({e}, '%Y%m%d %H:%i:%s'), STR_TO_DATE({e}, '%d/%m/%Y %H:%i:%s'), STR_TO_DATE({e}, '%d/%m/%Y'))";
                return n == "date" ? $"CAST({d} AS DATE)" : d;
            }
            if (n.Contains("char") && style != null)
            {
                // Styles outside this list fall back to the ISO form, whereas SQL Server supports
                // many more styles and rejects unknown ones.
                var fmt = style switch { "120" or "20" => "%Y-%m-%d %H:%i:%s", "121" or "21" => "%Y-%m-%d %H:%i:%s.%f", "112" => "%Y%m%d", "103" => "%d/%m/%Y", "104" => "%d.%m.%Y", "108" => "%H:%i:%s", "101" => "%m/%d/%Y", _ => "%Y-%m-%d %H:%i:%s" };
                return $"DATE_FORMAT({e}, '{fmt}')";
            }
            if (n == "bit") return $"(({e}) <> 0)";
            return $"CAST({e} AS {Type(type, true)})";
        }

        /// <summary>
        /// Only ProductVersion is answered, with a fixed value. Every other property yields an
        /// empty string, where SQL Server gives its value or NULL.
        /// </summary>
        static string ServerProperty(string p) => p.ToLowerInvariant() == "productversion" ? "15.0.2000.5" : "";

        string ObjectId(string name)
        {
            var parts = name.Replace("[", "").Replace("]", "").Split('.');
            string obj = parts[^1], db = parts.Length >= 3 && parts[0] != "" ? parts[0] : null;
            if (obj.StartsWith("##")) db = "tempdb";
            string schema = db != null ? Lit(db) : "DATABASE()";
            if (obj.StartsWith("#") && !obj.StartsWith("##"))
                return $"(SELECT 1 FROM information_schema.TEMPORARY_TABLES WHERE TABLE_NAME = {Lit(obj)} LIMIT 1)";
            // Yields 1 when the table or procedure exists and NULL otherwise, never the object's
            // id. Any object type argument is ignored.
            return $"(SELECT 1 FROM information_schema.TABLES WHERE TABLE_SCHEMA = {schema} AND TABLE_NAME = {Lit(obj)} UNION SELECT 1 FROM tsql_sys.procs WHERE db = {schema} AND name = {Lit(obj)} LIMIT 1)";
        }
    }
}
