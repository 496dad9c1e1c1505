// The one place where T-SQL becomes what PostgreSQL runs. A batch is tokenized and parsed into
// statements; DECLARE, SET, SELECT @v = ..., IF, WHILE and BEGIN...END are run here, and every
// other statement is translated (names, types, functions, CONVERT styles, TOP, table hints,
// values of variables written in as literals) and sent to PostgreSQL. Conversions that SQL Server
// makes implicitly (text into numbers and dates, text + text) are given to PostgreSQL in Prepare.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;

namespace SqlServerStandIn;

/// <summary>
/// Engine holds one PostgreSQL connection for one client, the name of its open transaction with a
/// list of savepoint names, and a table of variables that each Run rebuilds from the given
/// parameters. Run hands each parsed statement to Execute, which works out control flow and
/// variable assignments by asking PostgreSQL small SELECTs, and passes every other statement
/// through Translate and Query, reporting result sets and counts to the two callbacks. Failures
/// raised here as EngineException, like PostgreSQL errors, reach the client as SQL errors.
/// </summary>
public sealed class EngineException(string message) : Exception(message);

public enum Kind { Int, Decimal, DateTime, Bit, Float, Text }

public sealed class Column
{
    public string Name;
    public int Ordinal;
    public Kind Kind;
    public byte Size;
    public int Scale = -1;
}

public sealed class Engine
{
    // What PostgreSQL needs to read T-SQL as SQL Server would: functions it lacks, ISNULL (whose
    // result takes the first argument's type; '' as a date is 1900-01-01), text + text, and the implicit conversions of text
    // to numbers and dates.
    const string Setup = """
        CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3) AS 'SELECT localtimestamp(3)' LANGUAGE sql;
        CREATE OR REPLACE FUNCTION year(timestamp) RETURNS int AS 'SELECT extract(year FROM $1)::int' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION month(timestamp) RETURNS int AS 'SELECT extract(month FROM $1)::int' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION day(timestamp) RETURNS int AS 'SELECT extract(day FROM $1)::int' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION len(text) RETURNS int AS 'SELECT length(rtrim($1))' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION str(numeric) RETURNS text AS 'SELECT lpad(round($1)::text, 10)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION rtrim(numeric) RETURNS text AS 'SELECT $1::text' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text AS 'SELECT $1::text' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION round(float8, int) RETURNS float8 AS 'SELECT round($1::numeric, $2)::float8' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION round(numeric, int, int) RETURNS numeric AS 'SELECT CASE WHEN $3 = 0 THEN round($1, $2) ELSE trunc($1, $2) END' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_isnull(anycompatible, anycompatible) RETURNS anycompatible AS 'SELECT coalesce($1, $2)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_isnull(text, text) RETURNS text AS 'SELECT coalesce($1, $2)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_isnull(text, numeric) RETURNS text AS 'SELECT coalesce($1, $2::text)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_isnull(text, int) RETURNS text AS 'SELECT coalesce($1, $2::text)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_isnull(timestamp, text) RETURNS timestamp AS 'SELECT coalesce($1, CASE WHEN $2 = '''' THEN ''1900-01-01'' ELSE $2::timestamp END)' LANGUAGE sql IMMUTABLE;
        CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS text AS 'SELECT $1 || $2' LANGUAGE sql IMMUTABLE STRICT;
        DO $$ BEGIN
          CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
        EXCEPTION WHEN duplicate_function OR duplicate_object THEN NULL; END $$;
        DO $$ DECLARE s text; t text; BEGIN
          FOREACH s IN ARRAY ARRAY['text', 'varchar', 'bpchar'] LOOP
            FOREACH t IN ARRAY ARRAY['numeric', 'int4', 'int8', 'timestamp'] LOOP
              BEGIN
                EXECUTE format('CREATE CAST (%s AS %s) WITH INOUT AS IMPLICIT', s, t);
              EXCEPTION WHEN duplicate_object THEN NULL; END;
            END LOOP;
          END LOOP;
        END $$;
        """;

    public static void Prepare(string pg)
    {
        using var cnn = new NpgsqlConnection(pg);
        cnn.Open();
        using var cmd = new NpgsqlCommand(Setup, cnn);
        cmd.ExecuteNonQuery();
    }

    readonly NpgsqlConnection cnn;
    string transaction;
    /// <summary>Set when the server ended the transaction itself; the client is told so.</summary>
    public bool Aborted;
    readonly List<string> savepoints = new();

    public Engine(NpgsqlConnection cnn)
    {
        this.cnn = cnn;
        Command("SET DateStyle = 'ISO, DMY'");
    }

    int Command(string sql)
    {
        using var cmd = new NpgsqlCommand(sql, cnn);
        return cmd.ExecuteNonQuery();
    }

    // ---- transactions ----
    public void Begin(string name)
    {
        if (transaction != null) throw new EngineException("A transaction is already open on this connection.");
        Command("BEGIN ISOLATION LEVEL READ COMMITTED");
        transaction = name ?? "";
        savepoints.Clear();
    }

    public void Commit()
    {
        if (transaction == null) throw new EngineException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        Command("COMMIT");
        transaction = null;
    }

    /// <summary>True when the whole transaction ended; false when it went back to a savepoint.</summary>
    public bool Rollback(string name)
    {
        if (transaction == null) throw new EngineException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (!string.IsNullOrEmpty(name) && !name.Equals(transaction, StringComparison.OrdinalIgnoreCase))
        {
            int i = savepoints.FindLastIndex(s => s.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new EngineException($"Cannot roll back {name}. No transaction or savepoint of that name was found.");
            Command($"ROLLBACK TO SAVEPOINT save_{i}");
            return false;
        }
        Command("ROLLBACK");
        transaction = null;
        return true;
    }

    public void Save(string name)
    {
        if (transaction == null) throw new EngineException("The SAVE TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        savepoints.Add(name);
        Command($"SAVEPOINT save_{savepoints.Count - 1}");
    }

    public void Reset()
    {
        if (transaction != null) Rollback(null);
    }

    // ---- running a batch ----
    sealed class Variable
    {
        public string Type;
        public object Value;
    }

    Dictionary<string, Variable> variables;
    Action<IReadOnlyList<Column>, List<object[]>> onRows;
    Action<long?> onDone;

    public void Run(string text, Dictionary<string, object> parameters, Action<IReadOnlyList<Column>, List<object[]>> rows, Action<long?> done)
    {
        variables = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        foreach (var p in parameters) variables[p.Key] = new Variable { Value = p.Value };
        onRows = rows;
        onDone = done;
        var parser = new Parser(Tokenizer.Read(text));
        while (!parser.AtEnd)
        {
            var statement = parser.Statement();
            if (statement != null) Execute(statement);
        }
    }

    void Execute(Node node)
    {
        switch (node)
        {
            case Block b:
                foreach (var n in b.Body) Execute(n);
                break;
            case Declare d:
                foreach (var (name, type, init) in d.Items)
                {
                    variables[name] = new Variable { Type = type };
                    if (init != null) variables[name].Value = Evaluate(init, type);
                }
                break;
            case SetVar s:
                Lookup(s.Name).Value = Evaluate(s.Expression, Lookup(s.Name).Type);
                break;
            case SelectInto s:
                {
                    var sql = new StringBuilder("SELECT ");
                    for (int i = 0; i < s.Items.Count; i++)
                        sql.Append(i > 0 ? ", " : "").Append(Cast(Translate(s.Items[i].expr), Lookup(s.Items[i].name).Type));
                    sql.Append(' ').Append(Translate(s.Rest));
                    var (_, rows, _) = Query(sql.ToString());
                    if (rows.Count > 0)
                        for (int i = 0; i < s.Items.Count; i++) Lookup(s.Items[i].name).Value = rows[^1][i];
                    break;
                }
            case If f:
                if (Condition(f.Condition)) Execute(f.Then);
                else if (f.Else != null) Execute(f.Else);
                break;
            case While w:
                for (int guard = 0; Condition(w.Condition); guard++)
                {
                    // The loop stops with an error after 100000 passes, unlike SQL Server, which
                    // sets no such limit on a WHILE loop.
                    if (guard > 100000) throw new EngineException("WHILE ran 100000 times.");
                    Execute(w.Body);
                }
                break;
            case Tran t:
                if (t.Kind == "BEGIN") Begin(t.Name);
                else if (t.Kind == "COMMIT") Commit();
                else if (t.Kind == "SAVE") Save(t.Name);
                else Rollback(t.Name);
                break;
            case Sql q:
                {
                    var (columns, rows, count) = Query(Translate(q.Tokens), q.Tokens);
                    if (columns.Count > 0) onRows(columns, rows);
                    onDone(count);
                    break;
                }
        }
    }

    Variable Lookup(string name) =>
        variables.TryGetValue(name, out var v) ? v : throw new EngineException($"Must declare the scalar variable \"{name}\".");

    object Evaluate(List<Token> expression, string type)
    {
        var (_, rows, _) = Query("SELECT " + Cast(Translate(expression), type));
        return rows.Count > 0 ? rows[0][0] : null;
    }

    bool Condition(List<Token> condition)
    {
        var (_, rows, _) = Query("SELECT CASE WHEN " + Translate(condition) + " THEN 1 ELSE 0 END");
        return System.Convert.ToInt32(rows[0][0]) == 1;
    }

    static string Cast(string sql, string type) => type == null ? sql : $"CAST(({sql}) AS {type})";

    (List<Column>, List<object[]>, long?) Query(string sql, List<Token> original = null)
    {
        bool guarded = transaction != null;
        if (guarded) Command("SAVEPOINT statement");
        try
        {
            // Locks asked for by table hints are taken only while a transaction is open; outside
            // one they are dropped, unlike SQL Server, which still holds them for the statement.
            if (guarded)
                foreach (var table in locks.Distinct()) Command($"LOCK TABLE {table} IN SHARE ROW EXCLUSIVE MODE");
            locks.Clear();
            using var cmd = new NpgsqlCommand(sql, cnn);
            using var reader = cmd.ExecuteReader();
            var columns = new List<Column>();
            var rows = new List<object[]>();
            if (reader.FieldCount > 0)
            {
                var schema = reader.GetColumnSchema();
                var names = original == null ? null : Names(original);
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    var type = reader.GetFieldType(i);
                    var name = reader.GetName(i);
                    var c = new Column { Ordinal = i, Name = name == "?column?" ? "" : names != null && names.TryGetValue(name, out var n) ? n : name };
                    if (type == typeof(short)) { c.Kind = Kind.Int; c.Size = 2; }
                    else if (type == typeof(int)) { c.Kind = Kind.Int; c.Size = 4; }
                    else if (type == typeof(long)) { c.Kind = Kind.Int; c.Size = 8; }
                    else if (type == typeof(decimal)) { c.Kind = Kind.Decimal; c.Scale = schema[i].NumericScale is int s && s >= 0 && schema[i].NumericPrecision > 0 ? s : -1; }
                    else if (type == typeof(DateTime)) c.Kind = Kind.DateTime;
                    else if (type == typeof(bool)) c.Kind = Kind.Bit;
                    else if (type == typeof(double) || type == typeof(float)) c.Kind = Kind.Float;
                    else c.Kind = Kind.Text;
                    columns.Add(c);
                }
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
            }
            reader.Close();
            long? count = columns.Count > 0 ? rows.Count : reader.RecordsAffected >= 0 ? reader.RecordsAffected : null;
            if (guarded) Command("RELEASE SAVEPOINT statement");
            return (columns, rows, count);
        }
        catch (PostgresException ex)
        {
            Console.Error.WriteLine($"{ex.MessageText}\n  in: {sql}");
            locks.Clear();
            // A deadlock victim's whole transaction is rolled back, as SQL Server does.
            if (guarded && ex.SqlState == PostgresErrorCodes.DeadlockDetected) { Command("ROLLBACK"); transaction = null; Aborted = true; }
            else if (guarded) Command("ROLLBACK TO SAVEPOINT statement");
            throw;
        }
    }

    // Result columns keep the spelling the query gave them: an alias after AS first, else the
    // last part of a name that the query wrote.
    static Dictionary<string, string> Names(List<Token> tokens)
    {
        var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i < tokens.Count; i++)
            if (tokens[i].Is(TokenKind.Word, TokenKind.Quoted) && i > 0 && tokens[i - 1].IsWord("AS"))
                names[tokens[i].Name.ToLowerInvariant()] = tokens[i].Name;
        foreach (var t in tokens)
            if (t.Is(TokenKind.Word, TokenKind.Quoted)) names.TryAdd(t.Name.ToLowerInvariant(), t.Name);
        return names;
    }

    // ---- translation ----
    static readonly Dictionary<string, string> Types = new(StringComparer.OrdinalIgnoreCase)
    {
        ["NVARCHAR"] = "VARCHAR", ["NCHAR"] = "CHAR", ["NTEXT"] = "TEXT", ["DATETIME"] = "TIMESTAMP(3)",
        ["SMALLDATETIME"] = "TIMESTAMP(0)", ["DATETIME2"] = "TIMESTAMP", ["MONEY"] = "NUMERIC(19,4)",
        ["SMALLMONEY"] = "NUMERIC(10,4)", ["TINYINT"] = "SMALLINT", ["BIT"] = "BOOLEAN", ["FLOAT"] = "DOUBLE PRECISION",
        ["IMAGE"] = "BYTEA", ["VARBINARY"] = "BYTEA", ["UNIQUEIDENTIFIER"] = "UUID",
    };

    static readonly Regex SpanishTime = new(@"^(\d{1,2}/\d{1,2}/\d{4})\s+(\d{1,2})(:\d{2}(?::\d{2}(?:\.\d+)?)?)\s*([ap])\.?\s*m\.?$", RegexOptions.IgnoreCase);

    /// <summary>Day-first date text with a Spanish a. m./p. m. mark, in the 24-hour form PostgreSQL reads.</summary>
    static string DateText(string s)
    {
        var m = SpanishTime.Match(s.Trim());
        if (!m.Success) return s;
        int hour = int.Parse(m.Groups[2].Value) % 12 + (char.ToLowerInvariant(m.Groups[4].Value[0]) == 'p' ? 12 : 0);
        return $"{m.Groups[1].Value} {hour:00}{m.Groups[3].Value}";
    }

    static string Literal(string s) => "'" + DateText(s).Replace("'", "''") + "'";

    string Value(Variable v)
    {
        var o = v.Value;
        // A byte[] value raises an error, so binary parameters that SQL Server accepts fail here.
        string text = o switch
        {
            null or DBNull => "NULL",
            string s => Literal(s),
            bool b => b ? "1" : "0",
            DateTime d => $"CAST('{d:yyyy-MM-dd HH:mm:ss.fff}' AS TIMESTAMP(3))",
            double or float => $"CAST({System.Convert.ToDouble(o).ToString("R", CultureInfo.InvariantCulture)} AS DOUBLE PRECISION)",
            byte[] => throw new EngineException("Binary values are not served."),
            IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
            _ => Literal(o.ToString()),
        };
        if (text.StartsWith('-')) text = "(" + text + ")";
        return v.Type == null ? text : $"CAST({text} AS {v.Type})";
    }

    string Translate(List<Token> tokens)
    {
        var t = new List<Token>(tokens);
        var sb = new StringBuilder();
        // T-SQL allows DELETE without FROM and INSERT without INTO.
        if (t.Count > 1 && t[0].IsWord("DELETE") && !t[1].IsWord("FROM")) t.Insert(1, Token.Word("FROM"));
        if (t.Count > 1 && t[0].IsWord("INSERT") && !t[1].IsWord("INTO")) t.Insert(1, Token.Word("INTO"));
        var limits = new Dictionary<int, string>();
        for (int i = 0; i < t.Count; i++)
        {
            var k = t[i];
            if (limits.TryGetValue(i, out var limit)) { sb.Append(" LIMIT ").Append(limit); limits.Remove(i); }
            string piece;
            // System variables such as @@ROWCOUNT and @@IDENTITY are refused, where SQL Server
            // serves them; any other variable is written into the text as a literal, not sent as a
            // parameter.
            if (k.Kind == TokenKind.Var)
                piece = k.Text.StartsWith("@@") ? throw new EngineException($"{k.Text} is not served.") : Value(Lookup(k.Text));
            else if (k.Kind == TokenKind.Str) piece = Literal(k.Name);
            else if (k.Kind == TokenKind.Quoted) piece = "\"" + k.Name.ToLowerInvariant() + "\"";
            else if (k.Kind == TokenKind.Word)
            {
                string w = k.Text.ToUpperInvariant();
                bool call = i + 1 < t.Count && t[i + 1].Text == "(";
                bool qualified = i > 0 && t[i - 1].Text == "." || i + 1 < t.Count && t[i + 1].Text == ".";
                if (w == "ISNULL" && call) piece = "tsql_isnull";
                else if (w == "CONVERT" && call) { i = Convert(t, i, sb); continue; }
                else if (w == "COUNT" && call)
                {
                    int close = Close(t, i + 1);
                    t.Insert(close + 1, Token.Symbol(")"));
                    t.InsertRange(close + 1, new[] { Token.Word("AS"), Token.Word("INT") });
                    piece = "CAST(COUNT";
                }
                else if (w == "WITH" && i + 2 < t.Count && t[i + 1].Text == "(" && Hints.Contains(t[i + 2].Text))
                {
                    // A table hint: UPDLOCK, HOLDLOCK, TABLOCKX or XLOCK lock the table until the
                    // transaction ends, as SQL Server's range locks keep others from writing it.
                    int close = Close(t, i + 1);
                    // The whole table named before WITH is locked in SHARE ROW EXCLUSIVE mode,
                    // where SQL Server's UPDLOCK and XLOCK lock rows or ranges; NOLOCK and ROWLOCK
                    // have no effect here, so NOLOCK gives no dirty reads.
                    if (t.GetRange(i + 2, close - i - 2).Any(h => h.Text.ToUpperInvariant() is "UPDLOCK" or "HOLDLOCK" or "TABLOCKX" or "XLOCK"))
                        locks.Add(t[i - 1].Text);
                    i = close;
                    continue;
                }
                else if (w == "TOP" && i + 1 < t.Count)
                {
                    var n = t[i + 1].Text == "(" ? Translate(t.GetRange(i + 2, Close(t, i + 1) - i - 2)) : t[i + 1].Text;
                    int skip = t[i + 1].Text == "(" ? Close(t, i + 1) : i + 1;
                    int end = ScopeEnd(t, i);
                    limits.TryAdd(end, n);
                    i = skip;
                    continue;
                }
                else if (!qualified && Types.TryGetValue(w, out var type)) piece = type;
                else piece = k.Text;
            }
            else piece = k.Text;
            if (sb.Length > 0 && (k.Space || NeedsSpace(sb[^1], piece))) sb.Append(' ');
            sb.Append(piece);
        }
        foreach (var l in limits) sb.Append(" LIMIT ").Append(l.Value);
        return sb.ToString();
    }

    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase) { "UPDLOCK", "HOLDLOCK", "TABLOCKX", "XLOCK", "NOLOCK", "ROWLOCK" };
    readonly List<string> locks = new();

    static bool NeedsSpace(char last, string next) =>
        next.Length > 0 && (char.IsLetterOrDigit(last) || last == '_') && (char.IsLetterOrDigit(next[0]) || next[0] == '_');

    static int Close(List<Token> t, int open)
    {
        int depth = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].Text == "(") depth++;
            else if (t[i].Text == ")" && --depth == 0) return i;
        }
        throw new EngineException("Incorrect syntax: a parenthesis is not closed.");
    }

    // Where the SELECT that holds TOP ends: the parenthesis that closes it, or the statement's end.
    static int ScopeEnd(List<Token> t, int from)
    {
        int depth = 0;
        for (int i = from; i < t.Count; i++)
        {
            if (t[i].Text == "(") depth++;
            else if (t[i].Text == ")" && --depth < 0) return i;
        }
        return t.Count;
    }

    // CONVERT(type, x[, style]): styles 103 (dd/mm/yyyy) and 108 (hh:mm:ss) for text.
    int Convert(List<Token> t, int at, StringBuilder sb)
    {
        int close = Close(t, at + 1);
        var parts = new List<List<Token>> { new() };
        int depth = 0;
        for (int i = at + 2; i < close; i++)
        {
            if (t[i].Text == "(") depth++;
            if (t[i].Text == ")") depth--;
            if (t[i].Text == "," && depth == 0) parts.Add(new List<Token>());
            else parts[^1].Add(t[i]);
        }
        string type = Translate(parts[0]);
        string value = Translate(parts[1]);
        string style = parts.Count > 2 ? Translate(parts[2]).Trim() : null;
        bool text = Regex.IsMatch(type, @"^\s*(VAR)?CHAR", RegexOptions.IgnoreCase);
        if (text && !type.Contains('(')) type += "(30)";
        string result;
        // Only styles 103 and 108 are honoured; any other style is ignored and the value is just
        // cast, unlike SQL Server, which formats by each style it defines.
        if (text && style == "103") result = $"CAST(to_char(CAST(({value}) AS TIMESTAMP), 'DD/MM/YYYY') AS {type})";
        else if (text && style == "108") result = $"CAST(to_char(CAST(({value}) AS TIMESTAMP), 'HH24:MI:SS') AS {type})";
        else result = $"CAST(({value}) AS {type})";
        if (sb.Length > 0) sb.Append(' ');
        sb.Append(result);
        return close;
    }
}
