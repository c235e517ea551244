// Stands in for SQL Server: turns the T-SQL of one statement into the SQL that SQLite reads
// (TOP n, N'…', dbo. and database prefixes, table hints, LEN/CHARINDEX/LEFT/RIGHT/SUBSTRING/ISNULL/GETDATE,
// CONVERT and CAST, DATEADD/DATEDIFF, `+` on strings, @@IDENTITY/SCOPE_IDENTITY(), catalogue views, date literals).
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

sealed class Node
{
    public Token Tok;
    public List<Node> Kids;
    public string Open, Close;
    public bool IsGroup => Kids != null;
    public bool IsParen => Kids != null && Open == "(";
    public bool Is(string word) => Tok != null && Tok.Is(word);
    public bool IsOp(string op) => Tok != null && Tok.IsOp(op);
    public static Node Raw(string text) => new Node { Tok = new Token(TK.Raw, text, 0) };
}

sealed class Rewriter
{
    static readonly HashSet<string> Boundary = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "DISTINCT", "TOP", "FROM", "WHERE", "AND", "OR", "NOT", "IS", "LIKE", "IN", "BETWEEN", "AS", "ON", "JOIN",
        "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "ORDER", "GROUP", "BY", "HAVING", "SET", "VALUES", "INTO", "UNION",
        "ALL", "EXCEPT", "INTERSECT", "WHEN", "THEN", "ELSE", "END", "ASC", "DESC", "LIMIT", "ESCAPE", "EXISTS", "UPDATE",
        "DELETE", "INSERT", "COLLATE", "OVER", "PARTITION", "WITH", "PERCENT", "TIES", "TABLE", "VIEW", "CREATE", "DROP",
        "ALTER", "ADD", "COLUMN", "PRIMARY", "KEY", "DEFAULT", "OUTPUT", "CASE", "IF", "RETURN", "PRINT", "EXEC", "EXECUTE"
    };
    static readonly HashSet<string> Comparisons = new HashSet<string> { "=", "<", ">", "<=", ">=", "<>", "!=", "!<", "!>" };
    static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "NOWAIT", "READPAST", "XLOCK", "PAGLOCK", "READCOMMITTED", "SERIALIZABLE", "REPEATABLEREAD" };
    /// <summary>
    /// SCOPE_IDENTITY() becomes last_insert_rowid(), which gives 0 when the connection has inserted
    /// no row; SQL Server's SCOPE_IDENTITY() gives NULL then.
    /// </summary>
    static readonly Dictionary<string, string> Renames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
    {
        ["ISNULL"] = "ifnull", ["LEN"] = "tsql_len", ["LEFT"] = "tsql_left", ["RIGHT"] = "tsql_right", ["SUBSTRING"] = "substr",
        ["CHARINDEX"] = "tsql_charindex", ["GETDATE"] = "tsql_getdate", ["GETUTCDATE"] = "tsql_getutcdate", ["SYSDATETIME"] = "tsql_getdate",
        ["DATALENGTH"] = "tsql_datalength", ["COUNT_BIG"] = "count", ["NEWID"] = "tsql_newid", ["CEILING"] = "tsql_ceiling",
        ["FLOOR"] = "tsql_floor", ["SCOPE_IDENTITY"] = "last_insert_rowid", ["REPLACE"] = "tsql_replace", ["STR"] = "tsql_str",
        ["SPACE"] = "tsql_space", ["REPLICATE"] = "tsql_replicate", ["ISNUMERIC"] = "tsql_isnumeric", ["YEAR"] = "tsql_year",
        ["MONTH"] = "tsql_month", ["DAY"] = "tsql_day", ["POWER"] = "tsql_power", ["SQUARE"] = "tsql_square", ["ROUND"] = "tsql_round",
    };
    static readonly Regex DateLiteral = new Regex(@"^\s*((\d{1,2}/\d{1,2}/\d{4}|\d{4}-\d{1,2}-\d{1,2})([ T]\d{1,2}:\d{2}(:\d{2}(\.\d{1,7})?)?\s*([AaPp][Mm])?)?|\d{8} \d{2}:\d{2}:\d{2})\s*$");

    readonly Session session;
    readonly Scope scope;

    public Rewriter(Session session, Scope scope) { this.session = session; this.scope = scope; }

    public static List<Node> Tree(List<Token> tokens)
    {
        var root = new List<Node>();
        var stack = new Stack<List<Node>>();
        var opens = new Stack<Node>();
        var current = root;
        foreach (var t in tokens)
        {
            if (t.IsOp("(") || t.Is("CASE"))
            {
                var g = new Node { Kids = new List<Node>(), Open = t.IsOp("(") ? "(" : "CASE", Close = t.IsOp("(") ? ")" : "END" };
                current.Add(g);
                stack.Push(current);
                opens.Push(g);
                current = g.Kids;
            }
            else if ((t.IsOp(")") || t.Is("END")) && opens.Count > 0 && opens.Peek().Close == t.Upper)
            {
                opens.Pop();
                current = stack.Pop();
            }
            else current.Add(new Node { Tok = t });
        }
        return root;
    }

    public string Sql(List<Token> tokens) => Emit(Process(Tree(tokens), true));

    public string Sql(List<Node> nodes) => Emit(Process(nodes, true));

    public static string Emit(List<Node> nodes)
    {
        var sb = new StringBuilder();
        foreach (var n in nodes)
        {
            if (sb.Length > 0) sb.Append(' ');
            if (n.IsGroup) sb.Append(n.Open).Append(n.Open == "CASE" ? " " : "").Append(Emit(n.Kids)).Append(n.Open == "CASE" ? " " : "").Append(n.Close);
            else sb.Append(EmitToken(n.Tok));
        }
        return sb.ToString();
    }

    public static string EmitToken(Token t)
    {
        switch (t.Kind)
        {
            case TK.Quoted: return "[" + t.Text.Replace("]", "]]") + "]";
            case TK.String: return "'" + t.Text.Replace("'", "''") + "'";
            case TK.Hex: return "X'" + (t.Text.Length % 2 == 1 ? "0" : "") + t.Text + "'";
            case TK.Op: return t.Text == "!<" ? ">=" : t.Text == "!>" ? "<=" : t.Text;
            default: return t.Text;
        }
    }

    public static string Quote(string s) => "'" + (s ?? "").Replace("'", "''") + "'";

    // Splits a node list at depth-0 commas.
    public static List<List<Node>> SplitCommas(List<Node> nodes)
    {
        var parts = new List<List<Node>> { new List<Node>() };
        foreach (var n in nodes)
        {
            if (n.IsOp(",")) parts.Add(new List<Node>());
            else parts[parts.Count - 1].Add(n);
        }
        return parts;
    }

    public List<Node> Process(List<Node> input, bool statement)
    {
        var nodes = Names(input);
        nodes = Calls(nodes);
        nodes = Top(nodes, statement || (nodes.Count > 0 && nodes[0].Is("SELECT")), out string limit);
        nodes = Aliases(nodes);
        nodes = Values(nodes);
        nodes = Concatenation(nodes);
        // The LIMIT ends the whole statement, so in a UNION it cuts the combined result; SQL
        // Server's TOP limits only the SELECT that carries it.
        if (limit != null) nodes.Add(Node.Raw("LIMIT " + limit));
        return nodes;
    }

    // dbo. and database prefixes, catalogue views, table variables, table hints.
    List<Node> Names(List<Node> n)
    {
        var r = new List<Node>();
        for (int i = 0; i < n.Count; i++)
        {
            var x = n[i];
            bool name = x.Tok != null && x.Tok.IsName;
            if (name && i + 2 < n.Count && n[i + 1].IsOp(".") && n[i + 2].IsOp(".")) { i += 2; continue; }
            if (name && i + 3 < n.Count && n[i + 1].IsOp(".") && n[i + 2].Tok != null && n[i + 2].Tok.IsName && n[i + 2].Tok.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && n[i + 3].IsOp(".")) { i += 3; continue; }
            // Only dbo is dropped: another schema prefix reaches SQLite, which reads it as the
            // name of an attached database, while SQL Server reads it as a schema in the same
            // database.
            if (name && x.Tok.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < n.Count && n[i + 1].IsOp(".")) { i += 1; continue; }
            if (name && (x.Tok.Text.Equals("sys", StringComparison.OrdinalIgnoreCase) || x.Tok.Text.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase))
                && i + 2 < n.Count && n[i + 1].IsOp(".") && n[i + 2].Tok != null && n[i + 2].Tok.IsName)
            {
                r.Add(new Node { Tok = new Token(TK.Word, x.Tok.Text + "_" + n[i + 2].Tok.Text, 0) });
                i += 2;
                continue;
            }
            // Table hints are dropped and have no effect here; SQL Server takes the locks they ask
            // for, and with NOLOCK reads uncommitted rows.
            if (x.Is("WITH") && i + 1 < n.Count && n[i + 1].IsParen && IsHintList(n[i + 1].Kids)) { i++; continue; }
            if (x.IsParen && IsHintList(x.Kids) && r.Count > 0 && r[r.Count - 1].Tok != null && r[r.Count - 1].Tok.IsName) continue;
            if (x.Tok != null && x.Tok.Kind == TK.Var && scope != null && scope.IsTable(x.Tok.Text)) { r.Add(new Node { Tok = new Token(TK.Quoted, x.Tok.Text, 0) }); continue; }
            r.Add(x);
        }
        return r;
    }

    static bool IsHintList(List<Node> kids) => kids.Count > 0 && kids.All(k => k.IsOp(",") || (k.Tok != null && Hints.Contains(k.Tok.Text)));

    List<Node> Calls(List<Node> n)
    {
        var r = new List<Node>();
        for (int i = 0; i < n.Count; i++)
        {
            var x = n[i];
            if (x.IsGroup)
            {
                r.Add(new Node { Kids = Process(x.Kids, false), Open = x.Open, Close = x.Close });
                continue;
            }
            bool call = x.Tok.Kind == TK.Word && i + 1 < n.Count && n[i + 1].IsParen && !(r.Count > 0 && r[r.Count - 1].IsOp("."));
            if (call)
            {
                string f = x.Tok.Upper;
                var args = n[i + 1].Kids;
                if (f == "CONVERT" || f == "TRY_CONVERT")
                {
                    var parts = SplitCommas(args);
                    var sb = new StringBuilder("tsql_convert(" + Quote(Emit(parts[0])));
                    foreach (var part in parts.Skip(1)) sb.Append(", ").Append(Emit(Process(part, false)));
                    r.Add(Node.Raw(sb.Append(')').ToString()));
                    i++;
                    continue;
                }
                if (f == "CAST" || f == "TRY_CAST")
                {
                    int at = args.FindLastIndex(k => k.Is("AS"));
                    if (at > 0)
                    {
                        r.Add(Node.Raw("tsql_convert(" + Quote(Emit(args.Skip(at + 1).ToList())) + ", " + Emit(Process(args.Take(at).ToList(), false)) + ")"));
                        i++;
                        continue;
                    }
                }
                if (f == "DATEADD" || f == "DATEDIFF" || f == "DATEPART" || f == "DATENAME")
                {
                    var parts = SplitCommas(args);
                    var sb = new StringBuilder("tsql_" + f.ToLowerInvariant() + "(" + Quote(Emit(parts[0])));
                    foreach (var part in parts.Skip(1)) sb.Append(", ").Append(Emit(Process(part, false)));
                    r.Add(Node.Raw(sb.Append(')').ToString()));
                    i++;
                    continue;
                }
                if ((f == "OBJECT_ID" || f == "OBJECT_NAME") && args.Count > 0)
                {
                    var parts = SplitCommas(args);
                    // The second argument, the object type, is ignored; in SQL Server a name of
                    // another type then gives NULL.
                    string inner = Emit(Process(parts[0], false));
                    r.Add(Node.Raw(f == "OBJECT_ID"
                        ? "(SELECT id FROM sysobjects WHERE name = tsql_plainname(" + inner + "))"
                        : "(SELECT name FROM sysobjects WHERE id = " + inner + ")"));
                    i++;
                    continue;
                }
                if (Renames.TryGetValue(f, out string to))
                {
                    r.Add(new Node { Tok = new Token(TK.Word, to, x.Tok.Pos) });
                    continue;
                }
            }
            if (x.Tok.Is("CURRENT_TIMESTAMP")) { r.Add(Node.Raw("tsql_getdate()")); continue; }
            r.Add(x);
        }
        return r;
    }

    // SELECT [DISTINCT] TOP n / TOP (n) [PERCENT] … becomes … LIMIT n at the end of the same query.
    List<Node> Top(List<Node> n, bool query, out string limit)
    {
        limit = null;
        if (!query) return n;
        int at = -1;
        for (int i = 1; i < n.Count; i++)
            if (n[i].Is("TOP") && (n[i - 1].Is("SELECT") || n[i - 1].Is("DISTINCT") || n[i - 1].Is("ALL"))) { at = i; break; }
        if (at < 0 || at + 1 >= n.Count) return n;
        var count = n[at + 1];
        int remove = 2;
        bool percent = at + 2 < n.Count && n[at + 2].Is("PERCENT");
        if (percent) remove++;
        // WITH TIES is dropped, so exactly n rows come back; SQL Server also returns the rows that
        // tie with the last one on the ORDER BY.
        if (at + remove + 1 < n.Count && n[at + remove].Is("WITH") && n[at + remove + 1].Is("TIES")) remove += 2;
        var r = new List<Node>(n);
        r.RemoveRange(at, remove);
        // With PERCENT no limit is set and every row comes back; SQL Server returns that
        // percentage of the rows.
        if (percent) return r;
        limit = count.IsGroup ? Emit(count.Kids) : EmitToken(count.Tok);
        return r;
    }

    // SELECT t.col: SQLite may name such a column "col:1" when a join holds two of that name (as a RIGHT
    // JOIN in parentheses does); SQL Server names it col, so the column gets that name as its alias.
    static List<Node> Aliases(List<Node> n)
    {
        if (n.Count < 2 || !n[0].Is("SELECT")) return n;
        int start = 1;
        while (start < n.Count && (n[start].Is("DISTINCT") || n[start].Is("ALL"))) start++;
        int end = start;
        while (end < n.Count && !(n[end].Is("FROM") || n[end].Is("INTO") || n[end].Is("UNION") || n[end].Is("EXCEPT") || n[end].Is("INTERSECT") || n[end].Is("WHERE") || n[end].Is("GROUP") || n[end].Is("ORDER"))) end++;
        var r = n.Take(start).ToList();
        var items = SplitCommas(n.Skip(start).Take(end - start).ToList());
        for (int i = 0; i < items.Count; i++)
        {
            var item = items[i];
            if (i > 0) r.Add(new Node { Tok = new Token(TK.Op, ",", 0) });
            r.AddRange(item);
            bool qualified = item.Count >= 3 && item.Count % 2 == 1;
            for (int k = 0; qualified && k < item.Count; k++)
                qualified = k % 2 == 0 ? item[k].Tok != null && item[k].Tok.IsName : item[k].IsOp(".");
            if (qualified) r.Add(Node.Raw("AS [" + item[item.Count - 1].Tok.Text.Replace("]", "]]") + "]"));
        }
        r.AddRange(n.Skip(end));
        return r;
    }

    // @@ values, date literals and character variables compared with numbers.
    List<Node> Values(List<Node> n)
    {
        var r = new List<Node>();
        for (int i = 0; i < n.Count; i++)
        {
            var x = n[i];
            if (x.Tok != null && x.Tok.Kind == TK.Var && x.Tok.Text.StartsWith("@@"))
            {
                r.Add(Node.Raw(session.GlobalVariable(x.Tok.Text)));
                continue;
            }
            if (x.Tok != null && x.Tok.Kind == TK.String && DateLiteral.IsMatch(x.Tok.Text))
            {
                string iso = Functions.ToIso(x.Tok.Text);
                if (iso != null) { r.Add(new Node { Tok = new Token(TK.String, iso, 0) }); continue; }
            }
            if (x.Tok != null && x.Tok.Kind == TK.Var && scope != null && scope.IsCharacter(x.Tok.Text))
            {
                bool before = i + 2 < n.Count && n[i + 1].Tok != null && Comparisons.Contains(n[i + 1].Tok.Text) && n[i + 2].Tok != null && n[i + 2].Tok.Kind == TK.Number;
                bool after = i >= 2 && n[i - 1].Tok != null && Comparisons.Contains(n[i - 1].Tok.Text) && n[i - 2].Tok != null && n[i - 2].Tok.Kind == TK.Number;
                // SQLite casts text that is not a number to 0.0, so the comparison goes on; SQL
                // Server converts the variable to the number's type and fails with a conversion
                // error.
                if (before || after) { r.Add(Node.Raw("CAST(" + x.Tok.Text + " AS REAL)")); continue; }
            }
            r.Add(x);
        }
        return r;
    }

    static bool Operand(Node x)
    {
        if (x.IsGroup) return true;
        switch (x.Tok.Kind)
        {
            case TK.Word: return !Boundary.Contains(x.Tok.Text);
            case TK.Op: return "+-*/%&|^~.".Contains(x.Tok.Text) && x.Tok.Text.Length == 1;
            default: return true;
        }
    }

    // a + b becomes tsql_add(a, b): a concatenation of strings or a sum of numbers, decided on the values.
    static List<Node> Concatenation(List<Node> n)
    {
        var r = new List<Node>();
        int i = 0;
        while (i < n.Count)
        {
            if (!Operand(n[i])) { r.Add(n[i++]); continue; }
            int j = i;
            while (j < n.Count && Operand(n[j])) j++;
            r.AddRange(Fold(n.GetRange(i, j - i)));
            i = j;
        }
        return r;
    }

    static List<Node> Fold(List<Node> run)
    {
        var operands = new List<List<Node>> { new List<Node>() };
        var ops = new List<string>();
        for (int k = 0; k < run.Count; k++)
        {
            var x = run[k];
            var current = operands[operands.Count - 1];
            bool binary = (x.IsOp("+") || x.IsOp("-")) && current.Count > 0 && !(current[current.Count - 1].Tok != null && current[current.Count - 1].Tok.Kind == TK.Op && current[current.Count - 1].Tok.Text != ")");
            if (binary) { ops.Add(x.Tok.Text); operands.Add(new List<Node>()); }
            else current.Add(x);
        }
        if (!ops.Contains("+")) return run;
        string acc = Emit(operands[0]);
        for (int k = 0; k < ops.Count; k++)
            acc = ops[k] == "+" ? "tsql_add(" + acc + ", " + Emit(operands[k + 1]) + ")" : "(" + acc + " - " + Emit(operands[k + 1]) + ")";
        return new List<Node> { Node.Raw(acc) };
    }
}
