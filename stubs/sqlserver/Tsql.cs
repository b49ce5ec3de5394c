// SQLite side of the SQL Server stand-in: one database file per catalog, the T-SQL rewriting for the
// constructs this project's statements use, and SQL Server column types for the result sets.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStub;

// T: i int, d decimal(P,S), f float, t datetime, b bit, s nvarchar(max)
class Col { public string Name; public char T; public int Len, P, S; }
class Res { public Col[] Cols; public List<object[]> Rows; public byte Cmd; public long Count; }

class Db : IDisposable
{
    readonly SqliteConnection c;
    readonly sqlite3 h;

    public Db(string dir, string catalog)
    {
        Directory.CreateDirectory(dir);
        c = new SqliteConnection("Pooling=False;Data Source=" + Path.Combine(dir, catalog.ToLowerInvariant() + ".db"));
        c.Open();
        c.CreateFunction<object, object, object>("tplus", Conv.Plus, true);
        c.CreateFunction<object, object>("len", v => Conv.N(v) is { } x ? (long)Conv.ToStr(x).TrimEnd(' ').Length : null, true);
        c.CreateFunction<object, object, object>("charindex", (a, b) => Conv.CharIndex(a, b, 1L), true);
        c.CreateFunction<object, object, object, object>("charindex", Conv.CharIndex, true);
        c.CreateFunction<object, object, object>("tsql_convert", (t, v) => Conv.Convert(t, v, null), true);
        c.CreateFunction<object, object, object, object>("tsql_convert", Conv.Convert, true);
        h = c.Handle;
        raw.sqlite3_busy_timeout(h, 10000);
    }

    public void Dispose() => c.Dispose();

    public void Run(string tsql, Dictionary<string, object> ps, List<Res> outp)
    {
        foreach (var (sql, cmd) in Tsql.Translate(tsql))
        {
            string rest = sql;
            while (rest.Trim().Length > 0)
            {
                if (raw.sqlite3_prepare_v2(h, rest, out sqlite3_stmt st, out string tail) != 0)
                    throw new Exception(raw.sqlite3_errmsg(h).utf8_to_string());
                rest = tail;
                if (st == null || st.IsInvalid) continue;
                using (st) outp.Add(Step(st, ps, cmd));
            }
        }
    }

    Res Step(sqlite3_stmt st, Dictionary<string, object> ps, byte cmd)
    {
        for (int i = 1; i <= raw.sqlite3_bind_parameter_count(st); i++)
        {
            string name = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
            if (!ps.TryGetValue(name, out var v))
                throw new Exception($"The parameterized query expects the parameter '{name}', which was not supplied.");
            switch (v)
            {
                case null: raw.sqlite3_bind_null(st, i); break;
                case string s: raw.sqlite3_bind_text(st, i, s); break;
                case bool b: raw.sqlite3_bind_int64(st, i, b ? 1 : 0); break;
                case double or float: raw.sqlite3_bind_double(st, i, System.Convert.ToDouble(v)); break;
                case decimal m: if (m == decimal.Truncate(m) && Math.Abs(m) < long.MaxValue) raw.sqlite3_bind_int64(st, i, (long)m); else raw.sqlite3_bind_double(st, i, (double)m); break;
                case DateTime d: raw.sqlite3_bind_text(st, i, Conv.Fmt(d)); break;
                case byte[] bs: raw.sqlite3_bind_blob(st, i, bs); break;
                default: raw.sqlite3_bind_int64(st, i, System.Convert.ToInt64(v)); break;
            }
        }
        int n = raw.sqlite3_column_count(st);
        var rows = new List<object[]>();
        int rc;
        while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
        {
            var row = new object[n];
            for (int i = 0; i < n; i++)
                row[i] = raw.sqlite3_column_type(st, i) switch
                {
                    raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
                    raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
                    raw.SQLITE_TEXT => raw.sqlite3_column_text(st, i).utf8_to_string(),
                    raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
                    _ => null,
                };
            rows.Add(row);
        }
        if (rc != raw.SQLITE_DONE) throw new Exception(raw.sqlite3_errmsg(h).utf8_to_string());
        if (n == 0) return new Res { Cmd = cmd, Count = cmd != 0 ? raw.sqlite3_changes(h) : 0 };
        var cols = new Col[n];
        for (int i = 0; i < n; i++)
            cols[i] = Conv.Type(raw.sqlite3_column_name(st, i).utf8_to_string(), raw.sqlite3_column_decltype(st, i).utf8_to_string(), rows, i);
        return new Res { Cols = cols, Rows = rows, Cmd = 0xC1, Count = rows.Count };
    }
}

static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static readonly Regex Canon = new(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");
    // Date texts read as datetimes: stored form, ISO, and 'dd-MMM-yyyy' as the programs write them.
    static readonly string[] DateForms = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "d-MMM-yyyy", "d-MMM-yyyy HH:mm:ss", "d-MMM-yyyy HH:mm", "d MMM yyyy" };

    public static object N(object v) => v is DBNull ? null : v;
    public static string Fmt(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
    public static DateTime? DateLit(string s) =>
        DateTime.TryParseExact(s.Trim(), DateForms, Inv, DateTimeStyles.None, out var d) ? d : null;

    // Result column type: declared type, else what the values are.
    public static Col Type(string name, string decl, List<object[]> rows, int i)
    {
        var c = new Col { Name = name ?? "", T = 's' };
        var vals = rows.Select(r => r[i]).Where(v => v != null).ToList();
        if (decl != null)
        {
            var d = decl.ToLowerInvariant().Replace("[", "").Replace("]", "").Replace("\"", "").Replace(" ", "");
            var b = d.Split('(')[0];
            var a = d.Contains('(') ? d[(d.IndexOf('(') + 1)..].TrimEnd(')').Split(',') : Array.Empty<string>();
            if (b.Contains("int"))
            {
                c.T = 'i'; c.Len = b == "bigint" ? 8 : b == "smallint" ? 2 : b == "tinyint" ? 1 : 4;
                if (c.Len < 8 && vals.Any(v => ToLong(v) is long l && (l > (1L << (c.Len * 8 - 1)) - 1 || l < -(1L << (c.Len * 8 - 1)))))
                    c.Len = vals.Any(v => ToLong(v) is long l && (l > int.MaxValue || l < int.MinValue)) ? 8 : 4;
            }
            else if (b is "decimal" or "numeric" or "money" or "smallmoney")
            {
                c.T = 'd';
                c.P = b == "money" ? 19 : b == "smallmoney" ? 10 : a.Length > 0 && int.TryParse(a[0], out var p) ? p : 18;
                c.S = b.Contains("money") ? 4 : a.Length > 1 && int.TryParse(a[1], out var s) ? s : 0;
            }
            else if (b is "float" or "double" or "real") { c.T = 'f'; c.Len = b == "real" ? 4 : 8; }
            else if (b.Contains("date")) c.T = 't';
            else if (b is "bit" or "boolean") c.T = 'b';
        }
        else if (vals.Count > 0 && vals.All(v => v is long))
        {
            c.T = 'i'; c.Len = vals.All(v => (long)v is >= int.MinValue and <= int.MaxValue) ? 4 : 8;
        }
        else if (vals.Count > 0 && vals.All(v => v is long || v is double d && Math.Abs(d) < 1e15))
        {
            c.T = 'd'; c.P = 38;
            c.S = Math.Min(18, vals.Max(v => ((decimal)System.Convert.ToDouble(v)).ToString(Inv).Split('.').ElementAtOrDefault(1)?.Length ?? 0));
        }
        else if (vals.Count > 0 && vals.All(v => v is double)) { c.T = 'f'; c.Len = 8; }
        else if (vals.Count > 0 && vals.All(v => v is string s && Canon.IsMatch(s))) c.T = 't';
        if (c.T == 'd') { if (c.P < c.S || c.P > 38) c.P = 38; c.Len = c.P <= 9 ? 5 : c.P <= 19 ? 9 : c.P <= 28 ? 13 : 17; }
        return c;
    }

    public static long? ToLong(object v) => v switch
    {
        long l => l,
        double d => (long)d,
        string s when long.TryParse(s.Trim(), NumberStyles.Integer, Inv, out var l) => l,
        string s when double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var d) => (long)d,
        string s when s.Trim().Length == 0 => 0,
        _ => null,
    };

    public static double? ToDbl(object v) => v switch
    {
        long l => l,
        double d => d,
        string s when double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var d) => d,
        string s when s.Trim().Length == 0 => 0,
        _ => null,
    };

    public static decimal? ToDec(object v) => v switch
    {
        long l => l,
        double d => (decimal)d,
        string s when decimal.TryParse(s.Trim(), NumberStyles.Float, Inv, out var m) => m,
        string s when s.Trim().Length == 0 => 0,
        _ => null,
    };

    public static DateTime? ToDt(object v) => v switch
    {
        string s when DateLit(s) is DateTime d => d,
        string s when DateTime.TryParse(s, Inv, DateTimeStyles.None, out var d) => d,
        long or double => new DateTime(1900, 1, 1).AddDays(System.Convert.ToDouble(v)),
        _ => null,
    };

    public static string ToStr(object v) => v switch
    {
        string s => s,
        double d => d.ToString(Inv),
        byte[] b => "0x" + System.Convert.ToHexString(b),
        _ => System.Convert.ToString(v, Inv),
    };

    // T-SQL '+': strings join, numbers add (a numeric string with a number adds, as in SQL Server).
    public static object Plus(object a, object b)
    {
        a = N(a); b = N(b);
        if (a == null || b == null) return null;
        if (a is string && b is string || a is byte[] || b is byte[]) return ToStr(a) + ToStr(b);
        if (a is long x && b is long y) return x + y;
        if (ToDbl(a) is double p && ToDbl(b) is double q)
            return (a is long || b is long) && p == Math.Floor(p) && q == Math.Floor(q) && Math.Abs(p + q) < 9e15 ? (object)(long)(p + q) : p + q;
        return ToStr(a) + ToStr(b);
    }

    public static object CharIndex(object find, object s, object start)
    {
        find = N(find); s = N(s);
        if (find == null || s == null) return null;
        int from = Math.Max(0, (int)(ToLong(N(start)) ?? 1) - 1);
        string t = ToStr(s);
        return from > t.Length ? 0L : (long)(t.IndexOf(ToStr(find), from, StringComparison.OrdinalIgnoreCase) + 1);
    }

    // CONVERT(type, value[, style]) and CAST(value AS type).
    public static object Convert(object type, object v, object style)
    {
        v = N(v);
        if (v == null) return null;
        string t = ToStr(type).ToLowerInvariant().Replace(" ", "");
        string b = t.Split('(')[0], a = t.Contains('(') ? t[(t.IndexOf('(') + 1)..].TrimEnd(')') : "";
        int st = (int)(ToLong(N(style)) ?? -1);
        switch (b)
        {
            case "varchar" or "nvarchar" or "char" or "nchar" or "text" or "ntext":
                string s = v is string sv && Canon.IsMatch(sv) ? DateText(DateLit(sv).Value, st) : ToStr(v);
                int n = int.TryParse(a, out var len) ? len : a == "max" ? int.MaxValue : 30;
                return s.Length > n ? s[..n] : s;
            case "int" or "bigint" or "smallint" or "tinyint": return ToLong(v);
            case "decimal" or "numeric" or "money" or "smallmoney":
                var parts = a.Split(',');
                int sc = b.Contains("money") ? 4 : parts.Length > 1 && int.TryParse(parts[1], out var x) ? x : 0;
                return ToDbl(v) is double d ? Math.Round(d, sc, MidpointRounding.AwayFromZero) : null;
            case "float" or "real": return ToDbl(v);
            case "bit": return ToLong(v) is long l ? (l != 0 ? 1L : 0L) : null;
            case "datetime" or "smalldatetime" or "datetime2" or "date":
                var dt = v is string ds && (st == 103 || st == 105) && DateTime.TryParseExact(ds.Trim(), new[] { "d/M/yyyy", "d-M-yyyy" }, Inv, DateTimeStyles.None, out var e) ? e : ToDt(v);
                return dt is DateTime r ? Fmt(b == "date" ? r.Date : r) : null;
            default: return v;
        }
    }

    static string DateText(DateTime d, int style) => style switch
    {
        112 => d.ToString("yyyyMMdd", Inv),
        103 => d.ToString("dd/MM/yyyy", Inv),
        101 => d.ToString("MM/dd/yyyy", Inv),
        105 => d.ToString("dd-MM-yyyy", Inv),
        106 => d.ToString("dd MMM yyyy", Inv),
        23 => d.ToString("yyyy-MM-dd", Inv),
        120 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
        121 => Fmt(d),
        108 => d.ToString("HH:mm:ss", Inv),
        _ => $"{d.ToString("MMM", Inv)} {d.Day,2} {d.Year} {(d.Hour % 12 == 0 ? 12 : d.Hour % 12),2}:{d.Minute:00}{(d.Hour < 12 ? "AM" : "PM")}",
    };
}

// Tokens: i identifier, q [quoted] identifier, s 'string', n number, o operator, r raw SQLite text.
record struct T(char K, string S);

static class Tsql
{
    static bool Is(T t, string w) => t.K == 'i' && t.S.Equals(w, StringComparison.OrdinalIgnoreCase);
    static bool Any(T t, params string[] ws) => t.K == 'i' && ws.Any(w => t.S.Equals(w, StringComparison.OrdinalIgnoreCase));
    static bool Op(T t, string o) => t.K == 'o' && t.S == o;
    static bool Id(T t) => t.K is 'i' or 'q';
    static readonly string[] Kw = { "select", "from", "where", "and", "or", "not", "then", "else", "when", "case", "on", "as", "in",
        "is", "like", "between", "set", "by", "having", "values", "distinct", "top", "limit", "join", "union", "all", "exists", "escape", "end" };
    static bool Word(T t) => t.K == 'i' && Kw.Any(w => t.S.Equals(w, StringComparison.OrdinalIgnoreCase));

    public static List<T> Lex(string s)
    {
        var r = new List<T>(); int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c is '\'' or '[' or '"')
            {
                char end = c == '[' ? ']' : c; var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == end) { if (i + 1 < n && s[i + 1] == end) { sb.Append(end); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new T(c == '\'' ? 's' : 'q', sb.ToString()));
                continue;
            }
            int b = i;
            if (char.IsDigit(c) || c == '.' && i + 1 < n && char.IsDigit(s[i + 1]))
            {
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '.' || (s[i] is '+' or '-') && (s[i - 1] is 'e' or 'E'))) i++;
                r.Add(new T('n', s[b..i]));
            }
            else if (char.IsLetter(c) || c is '_' or '@' or '#')
            {
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '@' or '#' or '$')) i++;
                r.Add(new T('i', s[b..i]));
            }
            else if (i + 1 < n && s.Substring(i, 2) is "<>" or "<=" or ">=" or "!=" or "||") { r.Add(new T('o', s.Substring(i, 2))); i += 2; }
            else { r.Add(new T('o', c.ToString())); i++; }
        }
        return r;
    }

    static int Close(List<T> ts, int open)
    {
        for (int d = 0, j = open; j < ts.Count; j++)
            if (Op(ts[j], "(")) d++;
            else if (Op(ts[j], ")") && --d == 0) return j;
        return ts.Count - 1;
    }

    static int Open(List<T> ts, int close)
    {
        for (int d = 0, j = close; j >= 0; j--)
            if (Op(ts[j], ")")) d++;
            else if (Op(ts[j], "(") && --d == 0) return j;
        return 0;
    }

    // Index of the first token at paren depth 0 that matches.
    static int Top(List<T> ts, Func<T, bool> f)
    {
        for (int d = 0, j = 0; j < ts.Count; j++)
        {
            if (d == 0 && f(ts[j])) return j;
            if (Op(ts[j], "(")) d++; else if (Op(ts[j], ")")) d--;
        }
        return -1;
    }

    // The batch as SQLite statements, with the DONE command code of each (SELECT C1, INSERT C3, DELETE C4, UPDATE C5).
    public static List<(string, byte)> Translate(string tsql)
    {
        var stmts = new List<List<T>>(); var cur = new List<T>(); int depth = 0;
        foreach (var t in Lex(tsql))
        {
            if (Op(t, "(")) depth++; else if (Op(t, ")")) depth--;
            if (depth == 0 && (Op(t, ";") || cur.Count > 0 && NewStatement(cur, t)))
            {
                stmts.Add(cur); cur = new List<T>();
                if (Op(t, ";")) continue;
            }
            cur.Add(t);
        }
        stmts.Add(cur);
        var res = new List<(string, byte)>();
        foreach (var ts in stmts)
        {
            if (ts.Count == 0 || Any(ts[0], "set", "use")) continue;
            Rewrite(ts);
            byte cmd = ts[0].S.ToUpperInvariant() switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 };
            res.Add((string.Join(" ", ts.Select(t => t.K switch
            {
                's' => "'" + t.S.Replace("'", "''") + "'",
                'q' => "[" + t.S + "]",
                _ => t.S,
            })), cmd));
        }
        return res;
    }

    // T-SQL needs no ';' between statements: start a new one where a statement keyword begins one.
    static bool NewStatement(List<T> cur, T t)
    {
        if (t.K != 'i') return false;
        string f = cur[0].S.ToUpperInvariant(), p = cur[^1].S.ToUpperInvariant(), w = t.S.ToUpperInvariant();
        if (w is "INSERT" or "DELETE" or "UPDATE" or "CREATE" or "DROP" or "ALTER" or "USE" or "DECLARE" or "EXEC" or "TRUNCATE")
            return p is not ("ON" or "INSTEAD" or "OF");
        if (w == "SET") return f != "UPDATE" && p is not ("DELETE" or "UPDATE");
        if (w == "SELECT")
            return p is not ("UNION" or "ALL" or "EXCEPT" or "INTERSECT" or "AS") &&
                   (f is "SELECT" or "UPDATE" or "DELETE" or "SET" or "USE" or "DROP" ||
                    f == "INSERT" && cur.Any(x => Any(x, "values", "select")));
        return false;
    }

    static void Rewrite(List<T> ts)
    {
        for (int i = 0; i < ts.Count; i++)
        {
            var t = ts[i];
            if (Id(t) && t.S.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < ts.Count && Op(ts[i + 1], ".")) { ts.RemoveRange(i--, 2); continue; }
            if (t.K == 's' && Conv.DateLit(t.S) is DateTime d) ts[i] = new T('s', Conv.Fmt(d));
            if (Is(t, "isnull")) ts[i] = new T('i', "ifnull");
            if (Is(t, "getdate") && i + 2 < ts.Count && Op(ts[i + 1], "(") && Op(ts[i + 2], ")"))
            {
                ts.RemoveRange(i + 1, 2);
                ts[i] = new T('r', "strftime('%Y-%m-%d %H:%M:%f','now','localtime')");
            }
        }
        // CONVERT(type, x[, style]) and CAST(x AS type) -> tsql_convert('type', x[, style])
        for (int i = 0; i + 1 < ts.Count; i++)
        {
            if (!Any(ts[i], "convert", "cast") || !Op(ts[i + 1], "(")) continue;
            int c = Close(ts, i + 1);
            var inner = ts.GetRange(i + 2, c - i - 2);
            bool cast = Is(ts[i], "cast");
            int k = Top(inner, x => cast ? Is(x, "as") : Op(x, ","));
            if (k < 0) continue;
            var ty = cast ? inner.Skip(k + 1) : inner.Take(k);
            var ex = cast ? inner.Take(k) : inner.Skip(k + 1);
            var rep = new List<T> { new('i', "tsql_convert"), new('o', "("), new('s', string.Concat(ty.Select(x => x.S))), new('o', ",") };
            rep.AddRange(ex.ToList()); rep.Add(new T('o', ")"));
            ts.RemoveRange(i, c - i + 1); ts.InsertRange(i, rep);
        }
        // SELECT [DISTINCT] TOP n ... -> SELECT ... LIMIT n (TOP n PERCENT is dropped)
        for (int i = 1; i < ts.Count - 1; i++)
        {
            if (!Is(ts[i], "top") || !Any(ts[i - 1], "select", "distinct", "all")) continue;
            int e = Op(ts[i + 1], "(") ? Close(ts, i + 1) : i + 1;
            string n = Op(ts[i + 1], "(") ? string.Concat(ts.GetRange(i + 2, e - i - 2).Select(x => x.S)) : ts[i + 1].S;
            bool pct = e + 1 < ts.Count && Is(ts[e + 1], "percent");
            ts.RemoveRange(i, (pct ? e + 1 : e) - i + 1);
            if (pct) continue;
            int k = i;
            for (int d = 0; k < ts.Count; k++)
                if (Op(ts[k], "(")) d++;
                else if (Op(ts[k], ")") && d-- == 0) break;
            ts.InsertRange(k, new[] { new T('i', "LIMIT"), new T('n', n) });
        }
        if (ts.Count > 1 && Any(ts[0], "create", "alter") && Is(ts[1], "table")) Table(ts);
        // '+' -> tplus(a, b), which joins strings and adds numbers
        for (int i; (i = ts.FindIndex(x => Op(x, "+"))) >= 0;)
        {
            int a = LeftStart(ts, i), b = RightEnd(ts, i);
            if (a < 0 || b < 0) { ts[i] = new T('r', "+"); continue; }
            var rep = new List<T> { new('i', "tplus"), new('o', "(") };
            rep.AddRange(ts.GetRange(a, i - a)); rep.Add(new T('o', ","));
            rep.AddRange(ts.GetRange(i + 1, b - i)); rep.Add(new T('o', ")"));
            ts.RemoveRange(a, b - a + 1); ts.InsertRange(a, rep);
        }
    }

    // CREATE/ALTER TABLE: case-insensitive text columns, IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, no storage clauses.
    static void Table(List<T> ts)
    {
        for (int i = 2; i < ts.Count; i++)
        {
            if (Any(ts[i], "clustered", "nonclustered")) { ts.RemoveAt(i--); continue; }
            if (Any(ts[i], "on", "textimage_on") && i + 1 < ts.Count && Id(ts[i + 1]) && ts[i + 1].S.Equals("primary", StringComparison.OrdinalIgnoreCase)) { ts.RemoveRange(i--, 2); continue; }
            if (Is(ts[i], "with") && i + 1 < ts.Count && Op(ts[i + 1], "(")) { ts.RemoveRange(i, Close(ts, i + 1) - i + 1); i--; continue; }
            if (!Id(ts[i]) || !Id(ts[i - 1]) || !(Op(ts[i - 2], "(") || Op(ts[i - 2], ",") || Any(ts[i - 2], "add", "column"))) continue;
            string ty = ts[i].S.ToLowerInvariant();
            if (Regex.IsMatch(ty, @"^\w+$")) ts[i] = new T('i', ts[i].S);
            if (ty is not ("char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname")) continue;
            int e = i;
            if (i + 1 < ts.Count && Op(ts[i + 1], "("))
            {
                e = Close(ts, i + 1);
                if (e == i + 3 && Is(ts[i + 2], "max")) { ts.RemoveRange(i + 1, 3); e = i; }
            }
            ts.Insert(e + 1, new T('r', "COLLATE NOCASE"));
        }
        int id = ts.FindIndex(x => Is(x, "identity"));
        if (id < 0) return;
        int s = id - 1;
        for (int d = 0; s > 0; s--)
            if (Op(ts[s], ")")) d++;
            else if (Op(ts[s], "(") && d-- == 0 || Op(ts[s], ",") && d == 0) break;
        int end = id + 1 < ts.Count && Op(ts[id + 1], "(") ? Close(ts, id + 1) + 1 : id + 1;
        ts.RemoveRange(s + 2, end - s - 2);
        ts.Insert(s + 2, new T('r', "INTEGER PRIMARY KEY AUTOINCREMENT"));
        for (int k = 0; k + 1 < ts.Count; k++)
        {
            if (!Is(ts[k], "primary") || !Is(ts[k + 1], "key")) continue;
            int b = k >= 2 && Is(ts[k - 2], "constraint") ? k - 2 : k;
            if (Op(ts[b - 1], ",") && k + 2 < ts.Count && Op(ts[k + 2], "(")) ts.RemoveRange(b - 1, Close(ts, k + 2) - b + 2);
            else ts.RemoveRange(b, k + 2 - b);
            k = b - 1;
        }
    }

    // Start of the operand left of ts[i]: primaries joined by * / % + - (left-associative).
    static int LeftStart(List<T> ts, int i)
    {
        int s = i > 0 ? PrimStart(ts, i - 1) : -1;
        while (s > 0 && ts[s - 1].K == 'o' && ts[s - 1].S is "*" or "/" or "%" or "-" or "||")
        {
            int s2 = s >= 2 ? PrimStart(ts, s - 2) : -1;
            if (s2 < 0) return ts[s - 1].S == "-" ? s - 1 : s;
            s = s2;
        }
        return s;
    }

    // End of the operand right of ts[i]: a primary and any * / % terms.
    static int RightEnd(List<T> ts, int i)
    {
        int j = i + 1;
        if (j < ts.Count && Op(ts[j], "-")) j++;
        int e = PrimEnd(ts, j);
        while (e >= 0 && e + 2 < ts.Count && ts[e + 1].K == 'o' && ts[e + 1].S is "*" or "/" or "%")
        {
            int e2 = PrimEnd(ts, e + 2);
            if (e2 < 0) break;
            e = e2;
        }
        return e;
    }

    static int PrimStart(List<T> ts, int j)
    {
        var t = ts[j];
        if (Op(t, ")")) { int o = Open(ts, j); return o > 0 && ts[o - 1].K == 'i' && !Word(ts[o - 1]) ? o - 1 : o; }
        if (Is(t, "end"))
        {
            for (int d = 0, k = j - 1; k >= 0; k--)
                if (Is(ts[k], "end")) d++;
                else if (Is(ts[k], "case") && d-- == 0) return k;
            return -1;
        }
        if (Id(t))
        {
            if (Word(t)) return -1;
            while (j >= 2 && Op(ts[j - 1], ".") && Id(ts[j - 2])) j -= 2;
            return j;
        }
        return t.K is 's' or 'n' || t.K == 'r' && t.S != "+" ? j : -1;
    }

    static int PrimEnd(List<T> ts, int j)
    {
        if (j >= ts.Count) return -1;
        var t = ts[j];
        if (Op(t, "(")) return Close(ts, j);
        if (Is(t, "case"))
        {
            for (int d = 0, k = j + 1; k < ts.Count; k++)
                if (Is(ts[k], "case")) d++;
                else if (Is(ts[k], "end") && d-- == 0) return k;
            return -1;
        }
        if (Id(t))
        {
            if (Word(t)) return -1;
            while (j + 2 < ts.Count && Op(ts[j + 1], ".") && Id(ts[j + 2])) j += 2;
            return j + 1 < ts.Count && Op(ts[j + 1], "(") ? Close(ts, j + 1) : j;
        }
        return t.K is 's' or 'n' || t.K == 'r' && t.S != "+" ? j : -1;
    }
}
