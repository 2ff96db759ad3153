// Stand-in for Microsoft SQL Server: the T-SQL lexer and the parser into statements and control flow.
using System.Text;

namespace SqlServerStandIn;

public enum K { Word, QId, Str, Num, Var, SysVar, Op, Bin }

public sealed class Tok
{
    public K Kind;
    public string Text;      // identifier / operator / literal value (unescaped for strings)
    public bool Unicode;     // N'..'
    public Tok(K kind, string text, bool unicode = false) { Kind = kind; Text = text; Unicode = unicode; }
    public bool Is(string word) => (Kind == K.Word) && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string op) => Kind == K.Op && Text == op;
    public string Upper => Text.ToUpperInvariant();
    public override string ToString() => Kind switch
    {
        K.Str => (Unicode ? "N'" : "'") + Text.Replace("'", "''") + "'",
        K.QId => "[" + Text + "]",
        _ => Text
    };
}

public static class Lexer
{
    public static List<Tok> Lex(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; r.Add(new Tok(K.Str, ReadQuoted(s, ref i, '\''), true)); continue; }
            if (c == '\'') { r.Add(new Tok(K.Str, ReadQuoted(s, ref i, '\''))); continue; }
            if (c == '[') { int e = i + 1; var sb = new StringBuilder(); while (e < n) { if (s[e] == ']') { if (e + 1 < n && s[e + 1] == ']') { sb.Append(']'); e += 2; continue; } break; } sb.Append(s[e++]); } i = e + 1; r.Add(new Tok(K.QId, sb.ToString())); continue; }
            if (c == '"') { r.Add(new Tok(K.QId, ReadQuoted(s, ref i, '"'))); continue; }
            if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X')) { int b = i; i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++; r.Add(new Tok(K.Bin, s.Substring(b + 2, i - b - 2))); continue; }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int b = i; while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+')) { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                r.Add(new Tok(K.Num, s.Substring(b, i - b))); continue;
            }
            if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
            {
                int b = i; i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                string w = s.Substring(b, i - b);
                r.Add(w.StartsWith("@@") ? new Tok(K.SysVar, w) : w.StartsWith("@") ? new Tok(K.Var, w) : new Tok(K.Word, w));
                continue;
            }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<=" or ">=" or "<>" or "!=" or "!<" or "!>" or "+=" or "-=" or "*=" or "/=" or "..") { r.Add(new Tok(K.Op, two)); i += 2; continue; }
            r.Add(new Tok(K.Op, c.ToString())); i++;
        }
        return r;
    }

    static string ReadQuoted(string s, ref int i, char q)
    {
        var sb = new StringBuilder(); i++;
        while (i < s.Length)
        {
            if (s[i] == q) { if (i + 1 < s.Length && s[i + 1] == q) { sb.Append(q); i += 2; continue; } i++; return sb.ToString(); }
            sb.Append(s[i++]);
        }
        return sb.ToString();
    }
}

public abstract class Stmt { }
public sealed class Block : Stmt { public List<Stmt> Body = new(); }
public sealed class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
public sealed class WhileStmt : Stmt { public List<Tok> Cond; public Stmt Body; }
public sealed class Simple : Stmt { public List<Tok> T; public string Verb => T[0].Kind == K.Word ? T[0].Upper : ""; }
public sealed class Control : Stmt { public string Word; }   // BREAK / CONTINUE

public sealed class Parser
{
    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT","INSERT","UPDATE","DELETE","IF","WHILE","BEGIN","END","ELSE","DECLARE","SET","EXEC","EXECUTE","CREATE","DROP",
        "ALTER","TRUNCATE","OPEN","FETCH","CLOSE","DEALLOCATE","RETURN","PRINT","RAISERROR","COMMIT","ROLLBACK","USE","GO","BREAK","CONTINUE"
    };
    readonly List<Tok> t; int i;
    Parser(List<Tok> toks) { t = toks; }

    public static Block Parse(string sql) => Parse(Lexer.Lex(sql));
    public static Block Parse(List<Tok> toks)
    {
        var p = new Parser(toks); var b = new Block();
        while (p.i < p.t.Count) { var s = p.Statement(); if (s != null) b.Body.Add(s); }
        return b;
    }

    bool At(string w, int k = 0) => i + k < t.Count && t[i + k].Is(w);

    Stmt Statement()
    {
        if (t[i].IsOp(";") || At("GO")) { i++; return null; }
        if (At("IF")) { i++; var s = new IfStmt { Cond = Until(true) }; s.Then = Body(); while (i < t.Count && t[i].IsOp(";")) i++; if (At("ELSE")) { i++; s.Else = Body(); } return s; }
        if (At("WHILE")) { i++; return new WhileStmt { Cond = Until(true), Body = Body() }; }
        if (At("BEGIN") && !(At("TRAN", 1) || At("TRANSACTION", 1) || At("DISTRIBUTED", 1)))
        {
            i++;
            var b = new Block();
            while (i < t.Count && !At("END")) { var s = Statement(); if (s != null) b.Body.Add(s); }
            i++;
            return b;
        }
        if (At("BREAK") || At("CONTINUE")) return new Control { Word = t[i++].Upper };
        if (At("END") || At("ELSE")) { i++; return null; }   // stray
        var first = t[i].Upper;
        if (first == "CREATE" || first == "ALTER")
        {
            int k = i + 1; if (k < t.Count && t[k].Is("OR")) k += 2;
            if (k < t.Count && (t[k].Is("PROC") || t[k].Is("PROCEDURE")))
            {
                int e = i; while (e < t.Count && !t[e].Is("GO")) e++;
                var s = new Simple { T = t.GetRange(i, e - i) }; i = e; return s;
            }
        }
        return new Simple { T = Until(false) };
    }

    Stmt Body() { while (i < t.Count && t[i].IsOp(";")) i++; return i < t.Count ? Statement() ?? new Block() : new Block(); }

    // Reads tokens up to the start of the next statement (cond: a condition of IF / WHILE).
    List<Tok> Until(bool cond)
    {
        int b = i, depth = 0, cases = 0;
        bool sawSet = false, sawSelect = false, sawValues = false;
        string verb = t[i].Kind == K.Word ? t[i].Upper : "";
        if (!cond) i++;
        while (i < t.Count)
        {
            var x = t[i];
            if (x.IsOp("(")) depth++;
            else if (x.IsOp(")")) depth--;
            else if (depth == 0 && x.IsOp(";")) break;
            else if (x.Is("CASE")) cases++;
            else if (depth == 0 && x.Kind == K.Word && Starts.Contains(x.Text))
            {
                string u = x.Upper; var prev = i > b ? t[i - 1] : null;
                if (cases > 0 && (u == "END" || u == "ELSE")) { if (u == "END") cases--; i++; continue; }
                if (cond) break;
                bool part = u switch
                {
                    "SELECT" => prev != null && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("FOR") || prev.Is("AS"))
                                || (verb == "INSERT" && !sawSelect && !sawValues),
                    "SET" => verb == "UPDATE" && !sawSet,
                    "EXEC" or "EXECUTE" => verb == "INSERT" && !sawSelect && !sawValues,
                    "UPDATE" or "DELETE" => prev != null && prev.Is("ON"),
                    _ => false
                };
                if (!part) break;
                if (u == "SET") sawSet = true;
                if (u == "SELECT") sawSelect = true;
            }
            else if (x.Is("VALUES")) sawValues = true;
            i++;
        }
        return t.GetRange(b, i - b);
    }
}
