// Stand-in for SQL Server for this project's tests and runs: turns the T-SQL that the project
// (and EF6 / SqlClient) sends into SQLite statements: tokens, statement splitting, and rewrites of
// the T-SQL forms that SQLite lacks (TOP, DELETE/UPDATE ... FROM, string +, CAST/CONVERT, ...).
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

enum TK { Word, Ident, Str, Num, Param, SysVar, Op, Blob }

sealed class Tok
{
    public TK K;
    public string T;
    public Tok(TK k, string t) { K = k; T = t; }
    public bool Is(string w) => K == TK.Word && string.Equals(T, w, StringComparison.OrdinalIgnoreCase);
    public bool IsAny(params string[] ws) => K == TK.Word && ws.Any(w => string.Equals(T, w, StringComparison.OrdinalIgnoreCase));
    public bool IsOp(string o) => K == TK.Op && T == o;
    public bool IsName => K is TK.Word or TK.Ident;
    public string Upper => T.ToUpperInvariant();
    public override string ToString() => Render();

    public string Render() => K switch
    {
        TK.Ident => "\"" + T.Replace("\"", "\"\"") + "\"",
        TK.Str => "'" + T.Replace("'", "''") + "'",
        TK.Param => T.ToLowerInvariant(),
        TK.Blob => "X'" + T + "'",
        _ => T,
    };

    public static Tok W(string w) => new(TK.Word, w);
    public static Tok O(string o) => new(TK.Op, o);
    public static Tok S(string s) => new(TK.Str, s);
    public static Tok I(string s) => new(TK.Ident, s);
}

static class Sql
{
    public static List<Tok> Tokenize(string s)
    {
        var r = new List<Tok>();
        int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2, StringComparison.Ordinal); i = e < 0 ? n : e + 2; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'' || c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : c;
                var sb = new StringBuilder();
                i++;
                while (true)
                {
                    if (i >= n) throw new SqlError(105, 15, $"Unclosed quotation mark after the character string '{sb}'.");
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(c == '\'' ? TK.Str : TK.Ident, sb.ToString()));
                continue;
            }
            if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X'))
            {
                int st = i += 2;
                while (i < n && Uri.IsHexDigit(s[i])) i++;
                r.Add(new Tok(TK.Blob, s[st..i])); continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int st = i;
                while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+'))
                { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                r.Add(new Tok(TK.Num, s[st..i])); continue;
            }
            if (c == '@')
            {
                int st = i; bool sys = i + 1 < n && s[i + 1] == '@';
                i += sys ? 2 : 1;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '#' or '$' or '@')) i++;
                r.Add(new Tok(sys ? TK.SysVar : TK.Param, s[st..i])); continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '#')
            {
                int st = i;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '#' or '$')) i++;
                r.Add(new Tok(TK.Word, s[st..i])); continue;
            }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<>" or "!=" or ">=" or "<=" or "||" or "!<" or "!>") { r.Add(Tok.O(two)); i += 2; continue; }
            r.Add(Tok.O(c.ToString()));
            i++;
        }
        return r;
    }

    public static string Render(IEnumerable<Tok> t) => string.Join(" ", t.Select(x => x.Render()));

    static readonly string[] StatementStarts = { "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "SET", "DECLARE", "USE", "BEGIN", "COMMIT", "ROLLBACK", "IF", "ELSE", "EXEC", "EXECUTE", "PRINT", "TRUNCATE", "RESTORE", "BACKUP", "WHILE", "RETURN", "GRANT" };

    /// <summary>Splits a batch into statements at ';' and at statement keywords (T-SQL needs no separator).</summary>
    public static List<List<Tok>> Split(List<Tok> t)
    {
        var res = new List<List<Tok>>();
        var cur = new List<Tok>();
        int depth = 0, cases = 0;
        foreach (var k in t)
        {
            if (k.IsOp("(")) depth++;
            else if (k.IsOp(")")) depth--;
            else if (k.Is("CASE")) cases++;
            else if (k.Is("END") && cases > 0) cases--;
            if (depth == 0 && k.IsOp(";")) { if (cur.Count > 0) res.Add(cur); cur = new List<Tok>(); continue; }
            if (depth == 0 && cases == 0 && cur.Count > 0 && k.K == TK.Word && StatementStarts.Contains(k.Upper) && StartsNew(cur, k))
            {
                res.Add(cur); cur = new List<Tok>();
            }
            cur.Add(k);
        }
        if (cur.Count > 0) res.Add(cur);
        return res;
    }

    static bool StartsNew(List<Tok> cur, Tok k)
    {
        var prev = cur[^1];
        var first = cur[0];
        string u = k.Upper;
        if (prev.IsAny("UNION", "ALL", "EXCEPT", "INTERSECT", "ELSE", "ON")) return false;
        if (u is "IF" or "ELSE") return true;
        if (first.Is("ALTER") && u is "ALTER" or "DROP" or "SET" or "ROLLBACK") return false;
        if (first.Is("CREATE") && u is "SET") return false;
        if (u == "SET" && (first.Is("UPDATE") || prev.IsAny("DELETE", "UPDATE"))) return false;
        if (u == "SELECT" && first.Is("INSERT") && !cur.Any(x => x.IsAny("VALUES", "SELECT"))) return false;
        if (u == "BEGIN" && first.Is("BEGIN")) return false;
        return true;
    }

    public static int MatchParen(List<Tok> t, int open)
    {
        int d = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].IsOp("(")) d++;
            else if (t[i].IsOp(")") && --d == 0) return i;
        }
        throw new SqlError(102, 15, "Incorrect syntax near '('.");
    }

    public static int MatchParenBack(List<Tok> t, int close)
    {
        int d = 0;
        for (int i = close; i >= 0; i--)
        {
            if (t[i].IsOp(")")) d++;
            else if (t[i].IsOp("(") && --d == 0) return i;
        }
        throw new SqlError(102, 15, "Incorrect syntax near ')'.");
    }

    /// <summary>Index of the first token at depth 0 (relative to start) that satisfies the test, or -1.</summary>
    public static int FindTop(List<Tok> t, int start, Func<Tok, bool> test, int end = -1)
    {
        int d = 0;
        if (end < 0) end = t.Count;
        for (int i = start; i < end; i++)
        {
            if (d == 0 && test(t[i])) return i;
            if (t[i].IsOp("(")) d++;
            else if (t[i].IsOp(")")) d--;
        }
        return -1;
    }

    /// <summary>Splits tokens at commas of depth 0.</summary>
    public static List<List<Tok>> SplitCommas(List<Tok> t)
    {
        var res = new List<List<Tok>> { new() };
        int d = 0;
        foreach (var k in t)
        {
            if (k.IsOp("(")) d++;
            else if (k.IsOp(")")) d--;
            if (d == 0 && k.IsOp(",")) { res.Add(new()); continue; }
            res[^1].Add(k);
        }
        return res;
    }

    public static string Near(List<Tok> t, int i) => i < t.Count ? t[i].T : t.Count > 0 ? t[^1].T : "";
    public static SqlError Syntax(List<Tok> t, int i) => new(102, 15, $"Incorrect syntax near '{Near(t, i)}'.");
}

/// <summary>Rewrites of expressions and queries; one per statement, with the session's knowledge of
/// text columns and parameter values.</summary>
sealed class Rewriter
{
    readonly Func<string, bool> isTextColumn;
    readonly IDictionary<string, object> prms;
    public Rewriter(Func<string, bool> isTextColumn, IDictionary<string, object> prms) { this.isTextColumn = isTextColumn; this.prms = prms; }

    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase) { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "PAGLOCK", "XLOCK", "READCOMMITTED", "SERIALIZABLE", "REPEATABLEREAD" };
    static readonly HashSet<string> Sys = new(StringComparer.OrdinalIgnoreCase) { "databases", "tables", "sysdatabases", "sysfiles", "objects" };

    /// <summary>The general rewrite of a statement's tokens.</summary>
    public List<Tok> Rewrite(List<Tok> src)
    {
        var t = new List<Tok>(src.Count);
        for (int i = 0; i < src.Count; i++)
        {
            var k = src[i];
            Tok Nx(int o) => i + o < src.Count ? src[i + o] : new Tok(TK.Op, "");
            // [dbo]. and master.. / master.dbo. / master.sys. prefixes
            if (k.IsName && k.T.Equals("dbo", StringComparison.OrdinalIgnoreCase) && Nx(1).IsOp(".")) { i++; continue; }
            if (k.IsName && k.T.Equals("master", StringComparison.OrdinalIgnoreCase) && Nx(1).IsOp("."))
            {
                i++;
                if (Nx(1).IsOp(".")) i++;
                else if (Nx(1).IsName && Nx(2).IsOp(".") && Nx(1).T.Equals("dbo", StringComparison.OrdinalIgnoreCase)) i += 2;
                continue;
            }
            if (k.IsName && k.T.Equals("sys", StringComparison.OrdinalIgnoreCase) && Nx(1).IsOp(".") && Nx(2).IsName && Sys.Contains(Nx(2).T))
            { t.Add(Tok.W("sys_" + Nx(2).T.ToLowerInvariant())); i += 2; continue; }
            if (k.IsName && k.T.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) && Nx(1).IsOp(".") && Nx(2).IsName)
            { t.Add(Tok.W("information_schema_" + Nx(2).T.ToLowerInvariant())); i += 2; continue; }
            if (k.K == TK.SysVar)
            {
                string v = k.T[2..].ToUpperInvariant();
                if (v == "ROWCOUNT") { t.Add(Tok.W("changes")); t.Add(Tok.O("(")); t.Add(Tok.O(")")); }
                else if (v == "IDENTITY") { t.Add(Tok.W("last_insert_rowid")); t.Add(Tok.O("(")); t.Add(Tok.O(")")); }
                else { t.Add(Tok.W("tsql_var")); t.Add(Tok.O("(")); t.Add(Tok.S(v)); t.Add(Tok.O(")")); }
                continue;
            }
            if (k.Is("scope_identity") && Nx(1).IsOp("(")) { t.Add(Tok.W("last_insert_rowid")); continue; }
            if (k.Is("ISNULL") && Nx(1).IsOp("(")) { t.Add(Tok.W("ifnull")); continue; }
            if (k.Is("WITH") && Nx(1).IsOp("(") && Nx(2).IsName && Hints.Contains(Nx(2).T))
            { i = Sql.MatchParen(src, i + 1); continue; }
            if (k.IsOp("(") && Nx(1).IsName && Hints.Contains(Nx(1).T) && Nx(2).IsOp(")") && t.Count > 0 && t[^1].IsName) { i += 2; continue; }
            if (k.IsAny("DATEADD", "DATEDIFF", "DATEPART", "DATENAME") && Nx(1).IsOp("(") && Nx(2).IsName && Nx(3).IsOp(","))
            { t.Add(k); t.Add(Nx(1)); t.Add(Tok.S(Nx(2).T.ToLowerInvariant())); i += 2; continue; }
            t.Add(k);
        }
        Convert(t);
        Cast(t);
        Top(t);
        SelectAliases(t);
        Concat(t);
        return t;
    }

    static string TypeText(List<Tok> t, int a, int b) => string.Concat(t.Skip(a).Take(b - a).Select(x => x.T)).ToLowerInvariant();

    // CONVERT(type, expr [, style]) -> tsql_convert('type', expr [, style])
    static void Convert(List<Tok> t)
    {
        for (int i = t.Count - 2; i >= 0; i--)
        {
            if (!(t[i].Is("CONVERT") && t[i + 1].IsOp("("))) continue;
            int close = Sql.MatchParen(t, i + 1);
            int comma = Sql.FindTop(t, i + 2, x => x.IsOp(","), close);
            if (comma < 0) throw Sql.Syntax(t, i);
            string type = TypeText(t, i + 2, comma);
            t.RemoveRange(i + 2, comma - (i + 2));
            t.Insert(i + 2, Tok.S(type));
            t[i] = Tok.W("tsql_convert");
        }
    }

    // CAST(expr AS type) -> tsql_convert('type', expr)
    static void Cast(List<Tok> t)
    {
        for (int i = t.Count - 2; i >= 0; i--)
        {
            if (!(t[i].Is("CAST") && t[i + 1].IsOp("("))) continue;
            int close = Sql.MatchParen(t, i + 1);
            int asAt = -1;
            for (int j = i + 2; j < close; j = j + 1)
            {
                if (t[j].IsOp("(")) { j = Sql.MatchParen(t, j); continue; }
                if (t[j].Is("AS")) asAt = j;
            }
            if (asAt < 0) throw Sql.Syntax(t, close);
            string type = TypeText(t, asAt + 1, close);
            var expr = t.GetRange(i + 2, asAt - (i + 2));
            var rep = new List<Tok> { Tok.W("tsql_convert"), Tok.O("("), Tok.S(type), Tok.O(",") };
            rep.AddRange(expr);
            rep.Add(Tok.O(")"));
            t.RemoveRange(i, close - i + 1);
            t.InsertRange(i, rep);
        }
    }

    static int[] Depths(List<Tok> t)
    {
        var d = new int[t.Count];
        int cur = 0;
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].IsOp(")")) cur--;
            d[i] = cur;
            if (t[i].IsOp("(")) cur++;
        }
        return d;
    }

    /// <summary>End (exclusive) of the SELECT that starts at index s.</summary>
    static int SelectEnd(List<Tok> t, int s)
    {
        int d = 0;
        for (int i = s + 1; i < t.Count; i++)
        {
            if (t[i].IsOp("(")) d++;
            else if (t[i].IsOp(")")) { if (d == 0) return i; d--; }
            else if (d == 0 && t[i].IsAny("UNION", "EXCEPT", "INTERSECT")) return i;
        }
        return t.Count;
    }

    // SELECT [DISTINCT] TOP n / TOP (n) ... -> ... LIMIT n
    static void Top(List<Tok> t)
    {
        for (int i = t.Count - 1; i >= 1; i--)
        {
            if (!t[i].Is("TOP")) continue;
            int s = i - 1;
            if (t[s].IsAny("DISTINCT", "ALL")) s--;
            if (s < 0 || !t[s].Is("SELECT")) continue;
            List<Tok> n;
            int after;
            if (i + 1 < t.Count && t[i + 1].IsOp("("))
            {
                int c = Sql.MatchParen(t, i + 1);
                n = t.GetRange(i + 1, c - i);
                after = c + 1;
            }
            else if (i + 1 < t.Count && t[i + 1].K is TK.Num or TK.Param) { n = new List<Tok> { t[i + 1] }; after = i + 2; }
            else throw Sql.Syntax(t, i);
            if (after < t.Count && t[after].IsAny("PERCENT", "WITH")) throw new SqlError(102, 15, $"Incorrect syntax near '{t[after].T}'. (TOP ... {t[after].T} is not supported by the SQL Server stand-in)");
            t.RemoveRange(i, after - i);
            int end = SelectEnd(t, s);
            var lim = new List<Tok> { Tok.W("LIMIT") };
            lim.AddRange(n);
            t.InsertRange(end, lim);
        }
    }

    // SELECT alias = expr -> SELECT expr AS alias
    static void SelectAliases(List<Tok> t)
    {
        for (int s = 0; s < t.Count; s++)
        {
            if (!t[s].Is("SELECT")) continue;
            int a = s + 1;
            if (a < t.Count && t[a].IsAny("DISTINCT", "ALL")) a++;
            int end = SelectEnd(t, s);
            int from = Sql.FindTop(t, a, x => x.IsAny("FROM", "INTO", "WHERE", "GROUP", "ORDER", "LIMIT", "HAVING"), end);
            if (from < 0) from = end;
            var items = new List<(int a, int b)>();
            int st = a, d = 0;
            for (int i = a; i < from; i++)
            {
                if (t[i].IsOp("(")) d++;
                else if (t[i].IsOp(")")) d--;
                else if (d == 0 && t[i].IsOp(",")) { items.Add((st, i)); st = i + 1; }
            }
            items.Add((st, from));
            for (int k = items.Count - 1; k >= 0; k--)
            {
                var (ia, ib) = items[k];
                if (ib - ia >= 3 && t[ia].IsName && t[ia + 1].IsOp("="))
                {
                    var alias = t[ia];
                    var expr = t.GetRange(ia + 2, ib - ia - 2);
                    t.RemoveRange(ia, ib - ia);
                    expr.Add(Tok.W("AS")); expr.Add(alias);
                    t.InsertRange(ia, expr);
                }
            }
        }
    }

    static readonly HashSet<string> TextFuncs = new(StringComparer.OrdinalIgnoreCase) { "substring", "substr", "upper", "lower", "ltrim", "rtrim", "trim", "replace", "db_name", "newid" };
    static readonly HashSet<string> NotOperand = new(StringComparer.OrdinalIgnoreCase) { "SELECT", "WHERE", "AND", "OR", "NOT", "ON", "SET", "WHEN", "THEN", "ELSE", "CASE", "LIKE", "IN", "BETWEEN", "IS", "AS", "FROM", "BY", "RETURN" };

    bool AtomText(Tok k) => k.K switch
    {
        TK.Str => true,
        TK.Param => prms != null && prms.TryGetValue(k.T.ToLowerInvariant(), out var v) && v is string,
        TK.Word or TK.Ident => !NotOperand.Contains(k.T) && isTextColumn(k.T),
        _ => false,
    };

    bool GroupText(List<Tok> t, int a, int b) // tokens a..b inclusive, no outer parens
    {
        if (Sql.FindTop(t, a, x => x.IsOp("||"), b + 1) >= 0) return true;
        if (a == b) return AtomText(t[a]);
        if (b - a == 2 && t[a + 1].IsOp(".")) return AtomText(t[b]);
        if (t[a].K == TK.Word && a + 1 <= b && t[a + 1].IsOp("(")) return FuncText(t, a);
        return false;
    }

    bool FuncText(List<Tok> t, int f)
    {
        string n = t[f].T;
        if (TextFuncs.Contains(n)) return true;
        if (n.Equals("tsql_convert", StringComparison.OrdinalIgnoreCase) && f + 2 < t.Count && t[f + 2].K == TK.Str)
            return t[f + 2].T.Contains("char") || t[f + 2].T.Contains("text");
        if (n.Equals("ifnull", StringComparison.OrdinalIgnoreCase) || n.Equals("coalesce", StringComparison.OrdinalIgnoreCase))
        {
            int c = Sql.MatchParen(t, f + 1);
            var args = Sql.SplitCommas(t.GetRange(f + 2, c - f - 2));
            return args.Any(a => a.Count > 0 && GroupText(a, 0, a.Count - 1));
        }
        return false;
    }

    bool LeftText(List<Tok> t, int i)
    {
        int j = i - 1;
        if (j < 0) return false;
        if (t[j].IsOp(")"))
        {
            int o = Sql.MatchParenBack(t, j);
            if (o > 0 && t[o - 1].K == TK.Word && !NotOperand.Contains(t[o - 1].T)) return FuncText(t, o - 1);
            return o + 1 <= j - 1 && GroupText(t, o + 1, j - 1);
        }
        return AtomText(t[j]);
    }

    bool RightText(List<Tok> t, int i)
    {
        int j = i + 1;
        if (j >= t.Count) return false;
        if (t[j].IsOp("(")) { int c = Sql.MatchParen(t, j); return j + 1 <= c - 1 && GroupText(t, j + 1, c - 1); }
        if (t[j].K == TK.Word && j + 1 < t.Count && t[j + 1].IsOp("(")) return FuncText(t, j);
        if (t[j].IsName && j + 2 < t.Count && t[j + 1].IsOp(".")) return AtomText(t[j + 2]);
        return AtomText(t[j]);
    }

    // string + string -> ||, innermost first
    void Concat(List<Tok> t)
    {
        var d = Depths(t);
        var plus = Enumerable.Range(0, t.Count).Where(i => t[i].IsOp("+")).OrderByDescending(i => d[i]).ThenBy(i => i).ToList();
        foreach (int i in plus)
        {
            if (i == 0 || t[i - 1].K == TK.Op && !t[i - 1].IsOp(")")) continue; // unary
            if (LeftText(t, i) || RightText(t, i)) t[i] = Tok.O("||");
        }
    }
}
