// Stands in for SQL Server: reads T-SQL text into tokens and statements (IF/ELSE, WHILE, BEGIN…END blocks,
// CREATE PROC bodies and simple statements, which need no semicolons between them).
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Statements are cut by keywords alone, so some batches that SQL Server rejects while parsing are
/// accepted here, such as a TRY block with no CATCH, a plain END closing a TRY, or a procedure
/// definition that comes after other statements.
/// </summary>
enum TK { Word, Quoted, String, Number, Var, Op, Hex, Raw }

sealed class Token
{
    public TK Kind;
    public string Text;
    public bool Unicode;
    public int Pos;
    public Token(TK kind, string text, int pos) { Kind = kind; Text = text; Pos = pos; }
    public string Upper => Text.ToUpperInvariant();
    public bool Is(string word) => (Kind == TK.Word) && Text.Equals(word, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string op) => Kind == TK.Op && Text == op;
    public bool IsName => Kind == TK.Word || Kind == TK.Quoted;
    public override string ToString() => Text;
}

static class Lexer
{
    static readonly string[] Ops2 = { "<=", ">=", "<>", "!=", "!<", "!>", "+=", "-=", "*=", "/=", "||" };

    public static List<Token> Lex(string s)
    {
        var list = new List<Token>();
        int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*')
            {
                int depth = 0;
                while (i < n)
                {
                    if (s[i] == '/' && i + 1 < n && s[i + 1] == '*') { depth++; i += 2; }
                    else if (s[i] == '*' && i + 1 < n && s[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; }
                    else i++;
                }
                continue;
            }
            int start = i;
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'')
            {
                i++;
                list.Add(new Token(TK.String, ReadQuoted(s, ref i, '\'', '\''), start) { Unicode = true });
                continue;
            }
            if (c == '\'') { list.Add(new Token(TK.String, ReadQuoted(s, ref i, '\'', '\''), start)); continue; }
            if (c == '[') { list.Add(new Token(TK.Quoted, ReadQuoted(s, ref i, '[', ']'), start)); continue; }
            // Double-quoted text always becomes an identifier here, as with QUOTED_IDENTIFIER ON.
            // SQL Server reads it as a string literal when that setting is OFF.
            if (c == '"') { list.Add(new Token(TK.Quoted, ReadQuoted(s, ref i, '"', '"'), start)); continue; }
            if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X'))
            {
                i += 2;
                while (i < n && Uri.IsHexDigit(s[i])) i++;
                list.Add(new Token(TK.Hex, s.Substring(start + 2, i - start - 2), start));
                continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < n && char.IsDigit(s[i + 2]))))
                {
                    i += 2;
                    while (i < n && char.IsDigit(s[i])) i++;
                }
                list.Add(new Token(TK.Number, s.Substring(start, i - start), start));
                continue;
            }
            if (c == '@')
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                list.Add(new Token(TK.Var, s.Substring(start, i - start), start));
                continue;
            }
            if (char.IsLetter(c) || c == '_' || c == '#')
            {
                i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '#' || s[i] == '$')) i++;
                string word = s.Substring(start, i - start);
                list.Add(new Token(word.StartsWith("#") ? TK.Quoted : TK.Word, word, start));
                continue;
            }
            if (i + 1 < n && Array.IndexOf(Ops2, s.Substring(i, 2)) >= 0)
            {
                list.Add(new Token(TK.Op, s.Substring(i, 2), start));
                i += 2;
                continue;
            }
            list.Add(new Token(TK.Op, c.ToString(), start));
            i++;
        }
        return list;
    }

    static string ReadQuoted(string s, ref int i, char open, char close)
    {
        var sb = new StringBuilder();
        i++;
        while (i < s.Length)
        {
            if (s[i] == close)
            {
                if (i + 1 < s.Length && s[i + 1] == close) { sb.Append(close); i += 2; continue; }
                i++;
                return sb.ToString();
            }
            sb.Append(s[i++]);
        }
        throw new SqlError(105, "Unclosed quotation mark after the character string '" + sb + "'.");
    }
}

abstract class Stmt { }
sealed class SimpleStmt : Stmt { public List<Token> Tokens; }
sealed class BlockStmt : Stmt { public List<Stmt> Body = new List<Stmt>(); }
sealed class IfStmt : Stmt { public List<Token> Condition; public Stmt Then, Else; }
sealed class WhileStmt : Stmt { public List<Token> Condition; public Stmt Body; }
sealed class TryStmt : Stmt { public BlockStmt Try, Catch; }
sealed class ProcStmt : Stmt { public string Name; public string Params; public string Body; public bool Alter; }

sealed class Parser
{
    static readonly HashSet<string> Starts = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "IF", "ELSE", "WHILE", "BEGIN", "END", "EXEC", "EXECUTE",
        "CREATE", "ALTER", "DROP", "PRINT", "RETURN", "USE", "TRUNCATE", "COMMIT", "ROLLBACK", "SAVE", "DBCC", "CHECKPOINT",
        "RAISERROR", "BACKUP", "RESTORE", "GRANT", "REVOKE", "DENY", "BREAK", "CONTINUE", "GOTO", "WAITFOR", "MERGE", "THROW"
    };
    // Words that start a statement only before these (elsewhere they may name a column, as Restore does).
    static readonly Dictionary<string, string[]> StartsBefore = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase)
    {
        ["BACKUP"] = new[] { "DATABASE", "LOG" },
        ["RESTORE"] = new[] { "DATABASE", "LOG", "VERIFYONLY", "HEADERONLY", "FILELISTONLY", "LABELONLY" },
        ["SAVE"] = new[] { "TRAN", "TRANSACTION" },
        ["TRUNCATE"] = new[] { "TABLE" },
    };

    bool StartsStatement(int at)
    {
        if (!Starts.Contains(t[at].Text)) return false;
        if (!StartsBefore.TryGetValue(t[at].Text, out var next)) return true;
        return at + 1 < t.Count && next.Any(w => t[at + 1].Is(w));
    }

    readonly List<Token> t;
    readonly string source;
    int p;

    public Parser(List<Token> tokens, string source) { t = tokens; this.source = source; }

    Token Peek(int k = 0) => p + k < t.Count ? t[p + k] : null;
    bool Eof => p >= t.Count;

    public List<Stmt> ParseAll()
    {
        var list = new List<Stmt>();
        while (!Eof)
        {
            if (Peek().IsOp(";")) { p++; continue; }
            list.Add(ParseStatement());
        }
        return list;
    }

    Stmt ParseStatement()
    {
        while (!Eof && Peek().IsOp(";")) p++;
        if (Eof) throw new SqlError(102, "Incorrect syntax near the end of the batch.");
        Token first = Peek();
        if (first.Kind == TK.Word)
        {
            switch (first.Upper)
            {
                case "IF":
                    {
                        p++;
                        var stmt = new IfStmt { Condition = Collect(false) };
                        stmt.Then = ParseStatement();
                        while (!Eof && Peek().IsOp(";")) p++;
                        if (!Eof && Peek().Is("ELSE")) { p++; stmt.Else = ParseStatement(); }
                        return stmt;
                    }
                case "WHILE":
                    {
                        p++;
                        var stmt = new WhileStmt { Condition = Collect(false) };
                        stmt.Body = ParseStatement();
                        return stmt;
                    }
                case "BEGIN":
                    {
                        var next = Peek(1);
                        if (next != null && (next.Is("TRAN") || next.Is("TRANSACTION") || next.Is("DISTRIBUTED"))) break;
                        if (next != null && next.Is("TRY"))
                        {
                            p += 2;
                            var tryBlock = Block("TRY");
                            if (Peek() != null && Peek().Is("BEGIN") && Peek(1) != null && Peek(1).Is("CATCH")) { p += 2; return new TryStmt { Try = tryBlock, Catch = Block("CATCH") }; }
                            // A TRY block with no BEGIN CATCH after it gets an empty catch block
                            // in this stub. SQL Server raises a syntax error, because a CATCH
                            // block must follow END TRY directly.
                            return new TryStmt { Try = tryBlock, Catch = new BlockStmt() };
                        }
                        p++;
                        return Block(null);
                    }
                case "CREATE":
                case "ALTER":
                    {
                        var next = Peek(1);
                        // A procedure definition is accepted anywhere, even nested inside IF or
                        // after other statements, and it takes the rest of the batch as its body.
                        // SQL Server raises error 111 unless CREATE or ALTER PROCEDURE is the
                        // first statement in the batch.
                        if (next != null && (next.Is("PROC") || next.Is("PROCEDURE"))) return Procedure(first.Is("ALTER"));
                        break;
                    }
                case "ELSE":
                case "END":
                    throw new SqlError(156, "Incorrect syntax near the keyword '" + first.Upper + "'.");
            }
        }
        return new SimpleStmt { Tokens = Collect(true) };
    }

    BlockStmt Block(string closing)
    {
        var block = new BlockStmt();
        while (true)
        {
            while (!Eof && Peek().IsOp(";")) p++;
            if (Eof) throw new SqlError(102, "Incorrect syntax near the end of the batch: END expected.");
            if (Peek().Is("END"))
            {
                p++;
                // A bare END also closes a TRY or CATCH block here, while SQL Server requires END
                // TRY or END CATCH.
                if (closing != null && Peek() != null && Peek().Is(closing)) p++;
                return block;
            }
            block.Body.Add(ParseStatement());
        }
    }

    Stmt Procedure(bool alter)
    {
        p += 2;
        var name = new StringBuilder();
        while (!Eof && (Peek().IsName || Peek().IsOp(".")))
        {
            name.Append(Peek().IsOp(".") ? "." : Peek().Text);
            p++;
        }
        int paramStart = Eof ? source.Length : Peek().Pos;
        int depth = 0;
        while (!Eof && !(depth == 0 && Peek().Is("AS")))
        {
            if (Peek().IsOp("(")) depth++;
            if (Peek().IsOp(")")) depth--;
            p++;
        }
        if (Eof) throw new SqlError(102, "Incorrect syntax near '" + name + "'.");
        string prms = source.Substring(paramStart, Peek().Pos - paramStart).Trim();
        if (prms.StartsWith("(") && prms.EndsWith(")")) prms = prms.Substring(1, prms.Length - 2);
        p++;
        string body = Eof ? "" : source.Substring(Peek().Pos);
        p = t.Count;
        return new ProcStmt { Name = Session.PlainName(name.ToString()), Params = prms, Body = body, Alter = alter };
    }

    // The tokens of one statement (simple = true) or of a condition (up to the next statement's first keyword).
    List<Token> Collect(bool simple)
    {
        var list = new List<Token>();
        string kind = simple ? Peek().Upper : "";
        string second = simple && Peek(1) != null ? Peek(1).Upper : "";
        if (simple) list.Add(t[p++]);
        int depth = 0, caseDepth = 0;
        bool values = false, continued = false;
        while (!Eof)
        {
            Token k = Peek();
            if (depth == 0 && caseDepth == 0)
            {
                if (k.IsOp(";")) { if (simple) p++; break; }
                if (k.Kind == TK.Word && StartsStatement(p))
                {
                    string u = k.Upper;
                    Token prev = list.Count > 0 ? list[list.Count - 1] : null;
                    bool keep = false;
                    if (simple && prev != null)
                    {
                        if (u == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || prev.Is("FOR") || prev.Is("AS"))) keep = true;
                        else if ((u == "SELECT" || u == "EXEC" || u == "EXECUTE") && kind == "INSERT" && !values && !continued) { keep = true; continued = true; }
                        else if (u == "SET" && kind == "UPDATE" && !continued) { keep = true; continued = true; }
                        else if ((u == "DELETE" || u == "UPDATE") && prev.Is("ON")) keep = true;
                        else if (u == "SET" && (prev.Is("DELETE") || prev.Is("UPDATE"))) keep = true;
                        else if (u == "SELECT" && kind == "DECLARE" && prev.Is("FOR")) keep = true;
                    }
                    if (!keep) break;
                }
            }
            if (k.IsOp("(")) depth++;
            else if (k.IsOp(")")) { if (depth == 0) throw new SqlError(102, "Incorrect syntax near ')'."); depth--; }
            else if (k.Is("CASE")) caseDepth++;
            else if (k.Is("END") && caseDepth > 0) caseDepth--;
            else if (k.Is("VALUES")) values = true;
            list.Add(k);
            p++;
        }
        return list;
    }
}
