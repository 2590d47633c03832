// Stand-in for SQL Server, engine side: one SQLite file per database name, created from db/schema.sql on first use; T-SQL
// batches parsed with ScriptDom and run statement by statement (variables, IF/WHILE, procedures and scalar functions of the
// schema), queries translated to SQLite by Translator. Dates are kept as 'yyyy-MM-dd HH:mm:ss.fff' text so that they compare
// and sort as SQL Server's do. Transaction manager requests (SqlTransaction) begin, commit and roll back a SQLite transaction
// of the session; T-SQL's own transaction statements are acknowledged only.
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

sealed class SqlError : Exception { public SqlError(string m) : base(m) { } }
sealed class ReturnSignal : Exception { public object Value; public ReturnSignal(object v) { Value = v; } }

sealed class Catalog
{
    public readonly Dictionary<string, string> Views = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, CreateFunctionStatement> Functions = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, ProcedureStatementBody> Procs = new(StringComparer.OrdinalIgnoreCase);
    public readonly HashSet<string> DateColumns = new(StringComparer.OrdinalIgnoreCase);
    public readonly HashSet<string> TextColumns = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, int> Scales = new(StringComparer.OrdinalIgnoreCase);
    // Each table's insertable columns in order, and whether each holds text.
    public readonly Dictionary<string, List<(string Name, bool Text)>> Columns = new(StringComparer.OrdinalIgnoreCase);
    public readonly List<TSqlStatement> Ddl = new();
    public readonly Dictionary<string, List<CreateTriggerStatement>> InsertTriggers = new(StringComparer.OrdinalIgnoreCase);

    public static TSqlFragment Parse(string sql)
    {
        var parser = new TSql160Parser(true);
        var f = parser.Parse(new StringReader(sql), out var errors);
        if (errors.Count > 0) throw new SqlError("Incorrect syntax near line " + errors[0].Line + ": " + errors[0].Message);
        return f;
    }

    public Catalog(IEnumerable<string> files)
    {
        foreach (var file in files.Where(File.Exists))
            foreach (var batch in ((TSqlScript)Parse(File.ReadAllText(file))).Batches)
                foreach (var st in batch.Statements) Add(st);
    }

    public void Add(TSqlStatement st)
    {
        switch (st)
        {
            case CreateFunctionStatement f: Functions[f.Name.BaseIdentifier.Value] = f; break;
            case CreateProcedureStatement p: Procs[p.ProcedureReference.Name.BaseIdentifier.Value] = p; break;
            case CreateViewStatement v when SimpleView(v) is string t: Views[v.SchemaObjectName.BaseIdentifier.Value] = t; break;
            case CreateTriggerStatement tr when tr.TriggerActions.Any(a => a.TriggerActionType == TriggerActionType.Insert):
                {
                    var table = tr.TriggerObject.Name.BaseIdentifier.Value;
                    if (!InsertTriggers.TryGetValue(table, out var l)) InsertTriggers[table] = l = new();
                    l.Add(tr);
                    break;
                }
            case CreateTableStatement t:
                var cols = Columns[t.SchemaObjectName.BaseIdentifier.Value] = new();
                foreach (var c in t.Definition.ColumnDefinitions)
                {
                    if (c.DataType == null) continue;
                    var k = TypeCodec.FromDeclared(Translator.TypeText(c.DataType));
                    cols.Add((c.ColumnIdentifier.Value, k?.Kind == ColKind.NVarChar));
                    if (k?.Kind == ColKind.DateTime) DateColumns.Add(c.ColumnIdentifier.Value);
                    if (k?.Kind == ColKind.NVarChar) TextColumns.Add(c.ColumnIdentifier.Value);
                    if (k?.Kind == ColKind.Decimal) Scales[c.ColumnIdentifier.Value] = k.Scale;
                }
                Ddl.Add(st);
                break;
            default: Ddl.Add(st); break;
        }
    }

    static string SimpleView(CreateViewStatement v)
    {
        if (v.SelectStatement.QueryExpression is QuerySpecification q && q.SelectElements.Count == 1 && q.SelectElements[0] is SelectStarExpression
            && q.FromClause?.TableReferences.Count == 1 && q.FromClause.TableReferences[0] is NamedTableReference n && q.WhereClause == null)
            return n.SchemaObject.BaseIdentifier.Value;
        return null;
    }
}

sealed class Server
{
    readonly string dataDir;
    public readonly Catalog Catalog;
    static readonly object CreateLock = new();

    public Server(string dataDir, IEnumerable<string> schemaFiles)
    {
        this.dataDir = dataDir;
        Directory.CreateDirectory(dataDir);
        Catalog = new Catalog(schemaFiles);
    }

    public Session Open(string db)
    {
        if (db.Equals("master", StringComparison.OrdinalIgnoreCase)) db = "master_stub";
        var path = Path.Combine(dataDir, Regex.Replace(db.ToLowerInvariant(), @"[^a-z0-9_\-]", "_") + ".db");
        lock (CreateLock)
        {
            // A database file that doesn't exist is created on first open and filled from the
            // schema, and a failing schema statement is only logged and skipped; SQL Server
            // refuses a connection to a database that doesn't exist.
            bool fresh = !File.Exists(path);
            var s = new Session(this, path, db);
            if (fresh)
            {
                var w = new TokenWriter();
                foreach (var st in Catalog.Ddl)
                {
                    try { s.Exec(st, s.Globals, w); }
                    catch (Exception e) { Console.Error.WriteLine("[" + db + "] schema statement at line " + st.StartLine + " skipped: " + e.Message); }
                }
            }
            return s;
        }
    }
}

sealed class Session : IDisposable
{
    readonly Server server;
    public readonly SqliteConnection Conn;
    public readonly Dictionary<string, object> Globals = new();
    public readonly string DbName;
    long rowCount;
    bool inProc;
    TokenWriter current;

    public Session(Server s, string path, string db)
    {
        server = s;
        DbName = db;
        Conn = new SqliteConnection("Data Source=" + path + ";Pooling=False");
        Conn.Open();
        using (var c = Conn.CreateCommand())
        {
            // synchronous=OFF lets a commit return before the data reaches disk, so a crash can
            // lose committed work that SQL Server would have kept.
            c.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000; PRAGMA synchronous=OFF;";
            c.ExecuteNonQuery();
        }
        Functions.Register(this);
        foreach (var f in s.Catalog.Functions.Values)
        {
            var fn = f;
            Conn.CreateFunction<object>(f.Name.BaseIdentifier.Value, args => CallFunction(fn, args));
        }
    }

    public void Dispose() => Conn.Dispose();

    bool inTran;
    public void Transact(int req)
    {
        string sql = req switch { 5 when !inTran => "BEGIN IMMEDIATE", 7 when inTran => "COMMIT", 8 when inTran => "ROLLBACK", _ => null };
        if (sql == null) return;
        using (var c = Conn.CreateCommand()) { c.CommandText = sql; c.ExecuteNonQuery(); }
        inTran = req == 5;
    }
    Catalog Cat => server.Catalog;

    // ---- entry points ----
    public void Execute(string sql, Dictionary<string, object> vars, TokenWriter w, bool rpc)
    {
        inProc = rpc;
        current = w;
        try
        {
            var script = (TSqlScript)Catalog.Parse(sql);
            foreach (var batch in script.Batches)
                foreach (var st in batch.Statements) Exec(st, vars, w);
        }
        catch (ReturnSignal) { }
        catch (Exception e) when (e is SqlError or SqliteException or FormatException or InvalidCastException or NotSupportedException)
        {
            Console.Error.WriteLine("[" + DbName + "] " + e.Message + "\n  in: " + sql);
            // Every error goes out as number 50000 and the rest of the request is dropped, whereas
            // SQL Server sends each error's own number (2627 for a duplicate key, for instance)
            // and goes on with the next statement after statement-level errors such as a
            // constraint violation.
            w.Error(50000, e is SqliteException se ? se.SqliteErrorCode == 19 ? "Violation of constraint: " + se.Message : se.Message : e.Message);
            w.Done(0x02, 0, rpc ? (byte)0xFF : (byte)0xFD);
            return;
        }
        if (!rpc) w.Done(0, 0);
    }

    public void ExecuteProcedure(string name, List<(string name, object value)> pars, TokenWriter w)
    {
        inProc = true;
        current = w;
        try
        {
            RunProcedure(name.Split('.').Last().Trim('[', ']'), pars, w);
        }
        catch (Exception e) when (e is SqlError or SqliteException or FormatException or InvalidCastException)
        {
            w.Error(50000, e.Message);
            w.Done(0x02, 0, 0xFF);
        }
    }

    void RunProcedure(string name, List<(string name, object value)> pars, TokenWriter w)
    {
        if (!Cat.Procs.TryGetValue(name, out var p)) throw new SqlError("Could not find stored procedure '" + name + "'.");
        var vars = new Dictionary<string, object>();
        for (int i = 0; i < p.Parameters.Count; i++)
        {
            var pn = Key(p.Parameters[i].VariableName.Value);
            var given = pars.FirstOrDefault(x => Key(x.name) == pn);
            if (given.name == null && i < pars.Count && string.IsNullOrEmpty(pars[i].name)) given = pars[i];
            vars[pn] = given.name != null ? given.value : p.Parameters[i].Value != null ? Eval(p.Parameters[i].Value, vars) : null;
        }
        // The value of RETURN is dropped and no parameter is written back, so a caller gets
        // neither the return status nor OUTPUT values, both of which SQL Server sends.
        try { ExecList(p.StatementList, vars, w); }
        catch (ReturnSignal) { }
    }

    object CallFunction(CreateFunctionStatement f, object[] args)
    {
        var vars = new Dictionary<string, object>();
        for (int i = 0; i < f.Parameters.Count; i++)
            vars[Key(f.Parameters[i].VariableName.Value)] = i < args.Length && args[i] is not DBNull ? args[i] : null;
        try { ExecList(f.StatementList, vars, new TokenWriter()); }
        catch (ReturnSignal r) { return r.Value ?? DBNull.Value; }
        return DBNull.Value;
    }

    public static string Key(string name) => name.TrimStart('@').ToLowerInvariant();

    // ---- statements ----
    void ExecList(StatementList list, Dictionary<string, object> vars, TokenWriter w)
    {
        if (list == null) return;
        foreach (var st in list.Statements) Exec(st, vars, w);
    }

    void Done(TokenWriter w, long rows, ushort curCmd = 0xC3)
    {
        rowCount = rows;
        w.Done(0x11, rows, inProc ? (byte)0xFF : (byte)0xFD, curCmd);
    }

    public void Exec(TSqlStatement st, Dictionary<string, object> vars, TokenWriter w)
    {
        switch (st)
        {
            case SelectStatement s when s.Into != null:
                {
                    var tr = new Translator(Cat, st);
                    string name = tr.TableName(s.Into);
                    var sql = (name.StartsWith("[#") ? "CREATE TEMP TABLE " : "CREATE TABLE ") + name + " AS " + tr.SelectInto(s);
                    Done(w, NonQuery(sql, tr, vars));
                    break;
                }
            case SelectStatement s when s.QueryExpression is QuerySpecification q && q.SelectElements.Count > 0 && q.SelectElements[0] is SelectSetVariable:
                {
                    var tr = new Translator(Cat, st);
                    var (cols, rows) = Query(tr.Emit(s), tr, vars);
                    if (rows.Count > 0)
                        for (int i = 0; i < q.SelectElements.Count; i++)
                            vars[Key(((SelectSetVariable)q.SelectElements[i]).Variable.Name)] = rows[^1][i] is DBNull ? null : rows[^1][i];
                    rowCount = rows.Count;
                    break;
                }
            case SelectStatement s:
                {
                    var tr = new Translator(Cat, st);
                    var (cols, rows) = Query(tr.Emit(s), tr, vars);
                    w.Result(cols, rows);
                    Done(w, rows.Count, 0xC1);
                    break;
                }
            case InsertStatement ins when Cat.InsertTriggers.TryGetValue(Cat.Views.GetValueOrDefault(((NamedTableReference)ins.InsertSpecification.Target).SchemaObject.BaseIdentifier.Value,
                    ((NamedTableReference)ins.InsertSpecification.Target).SchemaObject.BaseIdentifier.Value), out var triggers):
                {
                    // AFTER INSERT triggers of the schema: the new rows are the table 'inserted' while the trigger's statements run.
                    var tr = new Translator(Cat, st);
                    var table = tr.MappedTable(((NamedTableReference)ins.InsertSpecification.Target).SchemaObject);
                    long before = Convert.ToInt64(Scalar("SELECT ifnull(max(rowid), 0) FROM " + table));
                    Done(w, NonQuery(tr.Dml(), tr, vars));
                    NonQuery("DROP TABLE IF EXISTS temp.inserted; CREATE TEMP TABLE inserted AS SELECT * FROM " + table + " WHERE rowid > " + before, null, vars);
                    // Only INSERT triggers ever run: the catalog keeps no UPDATE or DELETE
                    // triggers and there is no deleted table, while SQL Server fires all three
                    // kinds; a trigger's result sets and row counts are also thrown away here.
                    foreach (var t in triggers) ExecList(t.StatementList, new Dictionary<string, object>(), new TokenWriter());
                    break;
                }
            case InsertStatement or UpdateStatement or DeleteStatement:
                {
                    var tr = new Translator(Cat, st);
                    Done(w, NonQuery(tr.Dml(), tr, vars));
                    break;
                }
            case DeclareVariableStatement d:
                foreach (var v in d.Declarations) vars[Key(v.VariableName.Value)] = v.Value != null ? Eval(v.Value, vars) : null;
                break;
            case SetVariableStatement sv:
                {
                    var val = Eval(sv.Expression, vars);
                    var k = Key(sv.Variable.Name);
                    if (sv.AssignmentKind == AssignmentKind.AddEquals) val = Functions.Add(vars.GetValueOrDefault(k), val);
                    else if (sv.AssignmentKind == AssignmentKind.SubtractEquals) val = Functions.Sub(vars.GetValueOrDefault(k), val);
                    vars[k] = val;
                    break;
                }
            case IfStatement i:
                if (EvalBool(i.Predicate, vars)) Exec(i.ThenStatement, vars, w);
                else if (i.ElseStatement != null) Exec(i.ElseStatement, vars, w);
                break;
            case WhileStatement wh:
                for (int n = 0; EvalBool(wh.Predicate, vars); n++)
                {
                    // The loop is stopped with an error after a million passes, a limit SQL Server
                    // doesn't have.
                    if (n > 1000000) throw new SqlError("WHILE loop runs away");
                    try { Exec(wh.Statement, vars, w); }
                    catch (BreakSignal) { break; }
                }
                break;
            case BreakStatement: throw new BreakSignal();
            case BeginEndBlockStatement b: ExecList(b.StatementList, vars, w); break;
            case TryCatchStatement tc:
                try { ExecList(tc.TryStatements, vars, w); }
                catch (Exception e) when (e is SqlError or SqliteException) { ExecList(tc.CatchStatements, vars, w); }
                break;
            case ReturnStatement r: throw new ReturnSignal(r.Expression != null ? Eval(r.Expression, vars) : null);
            case ExecuteStatement e when e.ExecuteSpecification.ExecutableEntity is ExecutableProcedureReference pr:
                {
                    var pars = pr.Parameters.Select(p => (p.Variable?.Name ?? "", Eval(p.ParameterValue, vars))).ToList();
                    RunProcedure(pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value, pars, w);
                    break;
                }
            case CreateTableStatement ct:
                foreach (var sql in new Translator(Cat, st).CreateTable(ct)) NonQuery(sql, null, vars);
                break;
            case CreateViewStatement cv:
                {
                    var tr = new Translator(Cat, st);
                    NonQuery("CREATE VIEW " + tr.TableName(cv.SchemaObjectName) + " AS " + tr.Emit(cv.SelectStatement), tr, vars);
                    break;
                }
            // These statements do nothing at run time: no index is built, and the only functions,
            // procedures and triggers are those read from the schema files at startup, whereas SQL
            // Server creates each object.
            case CreateFunctionStatement or CreateProcedureStatement or CreateIndexStatement or CreateTriggerStatement:
                break;
            case DropTableStatement dt:
                {
                    var tr = new Translator(Cat, st);
                    foreach (var o in dt.Objects) NonQuery("DROP TABLE IF EXISTS " + tr.TableName(o), null, vars);
                    break;
                }
            case TruncateTableStatement tt:
                {
                    var tr = new Translator(Cat, st);
                    NonQuery("DELETE FROM " + tr.MappedTable(tt.TableName), null, vars);
                    break;
                }
            // PRINT sends no message, SET ROWCOUNT limits no rows and USE switches no database,
            // all of which SQL Server does.
            case PredicateSetStatement or SetCommandStatement or SetOnOffStatement or BeginTransactionStatement or CommitTransactionStatement
                or RollbackTransactionStatement or PrintStatement or SetRowCountStatement or UseStatement or SaveTransactionStatement:
                break;
            default:
                {
                    var tr = new Translator(Cat, st);
                    Done(w, NonQuery(tr.Emit(st), tr, vars));
                    break;
                }
        }
    }

    sealed class BreakSignal : Exception { }

    // ---- running SQLite statements ----
    SqliteCommand Command(string sql, Translator tr, Dictionary<string, object> vars)
    {
        var c = Conn.CreateCommand();
        c.CommandText = sql;
        if (tr != null)
            foreach (var v in tr.Variables)
            {
                object val;
                if (v == "__rowcount") val = rowCount;
                else if (!vars.TryGetValue(v, out val) && !Globals.TryGetValue(v, out val)) throw new SqlError("Must declare the scalar variable \"@" + v + "\".");
                c.Parameters.AddWithValue("@" + v, val switch { null => DBNull.Value, bool b => b ? 1L : 0L, _ => val });
            }
        return c;
    }

    object Scalar(string sql)
    {
        using var c = Conn.CreateCommand();
        c.CommandText = sql;
        return c.ExecuteScalar();
    }

    long NonQuery(string sql, Translator tr, Dictionary<string, object> vars)
    {
        using var c = Command(sql, tr, vars);
        return c.ExecuteNonQuery();
    }

    (List<Column>, List<object[]>) Query(string sql, Translator tr, Dictionary<string, object> vars)
    {
        using var c = Command(sql, tr, vars);
        using var r = c.ExecuteReader();
        var rows = new List<object[]>();
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            r.GetValues(row);
            rows.Add(row);
        }
        var cols = new List<Column>();
        for (int i = 0; i < r.FieldCount; i++)
        {
            string decl = null;
            try { decl = r.GetDataTypeName(i); } catch (Exception) { }
            Column col = decl is "INTEGER" or "REAL" or "TEXT" or "BLOB" ? null : TypeCodec.FromDeclared(decl);
            int ci = i;
            col ??= TypeCodec.FromValues(rows.Select(x => x[ci]));
            col.Name = r.GetName(i);
            if (col.Kind == ColKind.Decimal && decl is "decimal" or "numeric") col.Scale = Cat.Scales.GetValueOrDefault(col.Name, 4);
            if (col.Kind == ColKind.NVarChar) col.Max = col.Max || rows.Any(x => x[ci] is string s && s.Length > 4000);
            if (col.Kind == ColKind.VarBinary) col.Max = col.Max || rows.Any(x => x[ci] is byte[] b && b.Length > 8000);
            cols.Add(col);
        }
        return (cols, rows);
    }

    public object Eval(ScalarExpression e, Dictionary<string, object> vars)
    {
        var tr = new Translator(Cat, e);
        using var c = Command("SELECT " + tr.Emit(e), tr, vars);
        var v = c.ExecuteScalar();
        return v is DBNull ? null : v;
    }

    bool EvalBool(BooleanExpression e, Dictionary<string, object> vars)
    {
        var tr = new Translator(Cat, e);
        using var c = Command("SELECT CASE WHEN " + tr.Emit(e) + " THEN 1 ELSE 0 END", tr, vars);
        return Convert.ToInt64(c.ExecuteScalar()) == 1;
    }
}
