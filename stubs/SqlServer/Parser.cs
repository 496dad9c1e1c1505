// Tokens and statements of a T-SQL batch, for the engine in TSql.cs.
using System.Text;

namespace SqlServerStandIn;

public enum TokenKind { Word, Quoted, Str, Num, Var, Symbol }

public sealed class Token
{
    public TokenKind Kind;
    public string Text;
    public string Name;
    public bool Space;

    public static Token Word(string w) => new() { Kind = TokenKind.Word, Text = w, Name = w, Space = true };
    public static Token Symbol(string s) => new() { Kind = TokenKind.Symbol, Text = s, Name = s };
    public bool IsWord(string w) => Kind == TokenKind.Word && Text.Equals(w, StringComparison.OrdinalIgnoreCase);
    public bool Is(params TokenKind[] kinds) => kinds.Contains(Kind);
    public override string ToString() => Text;
}

public static class Tokenizer
{
    public static List<Token> Read(string s)
    {
        var tokens = new List<Token>();
        int i = 0;
        bool space = false;
        while (i < s.Length)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { space = true; i++; continue; }
            if (c == '-' && i + 1 < s.Length && s[i + 1] == '-')
            {
                while (i < s.Length && s[i] != '\n') i++;
                space = true;
                continue;
            }
            if (c == '/' && i + 1 < s.Length && s[i + 1] == '*')
            {
                // An unclosed block comment silently swallows the rest of the batch here, whereas
                // SQL Server rejects the batch with a missing end comment mark error.
                int end = s.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? s.Length : end + 2;
                space = true;
                continue;
            }
            var t = new Token { Space = space };
            space = false;
            int start = i;
            // The N prefix is dropped and the literal is read as an ordinary string, so this stub
            // keeps no difference between Unicode and non-Unicode literals, as SQL Server does.
            if ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'')
            {
                var sb = new StringBuilder();
                i++;
                // A string with no closing quote runs to the end of the batch without error,
                // unlike SQL Server, which reports an unclosed quotation mark.
                while (i < s.Length)
                {
                    if (s[i] == '\'' && i + 1 < s.Length && s[i + 1] == '\'') { sb.Append('\''); i += 2; }
                    else if (s[i] == '\'') { i++; break; }
                    else sb.Append(s[i++]);
                }
                t.Kind = TokenKind.Str;
                t.Name = sb.ToString();
            }
            else if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"';
                // The first closing bracket or quote ends the name, so a doubled ]] or "" inside
                // it is not read as one literal character the way SQL Server reads it, and a
                // missing close is not an error.
                int end = s.IndexOf(close, i + 1);
                if (end < 0) end = s.Length - 1;
                t.Kind = TokenKind.Quoted;
                t.Name = s[(i + 1)..end];
                i = end + 1;
            }
            else if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
            {
                while (i < s.Length && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < s.Length && (s[i] == 'e' || s[i] == 'E') && i + 1 < s.Length && (char.IsDigit(s[i + 1]) || s[i + 1] == '-' || s[i + 1] == '+'))
                {
                    i += 2;
                    while (i < s.Length && char.IsDigit(s[i])) i++;
                }
                t.Kind = TokenKind.Num;
            }
            else if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
            {
                i++;
                while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '@' or '#' or '$')) i++;
                t.Kind = c == '@' ? TokenKind.Var : TokenKind.Word;
            }
            else
            {
                string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                i += two is "<>" or "<=" or ">=" or "!=" or "!<" or "!>" ? 2 : 1;
                t.Kind = TokenKind.Symbol;
            }
            t.Text = s[start..i];
            t.Name ??= t.Text;
            tokens.Add(t);
        }
        return tokens;
    }
}

public abstract class Node { }
public sealed class Sql(List<Token> tokens) : Node { public readonly List<Token> Tokens = tokens; }
public sealed class Block(List<Node> body) : Node { public readonly List<Node> Body = body; }
public sealed class Declare(List<(string, string, List<Token>)> items) : Node { public readonly List<(string name, string type, List<Token> init)> Items = items; }
public sealed class SetVar(string name, List<Token> expression) : Node { public readonly string Name = name; public readonly List<Token> Expression = expression; }
public sealed class SelectInto(List<(string, List<Token>)> items, List<Token> rest) : Node { public readonly List<(string name, List<Token> expr)> Items = items; public readonly List<Token> Rest = rest; }
public sealed class If(List<Token> condition, Node then, Node otherwise) : Node { public readonly List<Token> Condition = condition; public readonly Node Then = then, Else = otherwise; }
public sealed class While(List<Token> condition, Node body) : Node { public readonly List<Token> Condition = condition; public readonly Node Body = body; }
public sealed class Tran(string kind, string name) : Node { public readonly string Kind = kind, Name = name; }

public sealed class Parser(List<Token> tokens)
{
    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase)
    {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "WHILE", "BEGIN", "END", "ELSE",
        "CREATE", "DROP", "ALTER", "TRUNCATE", "EXEC", "EXECUTE", "PRINT", "RETURN", "COMMIT", "ROLLBACK", "SAVE",
    };

    int at;
    public bool AtEnd => at >= tokens.Count;
    Token Peek(int ahead = 0) => at + ahead < tokens.Count ? tokens[at + ahead] : null;
    bool PeekWord(string w, int ahead = 0) => Peek(ahead)?.IsWord(w) == true;

    public Node Statement()
    {
        var t = Peek();
        if (t.Text == ";") { at++; return null; }
        if (t.Kind != TokenKind.Word) return new Sql(Until("SELECT"));
        switch (t.Text.ToUpperInvariant())
        {
            case "DECLARE": return ParseDeclare();
            case "SET":
                if (Peek(1)?.Kind == TokenKind.Var)
                {
                    at++;
                    string name = tokens[at++].Text;
                    at++;
                    return new SetVar(name, Until("EXPR"));
                }
                // SET statements that do not assign a variable, such as session options, are
                // consumed and dropped, so they have no effect here, unlike in SQL Server.
                Until("SET");
                return null;
            case "IF":
                {
                    at++;
                    var condition = Until("IF");
                    var then = Statement();
                    Node otherwise = null;
                    if (PeekWord("ELSE")) { at++; otherwise = Statement(); }
                    return new If(condition, then, otherwise);
                }
            case "WHILE":
                {
                    at++;
                    var condition = Until("IF");
                    return new While(condition, Statement());
                }
            case "BEGIN":
                if (PeekWord("TRAN", 1) || PeekWord("TRANSACTION", 1)) return Transaction("BEGIN");
                {
                    at++;
                    var body = new List<Node>();
                    while (!AtEnd && !PeekWord("END"))
                    {
                        var n = Statement();
                        if (n != null) body.Add(n);
                    }
                    at++;
                    return new Block(body);
                }
            case "COMMIT": return Transaction("COMMIT");
            case "ROLLBACK": return Transaction("ROLLBACK");
            case "SAVE": return Transaction("SAVE");
            case "SELECT":
                if (Peek(1)?.Kind == TokenKind.Var && Peek(2)?.Text == "=") return ParseSelectInto();
                break;
        }
        var statement = Until(t.Text.ToUpperInvariant());
        return statement.Count == 0 ? throw new EngineException($"Incorrect syntax near '{t.Text}'.") : new Sql(statement);
    }

    Node Transaction(string kind)
    {
        at++;
        if (PeekWord("TRAN") || PeekWord("TRANSACTION")) at++;
        string name = null;
        if (Peek() is { Kind: TokenKind.Word or TokenKind.Var } n && !Starts.Contains(n.Text)) { name = n.Text; at++; }
        return new Tran(kind, name);
    }

    Node ParseDeclare()
    {
        at++;
        var items = new List<(string, string, List<Token>)>();
        while (true)
        {
            string name = tokens[at++].Text;
            if (PeekWord("AS")) at++;
            var type = new StringBuilder();
            type.Append(tokens[at++].Text);
            if (Peek()?.Text == "(")
            {
                while (Peek().Text != ")") type.Append(tokens[at++].Text);
                type.Append(tokens[at++].Text);
            }
            // Declared types are renamed to other type names rather than kept as T-SQL types;
            // NVARCHAR and NCHAR lose their N, so the Unicode distinction is gone.
            string pgType = type.ToString().ToUpperInvariant() switch
            {
                var x when x.StartsWith("NVARCHAR") => x[1..],
                var x when x.StartsWith("NCHAR") => x[1..],
                "DATETIME" or "SMALLDATETIME" => "TIMESTAMP(3)",
                "MONEY" => "NUMERIC(19,4)",
                "BIT" or "TINYINT" => "SMALLINT",
                "FLOAT" => "DOUBLE PRECISION",
                "INTEGER" => "INT",
                var x when x is "VARCHAR" or "CHAR" => x + "(1)",
                var x => x,
            };
            List<Token> init = null;
            if (Peek()?.Text == "=") { at++; init = Until("EXPR", true); }
            items.Add((name, pgType, init));
            if (Peek()?.Text == ",") { at++; continue; }
            break;
        }
        return new Declare(items);
    }

    Node ParseSelectInto()
    {
        at++;
        var items = new List<(string, List<Token>)>();
        while (true)
        {
            string name = tokens[at].Text;
            at += 2;
            var expr = Until("EXPR", true, "FROM");
            items.Add((name, expr));
            if (Peek()?.Text == ",") { at++; continue; }
            break;
        }
        var rest = PeekWord("FROM") ? Until("SELECT") : new List<Token>();
        return new SelectInto(items, rest);
    }

    /// <summary>
    /// The tokens of one statement, up to where the next begins. kind says which statement it is,
    /// since SELECT continues an INSERT and SET continues an UPDATE; EXPR ends at any keyword
    /// that starts a statement, and commas (when asked) or the given stop words end it too.
    /// </summary>
    List<Token> Until(string kind, bool stopAtComma = false, string stopWord = null)
    {
        var list = new List<Token>();
        int depth = 0, cases = 0;
        bool seenValues = false, seenSelect = false, seenSet = false;
        while (!AtEnd)
        {
            var t = Peek();
            if (depth == 0 && list.Count > 0 || depth == 0 && kind is "EXPR" or "IF")
            {
                if (t.Text == ";") break;
                if (stopAtComma && t.Text == "," && cases == 0) break;
                if (stopWord != null && t.IsWord(stopWord)) break;
                if (t.Kind == TokenKind.Word && Starts.Contains(t.Text))
                {
                    string w = t.Text.ToUpperInvariant();
                    bool boundary = w switch
                    {
                        "END" or "ELSE" => cases == 0,
                        "SELECT" => !(kind == "INSERT" && !seenValues && !seenSelect) &&
                                    !(list.Count > 0 && (list[^1].IsWord("UNION") || list[^1].IsWord("ALL") || list[^1].IsWord("EXCEPT") || list[^1].IsWord("INTERSECT"))),
                        "SET" => !(kind == "UPDATE" && !seenSet),
                        _ => true,
                    };
                    if (boundary && (list.Count > 0 || kind is "EXPR" or "IF")) break;
                    if (w == "SELECT") seenSelect = true;
                    if (w == "SET") seenSet = true;
                }
                if (t.IsWord("VALUES")) seenValues = true;
            }
            if (t.Text == "(") depth++;
            if (t.Text == ")") depth--;
            if (t.IsWord("CASE")) cases++;
            if (t.IsWord("END") && cases > 0) cases--;
            list.Add(t);
            at++;
        }
        return list;
    }
}
