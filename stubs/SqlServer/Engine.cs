// Stand-in for Microsoft SQL Server: the T-SQL engine. Batches are parsed with ScriptDom, control flow (DECLARE, SET,
// IF, WHILE, EXEC of procedures, scalar functions) is interpreted here, and queries run on SQLite, one connection per session.
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>
/// Interprets T-SQL on SQLite. Engine holds what sessions share: procedure and function
/// definitions, which are also saved in the "#modulos" table and replayed when an Engine is built;
/// a per-table column cache; and a static parse cache that is emptied past 2000 entries. Each
/// Session owns one connection, runs statements through Exec, keeps variables in a Frame (each EXEC
/// gets a new one), and exposes scalar functions to SQLite as udf_ functions. Unlike SQL Server,
/// CREATE TABLE on an existing table is skipped without error, nested BEGIN TRANSACTION does
/// nothing, one COMMIT ends the transaction, and other SET statements are ignored.
/// </summary>
class Engine
{
    public readonly string Path;
    public readonly Dictionary<string, CreateProcedureStatement> Procs = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, CreateFunctionStatement> Funcs = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, List<(string Name, T Type)>> tables = new(StringComparer.OrdinalIgnoreCase);
    static readonly Dictionary<string, TSqlScript> parsed = new();

    public Engine(string path)
    {
        Path = path;
        var kept = new List<string>();
        using (var c = Open())
        {
            using var cmd = c.CreateCommand();
            cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS \"#modulos\" (nombre TEXT PRIMARY KEY, texto TEXT NOT NULL)"; cmd.ExecuteNonQuery();
            // Procedures and functions are kept in the data file, as SQL Server keeps them in the database.
            cmd.CommandText = "SELECT texto FROM \"#modulos\""; using var r = cmd.ExecuteReader();
            while (r.Read()) kept.Add(r.GetString(0));
        }
        foreach (var t in kept) RunScript(t);
    }

    public SqliteConnection Open()
    {
        var c = new SqliteConnection($"Data Source={Path};Pooling=False;Default Timeout=30");
        c.Open(); Conv.Register(c);
        using var cmd = c.CreateCommand(); cmd.CommandText = "PRAGMA busy_timeout=30000"; cmd.ExecuteNonQuery();
        return c;
    }

    // Declared columns of a table, with their SQL Server types (kept as the SQLite declared types).
    public List<(string Name, T Type)> Table(string name, SqliteConnection c)
    {
        lock (tables)
        {
            if (tables.TryGetValue(name, out var l)) return l;
            using var cmd = c.CreateCommand(); cmd.CommandText = "SELECT name, type FROM pragma_table_info(@t)"; cmd.Parameters.AddWithValue("@t", name);
            using var r = cmd.ExecuteReader(); l = new();
            while (r.Read()) l.Add((r.GetString(0), T.Parse(r.GetString(1))));
            if (l.Count == 0) return null;
            return tables[name] = l;
        }
    }
    public void Forget(string name) { lock (tables) tables.Remove(name); }

    public static TSqlScript Parse(string sql)
    {
        lock (parsed) if (parsed.TryGetValue(sql, out var s)) return s;
        var script = (TSqlScript)new TSql160Parser(true).Parse(new StringReader(sql), out var errs);
        if (errs.Count > 0) throw new SqlError(errs[0].Message, 102);
        lock (parsed) { if (parsed.Count > 2000) parsed.Clear(); parsed[sql] = script; }
        return script;
    }

    // "@p1 int,@p2 nvarchar(4000)" -> types by upper-case name without '@'.
    public static Dictionary<string, T> ParseParamDecl(string decl)
    {
        var d = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
        if (decl != null)
            foreach (Match m in Regex.Matches(decl, @"@(\w+)\s+(\w+(?:\s*\([^)]*\))?)"))
                d[m.Groups[1].Value.ToUpperInvariant()] = T.Parse(m.Groups[2].Value);
        return d;
    }

    public static string Text(TSqlFragment f)
    {
        var sb = new StringBuilder();
        for (int i = f.FirstTokenIndex; i <= f.LastTokenIndex; i++) sb.Append(f.ScriptTokenStream[i].Text);
        return sb.ToString();
    }

    // Runs a start-up script statement by statement; errors are reported and the rest goes on.
    public void RunScript(string sql)
    {
        var s = new Session(this);
        try
        {
            foreach (var b in Parse(sql).Batches)
            {
                var f = new Frame();
                foreach (var st in b.Statements)
                    try { s.Exec(st, f); }
                    catch (Exception ex) { Console.Error.WriteLine($"script (line {st.StartLine}): {Session.Clean(ex)}"); }
            }
        }
        finally { s.Close(); }
    }
}

class Frame { public Dictionary<string, Var> Vars = new(StringComparer.OrdinalIgnoreCase); public TokenWriter W; public object Ret; public T RetType; public bool Done; }

class Session
{
    public readonly Engine E;
    public readonly SqliteConnection Db;
    bool inTx;
    readonly HashSet<string> udfs = new(StringComparer.OrdinalIgnoreCase);
    public Session(Engine e) { E = e; Db = e.Open(); }

    public static string Clean(Exception ex)
    {
        var m = ex.Message;
        var mm = Regex.Match(m, @"^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline);
        if (mm.Success) m = mm.Groups[1].Value;
        if (m.StartsWith("UNIQUE constraint failed")) m = "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" + m[25..] + ").";
        return m;
    }

    public void RunBatch(string sql, Dictionary<string, Var> vars, TokenWriter w)
    {
        bool err = false;
        try
        {
            var f = new Frame { W = w }; if (vars != null) f.Vars = vars;
            foreach (var b in Engine.Parse(sql).Batches)
                foreach (var st in b.Statements) { Exec(st, f); if (f.Done) break; }
        }
        catch (SqlError e) { w.Error(e.Number, e.Message); err = true; Console.Error.WriteLine("[sqlserver] " + e.Message); }
        catch (Exception e) { w.Error(e is SqliteException ? 50000 : 50001, Clean(e)); err = true; Console.Error.WriteLine("[sqlserver] " + (e is SqliteException ? Clean(e) : e.ToString())); }
        if (err) Console.Error.WriteLine($"[sqlserver] error in batch: {Regex.Replace(sql, @"\s+", " ")}");
        w.Final(err);
    }

    void Sql(string sql) { using var c = Db.CreateCommand(); c.CommandText = sql; c.ExecuteNonQuery(); }
    void Keep(string name, TSqlFragment def)
    {
        using var c = Db.CreateCommand(); c.CommandText = "INSERT OR REPLACE INTO \"#modulos\" (nombre, texto) VALUES (@n, @t)";
        c.Parameters.AddWithValue("@n", name); c.Parameters.AddWithValue("@t", Engine.Text(def)); c.ExecuteNonQuery();
    }
    public void Begin() { if (!inTx) { Sql("BEGIN IMMEDIATE"); inTx = true; } }
    public void Commit() { if (inTx) { inTx = false; Sql("COMMIT"); } }
    public void Rollback() { if (inTx) { inTx = false; try { Sql("ROLLBACK"); } catch (SqliteException) { } } }
    public void Reset() => Rollback();
    public void Close() { try { Rollback(); } catch { } Db.Dispose(); }

    public void EnsureUdf(string name)
    {
        if (!udfs.Add(name)) return;
        var fn = E.Funcs[name];
        Db.CreateFunction<object>("udf_" + name, (object[] a) => CallUdf(fn, a));
    }

    object CallUdf(CreateFunctionStatement fn, object[] args)
    {
        var f = new Frame();
        for (int i = 0; i < fn.Parameters.Count; i++)
        {
            var t = T.Parse(Engine.Text(fn.Parameters[i].DataType));
            f.Vars[VarName(fn.Parameters[i].VariableName.Value)] = new Var { Type = t, Value = Conv.To(i < args.Length ? args[i] : null, null, t) };
        }
        foreach (var st in fn.StatementList.Statements) { Exec(st, f); if (f.Done) break; }
        var rt = T.Parse(Engine.Text(((ScalarFunctionReturnType)fn.ReturnType).DataType));
        return Conv.To(f.Ret, f.RetType, rt);
    }

    public static string VarName(string n) => n.TrimStart('@').ToUpperInvariant();

    SqliteCommand Cmd(string sql, Frame f)
    {
        var c = Db.CreateCommand(); c.CommandText = sql;
        foreach (var kv in f.Vars)
            if (sql.Contains("@" + kv.Key)) c.Parameters.AddWithValue("@" + kv.Key, kv.Value.Value ?? DBNull.Value);
        return c;
    }

    object Eval(ScalarExpression e, Frame f, out T t)
    {
        if (e is VariableReference v) { var x = GetVar(f, v.Name); t = x.Type; return x.Value; }
        using var c = Cmd("SELECT " + new Tr(this, f).Expr(e, null, out t), f);
        var r = c.ExecuteScalar(); return r is DBNull ? null : r;
    }

    bool Cond(BooleanExpression b, Frame f)
    {
        using var c = Cmd("SELECT CASE WHEN " + new Tr(this, f).Bool(b, null) + " THEN 1 ELSE 0 END", f);
        return Convert.ToInt64(c.ExecuteScalar()) == 1;
    }

    public static Var GetVar(Frame f, string name) =>
        f.Vars.TryGetValue(VarName(name), out var v) ? v : throw new SqlError($"Must declare the scalar variable \"{name}\".", 137);

    void Assign(Frame f, string name, object v, T from) { var x = GetVar(f, name); x.Value = Conv.To(v, from, x.Type); }

    public void Exec(TSqlStatement st, Frame f)
    {
        switch (st)
        {
            case SelectStatement s: Select(s, f); break;
            case InsertStatement i: Dml(new Tr(this, f).Insert(i.InsertSpecification), f, 0xC3); break;
            case UpdateStatement u: Dml(new Tr(this, f).Update(u.UpdateSpecification), f, 0xC5); break;
            case DeleteStatement d: Dml(new Tr(this, f).Delete(d.DeleteSpecification), f, 0xC4); break;
            case DeclareVariableStatement d:
                foreach (var v in d.Declarations)
                {
                    f.Vars[VarName(v.VariableName.Value)] = new Var { Type = T.Parse(Engine.Text(v.DataType)) };
                    if (v.Value != null) Assign(f, v.VariableName.Value, Eval(v.Value, f, out var t), t);
                }
                break;
            case SetVariableStatement s:
                {
                    var val = Eval(s.Expression, f, out var t);
                    if (s.AssignmentKind != AssignmentKind.Equals)
                    {
                        var cur = GetVar(f, s.Variable.Name);
                        if (cur.Value == null || val == null) val = null;
                        else if (cur.Type.K == 's') val = (string)cur.Value + Conv.Str(val, t.Code);
                        else
                        {
                            double a = Convert.ToDouble(Conv.Num(cur.Value)), b = Convert.ToDouble(Conv.Num(val));
                            val = s.AssignmentKind switch { AssignmentKind.AddEquals => a + b, AssignmentKind.SubtractEquals => a - b, AssignmentKind.MultiplyEquals => a * b, _ => a / b };
                            t = T.Float;
                        }
                    }
                    Assign(f, s.Variable.Name, val, t); break;
                }
            case IfStatement i:
                if (Cond(i.Predicate, f)) Exec(i.ThenStatement, f); else if (i.ElseStatement != null) Exec(i.ElseStatement, f);
                break;
            case WhileStatement w:
                for (int n = 0; !f.Done && Cond(w.Predicate, f); n++)
                {
                    if (n > 1000000) throw new SqlError("WHILE loop did not end.");
                    Exec(w.Statement, f);
                }
                break;
            case BeginEndBlockStatement b:
                foreach (var x in b.StatementList.Statements) { Exec(x, f); if (f.Done) break; }
                break;
            case ExecuteStatement e: Call(e, f); break;
            case ReturnStatement r:
                if (r.Expression != null) { f.Ret = Eval(r.Expression, f, out var rt); f.RetType = rt; }
                f.Done = true; break;
            case CreateTableStatement c: CreateTable(c, f); break;
            case CreateProcedureStatement p: E.Procs[p.ProcedureReference.Name.BaseIdentifier.Value] = p; Keep(p.ProcedureReference.Name.BaseIdentifier.Value, p); break;
            case CreateFunctionStatement fn: E.Funcs[fn.Name.BaseIdentifier.Value] = fn; Keep(fn.Name.BaseIdentifier.Value, fn); break;
            case BeginTransactionStatement: Begin(); break;
            case CommitTransactionStatement: Commit(); break;
            case RollbackTransactionStatement: Rollback(); break;
            case TruncateTableStatement t: Sql("DELETE FROM \"" + t.TableName.BaseIdentifier.Value + "\""); break;
            case RaiseErrorStatement re: throw new SqlError(Conv.Str(Eval(re.FirstParameter, f, out var mt), mt.Code), 50000);
            case ThrowStatement th: throw new SqlError(th.Message == null ? "THROW" : Conv.Str(Eval(th.Message, f, out var tt), tt.Code), 50000);
            case PrintStatement: case UseStatement: break;
            default:
                if (st.GetType().Name.Contains("Set")) break; // SET NOCOUNT / DATEFORMAT / LANGUAGE ...: dmy is always used
                throw new SqlError("Statement not supported by this stand-in: " + st.GetType().Name);
        }
    }

    void Dml(string sql, Frame f, int curCmd)
    {
        using var c = Cmd(sql, f);
        int n = c.ExecuteNonQuery();
        f.W?.StmtDone(curCmd, n);
    }

    void Select(SelectStatement s, Frame f)
    {
        var tr = new Tr(this, f);
        var q = tr.Query(s.QueryExpression, null);
        using var c = Cmd(q.Sql, f);
        using var r = c.ExecuteReader();
        if (q.Vars != null)
        {
            var row = new object[q.Types.Count];
            bool any = false;
            while (r.Read()) { any = true; r.GetValues(row); }
            if (any) for (int i = 0; i < row.Length; i++) Assign(f, q.Vars[i], row[i] is DBNull ? null : row[i], q.Types[i]);
            return;
        }
        var rs = new ResultSet { Names = q.Names, Types = q.Types };
        while (r.Read())
        {
            var raw = new object[r.FieldCount]; r.GetValues(raw);
            rs.Rows.Add(raw);
        }
        if (f.W == null) return;
        for (int i = 0; i < rs.Types.Count; i++)
            if (rs.Types[i].K == 'n')
            {
                var v = rs.Rows.Select(x => x[i]).FirstOrDefault(x => x is not DBNull);
                rs.Types[i] = v is long ? T.BigInt : v is double ? T.Float : v is string ? T.Str(-1) : v is byte[] ? T.Bin : T.Int;
                if (v is long && rs.Rows.All(x => x[i] is DBNull || (long)x[i] is >= int.MinValue and <= int.MaxValue)) rs.Types[i] = T.Int;
            }
        foreach (var row in rs.Rows)
            for (int i = 0; i < row.Length; i++)
                try { row[i] = Conv.Out(row[i], rs.Types[i]); }
                catch (SqlError) { Console.Error.WriteLine($"column {rs.Names[i]}: cannot convert '{row[i]}' to {rs.Types[i].K}"); row[i] = null; }
        f.W.Result(rs); f.W.StmtDone(0xC1, rs.Rows.Count);
    }

    void Call(ExecuteStatement e, Frame f)
    {
        if (e.ExecuteSpecification.ExecutableEntity is not ExecutableProcedureReference pr) throw new SqlError("Only EXEC of a procedure is supported.");
        var name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
        if (!E.Procs.TryGetValue(name, out var p)) throw new SqlError($"Could not find stored procedure '{name}'.", 2812);
        var nf = new Frame { W = f.W };
        foreach (var par in p.Parameters)
        {
            var v = new Var { Type = T.Parse(Engine.Text(par.DataType)) };
            nf.Vars[VarName(par.VariableName.Value)] = v;
            if (par.Value != null) v.Value = Conv.To(Eval(par.Value, nf, out var dt), dt, v.Type);
        }
        for (int i = 0; i < pr.Parameters.Count; i++)
        {
            var a = pr.Parameters[i];
            var target = a.Variable?.Name ?? (i < p.Parameters.Count ? p.Parameters[i].VariableName.Value : throw new SqlError($"Procedure {name} has too many arguments specified.", 8144));
            Assign(nf, target, Eval(a.ParameterValue, f, out var t), t);
        }
        foreach (var st in p.StatementList.Statements) { Exec(st, nf); if (nf.Done) break; }
    }

    void CreateTable(CreateTableStatement c, Frame f)
    {
        var name = c.SchemaObjectName.BaseIdentifier.Value;
        if (E.Table(name, Db) != null) return;
        var cols = new List<string>();
        foreach (var cd in c.Definition.ColumnDefinitions)
        {
            var tt = Regex.Replace(Engine.Text(cd.DataType), @"\(\s*max\s*\)", "(-1)", RegexOptions.IgnoreCase).Replace("[", "").Replace("]", "");
            var sb = new StringBuilder($"\"{cd.ColumnIdentifier.Value}\" {tt}");
            foreach (var k in cd.Constraints)
            {
                if (k is NullableConstraintDefinition n && !n.Nullable) sb.Append(" NOT NULL");
                if (k is UniqueConstraintDefinition u) sb.Append(u.IsPrimaryKey ? " PRIMARY KEY" : " UNIQUE");
            }
            if (cd.DefaultConstraint != null) sb.Append(" DEFAULT (" + new Tr(this, f).Expr(cd.DefaultConstraint.Expression, null, out _) + ")");
            if (T.Parse(tt).K == 's') sb.Append(" COLLATE CI");
            cols.Add(sb.ToString());
        }
        foreach (var k in c.Definition.TableConstraints)
            if (k is UniqueConstraintDefinition u)
                cols.Add((u.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", u.Columns.Select(x => "\"" + x.Column.MultiPartIdentifier.Identifiers.Last().Value + "\"")) + ")");
        Sql($"CREATE TABLE \"{name}\" ({string.Join(", ", cols)})");
        E.Forget(name);
    }
}
