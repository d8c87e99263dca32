// Stand-in for Microsoft SQL Server, part 2: turns the T-SQL that the project's code sends into
// MariaDB SQL. Only the common forms are handled: [names], N'..' literals, GETDATE, ISNULL, LEN,
// CHARINDEX, NEWID, SCOPE_IDENTITY/@@IDENTITY, TOP n, table hints, DATEADD/DATEDIFF/DATEPART,
// CONVERT/CAST types, PATINDEX, '..' + x concatenation, INSERT/DELETE .. OUTPUT, a CTE of TOP n rows
// deleted with OUTPUT, SELECT .. WHERE without FROM,
// and the column types and IDENTITY of CREATE/ALTER TABLE.
using System.Text;

namespace TdsServer;

public class Tok
{
    public string T;   // text
    public char K;     // w word, q quoted name, s string, n number, v variable, o operator, x generated
    public bool Sp;    // whitespace before
    public Tok(string t, char k, bool sp) { T = t; K = k; Sp = sp; }
    public bool Is(string s) => (K == 'w' || K == 'x' || K == 'o') && string.Equals(T, s, StringComparison.OrdinalIgnoreCase);
}

public static class Translator
{
    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase)
    { "nolock", "holdlock", "xlock", "updlock", "rowlock", "readpast", "tablock", "tablockx", "paglock", "readuncommitted", "readcommitted", "serializable", "repeatableread", "nowait", "noexpand" };
    // Words that MariaDB reserves and SQL Server does not, so the code may use them as names.
    static readonly HashSet<string> MyReserved = new(StringComparer.OrdinalIgnoreCase)
    { "key", "keys", "interval", "range", "lines", "lock", "long", "match", "mod", "div", "read", "write", "release", "repeat", "require", "schema", "separator", "show", "signal", "spatial", "starting", "undo", "unsigned", "usage", "change", "condition", "dual", "force", "generated", "kill", "leave", "limit", "linear", "loop", "maxvalue", "out", "purge", "rename", "specific", "trailing", "both", "leading", "call", "each", "optimize", "delayed", "iterate", "regexp", "rlike", "xor", "zerofill", "rows", "returning", "numeric" };

    /// <summary>
    /// LAST_INSERT_ID is per connection and not limited to a scope, as SCOPE_IDENTITY is in SQL
    /// Server. After a multi-row insert it gives the first generated value, whereas SQL Server
    /// gives the last one.
    /// </summary>
    const string Identity = "CAST(LAST_INSERT_ID() AS DECIMAL(38,0))";

    public static List<Tok> Tokenize(string sql)
    {
        var r = new List<Tok>();
        int i = 0, n = sql.Length;
        bool sp = false;
        while (i < n)
        {
            char c = sql[i];
            if (char.IsWhiteSpace(c)) { sp = true; i++; continue; }
            if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; sp = true; continue; }
            if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int e = sql.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; sp = true; continue; }
            int s = i;
            if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; c = '\''; s = i; }
            if (c == '\'')
            {
                var b = new StringBuilder();
                i++;
                while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { b.Append('\''); i += 2; continue; } i++; break; } b.Append(sql[i]); i++; }
                r.Add(new Tok(Quote(b.ToString()), 's', sp));
            }
            else if (c == '[' || c == '"' || c == '`')
            {
                char close = c == '[' ? ']' : c;
                int e = sql.IndexOf(close, i + 1); if (e < 0) e = n;
                r.Add(new Tok("`" + sql.Substring(i + 1, e - i - 1).Replace("`", "``") + "`", 'q', sp));
                i = Math.Min(n, e + 1);
            }
            else if (char.IsLetter(c) || c == '_' || c == '#')
            {
                while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#')) i++;
                r.Add(new Tok(sql.Substring(s, i - s), 'w', sp));
            }
            else if (c == '@')
            {
                i++; if (i < n && sql[i] == '@') i++;
                while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '$' || sql[i] == '#')) i++;
                r.Add(new Tok(sql.Substring(s, i - s), 'v', sp));
            }
            else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
            {
                while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '.')) i++;
                r.Add(new Tok(sql.Substring(s, i - s), 'n', sp));
            }
            else
            {
                string two = i + 1 < n ? sql.Substring(i, 2) : "";
                if (two is "<=" or ">=" or "<>" or "!=" or "!<" or "!>") { r.Add(new Tok(two, 'o', sp)); i += 2; }
                else { r.Add(new Tok(c.ToString(), 'o', sp)); i++; }
            }
            sp = false;
        }
        return r;
    }

    public static string Quote(string s) => "'" + s.Replace("\\", "\\\\").Replace("'", "''") + "'";

    public static string Join(List<Tok> t)
    {
        var b = new StringBuilder();
        foreach (var k in t) { if (b.Length > 0 && k.Sp) b.Append(' '); b.Append(k.T); }
        return b.ToString();
    }

    /// <summary>Splits a batch at GO lines and top-level semicolons into token lists.</summary>
    public static List<List<Tok>> Split(string sql)
    {
        var all = new List<List<Tok>>();
        foreach (var part in System.Text.RegularExpressions.Regex.Split(sql, @"^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase))
        {
            var cur = new List<Tok>();
            foreach (var t in Tokenize(part))
            {
                if (t.Is(";")) { if (cur.Count > 0) all.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(t);
            }
            if (cur.Count > 0) all.Add(cur);
        }
        return all;
    }

    static int Match(List<Tok> t, int open)
    {
        int d = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Is("(")) d++;
            else if (t[i].Is(")")) { d--; if (d == 0) return i; }
        }
        return t.Count - 1;
    }

    static int MatchBack(List<Tok> t, int close)
    {
        int d = 0;
        for (int i = close; i >= 0; i--)
        {
            if (t[i].Is(")")) d++;
            else if (t[i].Is("(")) { d--; if (d == 0) return i; }
        }
        return 0;
    }

    /// <summary>Splits the tokens between parentheses open..close into comma-separated arguments.</summary>
    static List<List<Tok>> Args(List<Tok> t, int open, int close)
    {
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        for (int i = open + 1; i < close; i++)
        {
            if (t[i].Is("(")) d++; else if (t[i].Is(")")) d--;
            if (d == 0 && t[i].Is(",")) { r.Add(cur); cur = new List<Tok>(); } else cur.Add(t[i]);
        }
        r.Add(cur);
        return r;
    }

    static Tok X(string s, bool sp = false) => new Tok(s, 'x', sp);
    static List<Tok> Xs(string s, bool sp) { var l = Tokenize(s); foreach (var k in l) if (k.K == 'w') k.K = 'x'; if (l.Count > 0) l[0].Sp = sp; return l; }

    static string Unit(string part) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => "YEAR",
        "quarter" or "qq" or "q" => "QUARTER",
        "month" or "mm" or "m" => "MONTH",
        "dayofyear" or "dy" or "y" => "DAY",
        "day" or "dd" or "d" or "weekday" or "dw" or "w" => "DAY",
        "week" or "wk" or "ww" => "WEEK",
        "hour" or "hh" => "HOUR",
        "minute" or "mi" or "n" => "MINUTE",
        "second" or "ss" or "s" => "SECOND",
        "millisecond" or "ms" => "MICROSECOND",
        _ => part.ToUpperInvariant()
    };

    /// <summary>Maps a T-SQL type (tokens) to a MariaDB column type, or a CAST target when cast is true.</summary>
    static string MapType(List<Tok> ty, bool cast)
    {
        string name = ty.Count > 0 ? ty[0].T.Trim('`').ToLowerInvariant() : "";
        string args = ty.Count > 1 ? Join(ty.GetRange(1, ty.Count - 1)).Replace(" ", "") : "";
        bool max = args.Equals("(max)", StringComparison.OrdinalIgnoreCase);
        // In this stub, CAST to bit becomes UNSIGNED, so 5 stays 5, unlike SQL Server, which gives
        // 1. A varchar target with no length is not limited, unlike SQL Server, which then cuts
        // the value to 30 characters.
        if (cast)
            return name switch
            {
                "varchar" or "nvarchar" or "char" or "nchar" or "text" or "ntext" or "sysname" => max || args == "" ? "CHAR" : "CHAR" + args,
                "int" or "integer" or "smallint" or "tinyint" or "bigint" => "SIGNED",
                "bit" => "UNSIGNED",
                "money" => "DECIMAL(19,4)",
                "smallmoney" => "DECIMAL(10,4)",
                "float" or "real" => "DOUBLE",
                "numeric" or "decimal" => "DECIMAL" + (args == "" ? "(18,0)" : args),
                "datetime" or "smalldatetime" => "DATETIME(3)",
                "datetime2" => "DATETIME(6)",
                "uniqueidentifier" => "CHAR(36)",
                "varbinary" or "binary" or "image" => "BINARY",
                _ => Join(ty)
            };
        // A numeric or decimal column with no precision keeps MariaDB's default of (10,0), unlike
        // SQL Server's (18,0). A smalldatetime column keeps its seconds, unlike SQL Server, which
        // rounds to the minute.
        return name switch
        {
            "nvarchar" or "varchar" or "sysname" => max ? "LONGTEXT" : "VARCHAR" + (args == "" ? (name == "sysname" ? "(128)" : "(1)") : args),
            "nchar" => "CHAR" + args,
            "ntext" or "text" or "xml" => "LONGTEXT",
            "image" => "LONGBLOB",
            "varbinary" => max ? "LONGBLOB" : "VARBINARY" + (args == "" ? "(1)" : args),
            "uniqueidentifier" => "CHAR(36)",
            "money" => "DECIMAL(19,4)",
            "smallmoney" => "DECIMAL(10,4)",
            "bit" => "TINYINT(1)",
            "datetime" => "DATETIME(3)",
            "datetime2" => "DATETIME(6)",
            "smalldatetime" => "DATETIME",
            "float" => "DOUBLE",
            "real" => "FLOAT",
            "numeric" => "DECIMAL" + args,
            "rowversion" or "timestamp" => "BINARY(8)",
            _ => Join(ty)
        };
    }

    /// <summary>Translates one statement. Returns the MariaDB text.</summary>
    public static string Translate(List<Tok> src)
    {
        var t = new List<Tok>(src);
        CteDelete(t);
        // Names that MariaDB reserves become quoted names; dbo. and db..table lose the schema part.
        for (int i = 0; i < t.Count; i++)
        {
            var k = t[i];
            if (k.K == 'w' && MyReserved.Contains(k.T) && !(i + 1 < t.Count && t[i + 1].Is("(") && !k.Is("key"))
                && !(k.Is("key") && i > 0 && (t[i - 1].Is("primary") || t[i - 1].Is("foreign") || t[i - 1].Is("unique"))))
                t[i] = new Tok("`" + k.T + "`", 'q', k.Sp);
            if ((k.K == 'w' || k.K == 'q') && k.T.Trim('`').Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < t.Count && t[i + 1].Is("."))
            { bool sp = k.Sp; t.RemoveRange(i, 2); if (i < t.Count) t[i].Sp = sp; i--; continue; }
            if (k.Is(".") && i + 1 < t.Count && t[i + 1].Is(".")) { t.RemoveAt(i + 1); }
        }
        bool ddl = t.Count > 1 && (t[0].Is("create") || t[0].Is("alter")) && t[1].Is("table");
        var extra = ddl ? Ddl(t) : new List<string>();
        // A unique index (SQL Server error 2601) is told apart from a unique constraint (2627) by its comment.
        if (t.Count > 2 && t[0].Is("create") && !t[1].Is("table")) t.RemoveAll(k => k.Is("clustered") || k.Is("nonclustered"));
        if (t.Count > 2 && t[0].Is("create") && t[1].Is("unique") && !t[2].Is("table")) t.Add(X("COMMENT 'index'", true));
        for (int i = 0; i < t.Count; i++)
        {
            var k = t[i];
            // WITH (NOLOCK) style table hints are dropped.
            if (k.Is("with") && i + 1 < t.Count && t[i + 1].Is("("))
            {
                int c = Match(t, i + 1); bool hints = c > i + 2;
                for (int j = i + 2; j < c; j++)
                    if (t[j].Is("index") && j + 1 < c && t[j + 1].Is("(")) j = Match(t, j + 1);
                    else if (t[j].Is("index") && j + 2 < c && t[j + 1].Is("=")) j += 2;
                    else if (!(t[j].Is(",") || (t[j].K == 'w' && Hints.Contains(t[j].T)))) hints = false;
                if (hints) { t.RemoveRange(i, c - i + 1); i--; continue; }
            }
            if (k.K == 'v')
            {
                // ROW_COUNT() gives -1 after a SELECT, unlike @@ROWCOUNT, which counts the
                // selected rows. VERSION() returns MariaDB's version text, not SQL Server's.
                string v = k.T.ToLowerInvariant();
                // SQL Server gives the identity as numeric(38,0), which SqlClient reads as Decimal.
                if (v == "@@identity") t[i] = X(Identity, k.Sp);
                else if (v == "@@rowcount") t[i] = X("ROW_COUNT()", k.Sp);
                else if (v == "@@version") t[i] = X("VERSION()", k.Sp);
                else if (v == "@@servername") t[i] = X("@@hostname", k.Sp);
                continue;
            }
            if (k.K != 'w' || i + 1 >= t.Count || !t[i + 1].Is("(")) continue;
            int close = Match(t, i + 1);
            switch (k.T.ToLowerInvariant())
            {
                // SYSDATETIME keeps only milliseconds here, unlike SQL Server, which gives seven
                // fractional digits.
                case "getdate": case "current_timestamp": case "sysdatetime": t.RemoveRange(i, close - i + 1); t.Insert(i, X("NOW(3)", k.Sp)); break;
                case "getutcdate": t.RemoveRange(i, close - i + 1); t.Insert(i, X("UTC_TIMESTAMP(3)", k.Sp)); break;
                case "isnull": t[i] = X("IFNULL", k.Sp); break;
                // CHAR_LENGTH counts trailing spaces, unlike SQL Server's LEN, which ignores them:
                // 'ab  ' gives 4 here and 2 there.
                case "len": t[i] = X("CHAR_LENGTH", k.Sp); break;
                case "charindex": t[i] = X("LOCATE", k.Sp); break;
                case "newid": t[i] = X("UUID", k.Sp); break;
                // OCTET_LENGTH counts bytes in MariaDB's character set, while SQL Server counts
                // two bytes per character for nvarchar. So N'abc' can give 3 here and 6 there.
                case "datalength": t[i] = X("OCTET_LENGTH", k.Sp); break;
                case "scope_identity": t.RemoveRange(i, close - i + 1); t.Insert(i, X(Identity, k.Sp)); break;
                case "db_name": t[i] = X("DATABASE", k.Sp); break;
                case "iif": t[i] = X("IF", k.Sp); break;
                case "replicate": t[i] = X("REPEAT", k.Sp); break;
                case "patindex":
                    {
                        // PATINDEX('%[^0-9]%', x): the LIKE pattern becomes a regular expression for REGEXP_INSTR.
                        var a = Args(t, i + 1, close); if (a.Count != 2 || a[0].Count != 1 || a[0][0].K != 's') break;
                        string like = a[0][0].T.Substring(1, a[0][0].T.Length - 2).Replace("''", "'").Replace("\\\\", "\\");
                        var re = new StringBuilder(like.StartsWith("%") ? "" : "^");
                        for (int j = like.StartsWith("%") ? 1 : 0; j < like.Length; j++)
                        {
                            char ch = like[j];
                            if (ch == '%' && j == like.Length - 1) break;
                            if (ch == '%') re.Append(".*"); else if (ch == '_') re.Append('.');
                            else if (ch == '[') { int e = like.IndexOf(']', j); if (e < 0) e = like.Length - 1; re.Append(like, j, e - j + 1); j = e; }
                            else re.Append(System.Text.RegularExpressions.Regex.Escape(ch.ToString()));
                        }
                        if (!like.EndsWith("%")) re.Append('$');
                        var r = new List<Tok> { X("REGEXP_INSTR(", k.Sp) }; r.AddRange(a[1]); r.Add(X(",")); r.Add(new Tok(Quote(re.ToString()), 's', true)); r.Add(X(")"));
                        t.RemoveRange(i, close - i + 1); t.InsertRange(i, r); i--; break;
                    }
                case "serverproperty":
                    {
                        string p = Join(t.GetRange(i + 2, close - i - 2)).Trim('\'').ToLowerInvariant();
                        t.RemoveRange(i, close - i + 1);
                        // Only two properties give a value, and productversion is a fixed string.
                        // Every other property gives NULL, unlike SQL Server, which reports real
                        // values for them.
                        t.Insert(i, X(p == "productversion" ? "'15.0.2000.5'" : p == "servername" ? "@@hostname" : "NULL", k.Sp));
                        break;
                    }
                case "dateadd":
                    {
                        var a = Args(t, i + 1, close); if (a.Count != 3) break;
                        var r = new List<Tok> { X("DATE_ADD(", k.Sp) }; r.AddRange(a[2]); r.Add(X(", INTERVAL (")); r.AddRange(a[1]);
                        string u = Unit(a[0][0].T);
                        r.Add(X(u == "MICROSECOND" ? ")*1000 MICROSECOND)" : ") " + u + ")"));
                        t.RemoveRange(i, close - i + 1); t.InsertRange(i, r); i--; break;
                    }
                case "datediff":
                    {
                        var a = Args(t, i + 1, close); if (a.Count != 3) break;
                        // For any unit but day, TIMESTAMPDIFF counts whole units, unlike SQL
                        // Server, which counts boundaries crossed. From 2020-12-31 to 2021-01-01,
                        // year gives 0 here and 1 there. A millisecond unit gives microseconds
                        // here.
                        string u = Unit(a[0][0].T);
                        var r = new List<Tok>();
                        if (u == "DAY") { r.Add(X("DATEDIFF(", k.Sp)); r.AddRange(a[2]); r.Add(X(",")); r.AddRange(a[1]); r.Add(X(")")); }
                        else { r.Add(X("TIMESTAMPDIFF(" + u + ",", k.Sp)); r.AddRange(a[1]); r.Add(X(",")); r.AddRange(a[2]); r.Add(X(")")); }
                        t.RemoveRange(i, close - i + 1); t.InsertRange(i, r); i--; break;
                    }
                case "datepart":
                    {
                        var a = Args(t, i + 1, close); if (a.Count != 2) break;
                        string p = a[0][0].T.ToLowerInvariant();
                        // In this stub, weekday is always counted with Sunday as 1, ignoring SET
                        // DATEFIRST, which SQL Server honours. The week part can be 0 for early
                        // January, unlike SQL Server, where it starts at 1. The millisecond part
                        // gives microseconds.
                        string f = p is "weekday" or "dw" ? "DAYOFWEEK(" : p is "dayofyear" or "dy" or "y" ? "DAYOFYEAR(" : "EXTRACT(" + Unit(p) + " FROM ";
                        var r = new List<Tok> { X(f, k.Sp) }; r.AddRange(a[1]); r.Add(X(")"));
                        t.RemoveRange(i, close - i + 1); t.InsertRange(i, r); i--; break;
                    }
                case "convert":
                    {
                        // A third CONVERT argument, the style, is ignored here, while SQL Server
                        // uses it to format dates and numbers.
                        var a = Args(t, i + 1, close); if (a.Count < 2) break;
                        var r = new List<Tok> { X("CAST(", k.Sp) }; r.AddRange(a[1]); r.Add(X(" AS " + MapType(a[0], true) + ")"));
                        t.RemoveRange(i, close - i + 1); t.InsertRange(i, r); i--; break;
                    }
                case "cast":
                    {
                        int d = 0, asAt = -1;
                        for (int j = i + 2; j < close; j++) { if (t[j].Is("(")) d++; else if (t[j].Is(")")) d--; else if (d == 0 && t[j].Is("as")) asAt = j; }
                        if (asAt < 0) break;
                        var ty = t.GetRange(asAt + 1, close - asAt - 1);
                        t.RemoveRange(asAt + 1, close - asAt - 1);
                        t.Insert(asAt + 1, X(MapType(ty, true), true));
                        break;
                    }
            }
        }
        Top(t);
        UpdateFrom(t);
        Output(t);
        FromDual(t);
        Concat(t);
        if (t.Count >= 4 && t[0].Is("insert") && t[^2].Is("default") && t[^1].Is("values")) { t.RemoveRange(t.Count - 2, 2); t.Add(X("() VALUES ()", true)); }
        extra.Insert(0, Join(t));
        return string.Join(";\n", extra);
    }

    /// <summary>WITH c AS (SELECT TOP (n) .. FROM t [WHERE ..] [ORDER BY ..]) DELETE [FROM] c [OUTPUT ..]
    /// becomes DELETE FROM t [WHERE ..] [ORDER BY ..] LIMIT n [OUTPUT ..].</summary>
    static void CteDelete(List<Tok> t)
    {
        if (t.Count < 6 || !t[0].Is("with") || !t[2].Is("as") || !t[3].Is("(")) return;
        int close = Match(t, 3), del = close + 1;
        if (del >= t.Count || !t[del].Is("delete") || !t[4].Is("select") || !t[5].Is("top")) return;
        int n = del + 1 < t.Count && t[del + 1].Is("from") ? del + 2 : del + 1;
        if (n >= t.Count || !t[n].T.Trim('`', '[', ']').Equals(t[1].T.Trim('`', '[', ']'), StringComparison.OrdinalIgnoreCase)) return;
        int f = 6; List<Tok> top;
        if (t[f].Is("(")) { int c = Match(t, f); top = t.GetRange(f + 1, c - f - 1); f = c + 1; } else { top = new List<Tok> { t[f] }; f++; }
        while (f < close && !t[f].Is("from")) f++;
        var r = new List<Tok> { X("DELETE") };
        r.AddRange(t.GetRange(f, close - f));
        r.Add(X("LIMIT", true));
        foreach (var x in top) r.Add(new Tok(x.T, x.K, true));
        r.AddRange(t.GetRange(n + 1, t.Count - n - 1));
        t.Clear(); t.AddRange(r);
    }

    /// <summary>SELECT/UPDATE/DELETE TOP n become a LIMIT n at the end of that statement or subquery.</summary>
    static void Top(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            if (!(t[i].Is("select") || t[i].Is("update") || t[i].Is("delete"))) continue;
            int j = i + 1;
            if (j < t.Count && (t[j].Is("distinct") || t[j].Is("all"))) j++;
            if (j >= t.Count || !t[j].Is("top")) continue;
            int end = j + 2;
            List<Tok> n;
            if (t[j + 1].Is("(")) { int c = Match(t, j + 1); n = t.GetRange(j + 1, c - j); end = c + 1; }
            else n = new List<Tok> { t[j + 1] };
            // TOP n PERCENT is removed with no LIMIT, so every row comes back, unlike SQL Server,
            // which returns that share. WITH TIES is also dropped, so tied rows past n are left
            // out.
            bool percent = end < t.Count && t[end].Is("percent");
            if (percent) end++;
            if (end + 1 < t.Count && t[end].Is("with") && t[end + 1].Is("ties")) end += 2;
            t.RemoveRange(j, end - j);
            if (percent) continue;
            int d = 0, k = j;
            for (; k < t.Count; k++)
            {
                if (t[k].Is("(")) d++;
                else if (t[k].Is(")")) { if (d == 0) break; d--; }
                else if (d == 0 && (t[k].Is("union") || t[k].Is("except") || t[k].Is("intersect"))) break;
            }
            var lim = new List<Tok> { X("LIMIT", true) };
            foreach (var x in n) lim.Add(new Tok(x.T, x.K, lim.Count == 1 || x.Sp));
            t.InsertRange(k, lim);
        }
    }

    /// <summary>UPDATE a SET .. FROM a [JOIN ..] [WHERE ..]: a FROM naming only the target is dropped, any
    /// other becomes MariaDB's UPDATE a JOIN .. SET .. WHERE ...</summary>
    static void UpdateFrom(List<Tok> t)
    {
        if (t.Count < 4 || !t[0].Is("update")) return;
        int f = -1, e, d = 0, set = -1;
        for (int i = 1; i < t.Count && f < 0; i++) { if (t[i].Is("(")) d++; else if (t[i].Is(")")) d--; else if (d == 0 && t[i].Is("set") && set < 0) set = i; else if (d == 0 && set > 0 && t[i].Is("from")) f = i; }
        if (f < 0) return;
        for (e = f + 1, d = 0; e < t.Count; e++) { if (t[e].Is("(")) d++; else if (t[e].Is(")")) d--; else if (d == 0 && (t[e].Is("where") || t[e].Is("output"))) break; }
        var from = t.GetRange(f + 1, e - f - 1);
        t.RemoveRange(f, e - f);
        if (from.Count == 1 && from[0].T.Trim('`').Equals(t[1].T.Trim('`'), StringComparison.OrdinalIgnoreCase) && set == 2) return;
        from[0].Sp = true;
        t.RemoveRange(1, set - 1);
        t.InsertRange(1, from);
    }

    /// <summary>INSERT/DELETE .. OUTPUT inserted.a, deleted.b .. become .. RETURNING a, b.</summary>
    static void Output(List<Tok> t)
    {
        if (t.Count == 0 || !(t[0].Is("insert") || t[0].Is("delete"))) return;
        int d = 0, o = -1;
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].Is("(")) d++; else if (t[i].Is(")")) d--;
            else if (d == 0 && t[i].Is("output")) { o = i; break; }
        }
        if (o < 0) return;
        int e = o + 1; d = 0;
        for (; e < t.Count; e++)
        {
            if (t[e].Is("(")) d++; else if (t[e].Is(")")) d--;
            else if (d == 0 && (t[e].Is("values") || t[e].Is("select") || t[e].Is("default") || t[e].Is("from") || t[e].Is("where"))) break;
        }
        var cols = new List<Tok> { X("RETURNING", true) };
        for (int i = o + 1; i < e; i++)
        {
            if ((t[i].Is("inserted") || t[i].Is("deleted")) && i + 1 < e && t[i + 1].Is(".")) { bool sp = t[i].Sp; i++; t[i + 1].Sp = sp; continue; }
            cols.Add(t[i]);
        }
        if (cols.Count > 1) cols[1].Sp = true;
        t.RemoveRange(o, e - o);
        t.AddRange(cols);
    }

    /// <summary>A SELECT that has a WHERE but no FROM gets FROM DUAL, as MariaDB needs it.</summary>
    static void FromDual(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("select")) continue;
            int d = 0;
            for (int k = i + 1; k < t.Count; k++)
            {
                if (t[k].Is("(")) d++;
                else if (t[k].Is(")")) { if (d == 0) break; d--; }
                else if (d == 0 && (t[k].Is("from") || t[k].Is("select") || t[k].Is("union"))) break;
                else if (d == 0 && t[k].Is("where")) { t.Insert(k, X("FROM DUAL", true)); break; }
            }
        }
    }

    /// <summary>A chain a + b + .. in which one operand is a string literal becomes CONCAT(a, b, ..).</summary>
    static void Concat(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("+")) continue;
            int ls = OperandStart(t, i - 1);
            if (ls < 0) continue;
            var ops = new List<(int s, int e)> { (ls, i - 1) };
            int p = i; bool str = t[i - 1].K == 's';
            while (p < t.Count && t[p].Is("+"))
            {
                int re = OperandEnd(t, p + 1);
                if (re < 0) break;
                ops.Add((p + 1, re));
                if (t[p + 1].K == 's') str = true;
                p = re + 1;
            }
            if (!str || ops.Count < 2) { i = p; continue; }
            var r = new List<Tok> { X("CONCAT(", t[ls].Sp) };
            for (int k = 0; k < ops.Count; k++)
            {
                if (k > 0) r.Add(X(",")) ;
                var part = t.GetRange(ops[k].s, ops[k].e - ops[k].s + 1);
                part[0] = new Tok(part[0].T, part[0].K, k > 0);
                r.AddRange(part);
            }
            r.Add(X(")"));
            int end = ops[^1].e;
            t.RemoveRange(ls, end - ls + 1);
            t.InsertRange(ls, r);
            i = ls + r.Count - 1;
        }
    }

    static int OperandStart(List<Tok> t, int e)
    {
        if (e < 0) return -1;
        if (t[e].Is(")")) { int o = MatchBack(t, e); if (o > 0 && (t[o - 1].K == 'w' || t[o - 1].K == 'x')) o--; return o; }
        if (t[e].K is 's' or 'n' or 'v' or 'x') return e;
        if (t[e].K is 'w' or 'q') { while (e >= 2 && t[e - 1].Is(".") && t[e - 2].K is 'w' or 'q') e -= 2; return e; }
        return -1;
    }

    static int OperandEnd(List<Tok> t, int s)
    {
        if (s >= t.Count) return -1;
        if (t[s].Is("(")) return Match(t, s);
        if ((t[s].K == 'w' || t[s].K == 'x') && s + 1 < t.Count && t[s + 1].Is("(")) return Match(t, s + 1);
        if (t[s].K is 's' or 'n' or 'v' or 'x') return s;
        if (t[s].K is 'w' or 'q') { while (s + 2 < t.Count && t[s + 1].Is(".") && t[s + 2].K is 'w' or 'q') s += 2; return s; }
        return -1;
    }

    /// <summary>CREATE/ALTER TABLE: column types, IDENTITY, CLUSTERED, ON [PRIMARY], named defaults.</summary>
    static List<string> Ddl(List<Tok> t)
    {
        var extra = new List<string>();
        string table = t.Count > 2 ? t[2].T.Trim('`') : "";
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].Is("clustered") || t[i].Is("nonclustered")) { t.RemoveAt(i); i--; continue; }
            if (t[i].Is("on") && i + 1 < t.Count && t[i + 1].T.Trim('`').Equals("primary", StringComparison.OrdinalIgnoreCase) && (i + 2 == t.Count || !t[i + 2].Is("("))) { t.RemoveRange(i, 2); i--; continue; }
            if (t[i].Is("constraint") && i + 2 < t.Count && t[i + 2].Is("default")) { t.RemoveRange(i, 2); i--; continue; }
            if (t[i].Is("alter") && i + 1 < t.Count && t[i + 1].Is("column") && i > 1) { t[i] = X("MODIFY", t[i].Sp); t.RemoveAt(i + 1); }
        }
        // The column definitions: inside the outer parentheses of CREATE TABLE, or after ADD / MODIFY.
        var starts = new List<int>();
        int open = -1;
        if (t[0].Is("create")) { for (int i = 0; i < t.Count; i++) if (t[i].Is("(")) { open = i; break; } if (open > 0) starts.Add(open + 1); }
        int depth = 0;
        for (int i = 0; i < t.Count; i++)
        {
            if (t[i].Is("(")) depth++;
            else if (t[i].Is(")")) depth--;
            else if (t[0].Is("create") && depth == 1 && t[i].Is(",")) starts.Add(i + 1);
            else if (t[0].Is("alter") && depth == 0 && (t[i].Is("add") || t[i].Is("modify") || (t[i].Is(",") && starts.Count > 0))) starts.Add(i + 1);
        }
        for (int n = starts.Count - 1; n >= 0; n--)
        {
            int s = starts[n];
            if (s + 1 >= t.Count) continue;
            if (t[s].Is("constraint") || t[s].Is("primary") || t[s].Is("foreign") || t[s].Is("unique") || t[s].Is("index") || t[s].Is("check") || t[s].Is("key") || t[s].Is("`key`")) continue;
            int ty = s + 1, te = ty + 1;
            if (te < t.Count && t[te].Is("(")) te = Match(t, te) + 1;
            string mapped = MapType(t.GetRange(ty, te - ty), false);
            // A rowversion column gets a new 8-byte value, bigger than all before, on each insert and update.
            if (mapped == "BINARY(8)" && !t[ty].T.Trim('`').StartsWith("binary", StringComparison.OrdinalIgnoreCase))
            {
                extra.Add("CREATE SEQUENCE IF NOT EXISTS tds_rowversion");
                foreach (var ev in new[] { "INSERT", "UPDATE" })
                    extra.Add($"CREATE OR REPLACE TRIGGER `{table}_rv_{ev.ToLowerInvariant()}` BEFORE {ev} ON `{table}` FOR EACH ROW SET NEW.{t[s].T} = UNHEX(LPAD(HEX(NEXTVAL(tds_rowversion)), 16, '0'))");
            }
            int end = te, d = 0;
            for (; end < t.Count; end++) { if (t[end].Is("(")) d++; else if (t[end].Is(")")) { if (d == 0) break; d--; } else if (d == 0 && t[end].Is(",")) break; }
            bool hasKey = false;
            for (int j = te; j < end; j++)
            {
                if (t[j].Is("primary") || t[j].Is("unique")) hasKey = true;
                if (t[j].Is("identity"))
                {
                    int je = j + 1 < end && t[j + 1].Is("(") ? Match(t, j + 1) : j;
                    t.RemoveRange(j, je - j + 1); end -= je - j + 1;
                    t.Insert(j, X("AUTO_INCREMENT", true)); end++;
                    bool key = false; for (int q = te; q < end; q++) if (t[q].Is("primary") || t[q].Is("unique")) key = true;
                    if (!key) { t.Insert(end, X("UNIQUE", true)); end++; }
                }
            }
            t.RemoveRange(ty, te - ty);
            t.Insert(ty, X(mapped, true));
        }
        return extra;
    }
}
