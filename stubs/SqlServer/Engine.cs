// Stand-in for Microsoft SQL Server (TDS over SQLite) used to run the program here; not a real SQL Server.
// One session: runs T-SQL batches, procedures and functions on a SQLite connection.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

class SqlError : Exception { public int Number; public SqlError(int n, string m) : base(m) { Number = n; } }
record TableRef(string Name);
record TableValue(string Type, List<object[]> Rows);
class ReturnSignal : Exception { public object Value; }
class BreakSignal : Exception { }
class ContinueSignal : Exception { }

class Scope
{
    public readonly Dictionary<string, object> Vars = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, string> Types = new(StringComparer.OrdinalIgnoreCase);
    public readonly Dictionary<string, string> Tables = new(StringComparer.OrdinalIgnoreCase); // table variable -> temp table
    public readonly List<string> Owned = new();
    public void Set(string name, object v) =>
        Vars[name] = Types.TryGetValue(name, out var t) && v != null && !(v is DBNull) ? Functions.ConvertTo(t, Values.ToDb(v), 0) : Values.ToDb(v);
}

class Engine : IDisposable
{
    public static string ConnectionString;
    static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") == "1";
    readonly SqliteConnection db;
    readonly string database;
    int tranCount, tableVars; bool noCount, fmtOnly, browse;
    long rowCount, fetchStatus = -1;
    string bulkTable;
    readonly Dictionary<string, (SelectStatement q, Translator tr, Scope sc, List<object[]> rows, int pos)> cursors = new(StringComparer.OrdinalIgnoreCase);
    ISink sink;

    const string Views = @"
CREATE TABLE IF NOT EXISTS __procs (name TEXT COLLATE NOCASE PRIMARY KEY, type TEXT, body TEXT, created TEXT);
CREATE TEMP VIEW IF NOT EXISTS sysobjects AS
  SELECT name COLLATE CI AS name, rowid AS id, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS xtype, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type, 1 AS uid, 0 AS parent_obj, datetime('now') AS crdate
    FROM main.sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND name <> '__procs'
  UNION ALL SELECT name, 1000000 + rowid, 'U', 'U', 1, 0, datetime('now') FROM temp.sqlite_master WHERE type = 'table'
  UNION ALL SELECT name, 2000000 + rowid, type, type, 1, 0, created FROM __procs WHERE type <> 'TT';
CREATE TEMP VIEW IF NOT EXISTS sys_objects AS SELECT name, id AS object_id, xtype AS type, CASE xtype WHEN 'U' THEN 'USER_TABLE' WHEN 'V' THEN 'VIEW' WHEN 'P' THEN 'SQL_STORED_PROCEDURE' ELSE 'SQL_SCALAR_FUNCTION' END AS type_desc, 1 AS schema_id, crdate AS create_date, crdate AS modify_date FROM sysobjects;
CREATE TEMP VIEW IF NOT EXISTS sys_tables AS SELECT * FROM sys_objects WHERE type = 'U';
CREATE TEMP VIEW IF NOT EXISTS sys_procedures AS SELECT * FROM sys_objects WHERE type = 'P';
CREATE TEMP VIEW IF NOT EXISTS sys_columns AS SELECT m.rowid AS object_id, p.name COLLATE CI AS name, p.cid + 1 AS column_id, p.type AS type_name, 1 - p.""notnull"" AS is_nullable
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table';
CREATE TEMP VIEW IF NOT EXISTS sys_indexes AS SELECT substr(i.name, length(i.tbl_name) + 2) COLLATE CI AS name, t.rowid AS object_id, 2 AS type
  FROM main.sqlite_master i JOIN main.sqlite_master t ON t.name = i.tbl_name AND t.type = 'table' WHERE i.type = 'index' AND i.sql IS NOT NULL;
CREATE TEMP VIEW IF NOT EXISTS sysindexes AS SELECT name, object_id AS id, 2 AS indid FROM sys_indexes;
CREATE TEMP VIEW IF NOT EXISTS sys_types AS SELECT name COLLATE CI AS name, 3000000 + rowid AS user_type_id, 1 AS schema_id, 1 AS is_user_defined, 1 AS is_table_type FROM __procs WHERE type = 'TT';
CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_TABLES AS SELECT 'dbo' AS TABLE_SCHEMA, name COLLATE CI AS TABLE_NAME, CASE xtype WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM sysobjects WHERE xtype IN ('U','V');
CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_ROUTINES AS SELECT 'dbo' AS ROUTINE_SCHEMA, name COLLATE CI AS ROUTINE_NAME, CASE type WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END AS ROUTINE_TYPE, body AS ROUTINE_DEFINITION FROM __procs;
CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_COLUMNS AS SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE CI AS TABLE_NAME, p.name COLLATE CI AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION,
  lower(trim(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END)) AS DATA_TYPE,
  CASE WHEN p.type LIKE '%char%(%' THEN CASE WHEN p.type LIKE '%2147483647%' THEN -1 ELSE CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END END AS CHARACTER_MAXIMUM_LENGTH,
  CASE p.""notnull"" WHEN 1 THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, p.dflt_value AS COLUMN_DEFAULT
  FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table';";

    public Engine(string database)
    {
        this.database = database;
        db = new SqliteConnection(ConnectionString);
        db.Open();
        Functions.Register(db);
        using (var c = db.CreateCommand()) { c.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=60000;" + Views; c.ExecuteNonQuery(); }
        RegisterFunctions();
    }

    public void Dispose() { try { if (tranCount > 0) Run("ROLLBACK", null); } catch { } db.Dispose(); }

    void RegisterFunctions()
    {
        foreach (var r in Rows("SELECT name FROM __procs WHERE type = 'FN'", null))
        {
            string name = ((string)r[0]).ToLowerInvariant();
            db.CreateFunction(name, (object[] a) => CallFunction(name, a));
        }
    }

    // ---------- entry points
    public void ExecuteBatch(string sql, List<Param> ps, ISink s)
    {
        sink = s;
        if (Trace) Console.Error.WriteLine("BATCH> " + sql);
        var sc = new Scope();
        if (ps != null) foreach (var p in ps) sc.Vars[p.Name] = Values.ToDb(p.Value);
        // Every GO part runs with the same scope sc, so variables set before a GO line are still
        // set after it; SQL Server rejects GO itself, and tools that split on it send each part as
        // a separate batch with no variables carried over.
        foreach (var part in Regex.Split(sql ?? "", @"^\s*GO\s*(?:--.*)?$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            if (string.IsNullOrWhiteSpace(part)) continue;
            try { ExecScript(part, sc); }
            catch (ReturnSignal) { }
            catch (Exception e) { Fail(e); EndScope(sc); return; }
        }
        EndScope(sc);
        if (ps != null) foreach (var p in ps) if (p.Output) p.Value = sc.Vars.GetValueOrDefault(p.Name);
    }

    public int ExecuteRpc(string proc, List<Param> ps, ISink s)
    {
        sink = s;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            bool nc = noCount;
            ExecuteBatch(Values.ToText(ps[0].Value), ps.Skip(ps.Count > 1 ? 2 : 1).ToList(), s);
            noCount = nc;
            return 0;
        }
        try { return CallProcedure(Name(proc), ps.Select(p => (p.Name, (object)Values.ToDb(p.Value), p.Output)).ToList(), out var outs, ps); }
        catch (Exception e) { Fail(e); return -6; }
    }

    void Fail(Exception e)
    {
        if (e is SqliteException se)
        {
            var m = Regex.Match(se.Message, @"no such (?:table|view): (?:\w+\.)?([^']+)");
            if (m.Success) { sink.Error(208, $"Invalid object name '{m.Groups[1].Value}'."); return; }
            m = Regex.Match(se.Message, @"no such column: ([^']+)");
            if (m.Success) { sink.Error(207, $"Invalid column name '{m.Groups[1].Value}'."); return; }
            // SQLite's code 19 stands for every constraint, so NOT NULL, CHECK and foreign-key
            // failures all come out as 2627 here; SQL Server keeps 2627 and 2601 for duplicate
            // keys and reports 515 for NULL in a NOT NULL column and 547 for CHECK and foreign
            // keys.
            sink.Error(se.SqliteErrorCode == 19 ? 2627 : 50000, se.Message.Replace("SQLite Error ", ""));
        }
        else if (e is SqlError q) sink.Error(q.Number, q.Message);
        else sink.Error(50000, e.Message);
    }

    // sp_reset_connection (a pooled connection handed out again): session options and #tables go.
    public void Reset()
    {
        Rollback(); noCount = fmtOnly = browse = false; cursors.Clear();
        foreach (var r in Rows("SELECT name FROM temp.sqlite_master WHERE type = 'table'", null)) Run($"DROP TABLE temp.{Translator.Quote((string)r[0])}", null);
    }

    public void Begin() { if (tranCount++ == 0) Run("BEGIN", null); }
    public void Commit() { if (tranCount > 0 && --tranCount == 0) Run("COMMIT", null); }
    public void Rollback() { if (tranCount > 0) { tranCount = 0; Run("ROLLBACK", null); } }

    public void BulkInsert(List<string> cols, List<object[]> rows, ISink s)
    {
        sink = s;
        try
        {
            bool own = tranCount == 0; if (own) Begin();
            try
            {
                using var c = db.CreateCommand();
                c.CommandText = $"INSERT INTO {Translator.Quote(bulkTable)} ({string.Join(", ", cols.Select(Translator.Quote))}) VALUES ({string.Join(", ", cols.Select((_, i) => "@p" + i))})";
                for (int i = 0; i < cols.Count; i++) c.Parameters.Add(new SqliteParameter("@p" + i, null));
                foreach (var r in rows) { for (int i = 0; i < cols.Count; i++) c.Parameters[i].Value = Values.ToDb(r[i]); c.ExecuteNonQuery(); }
                if (own) Commit();
            }
            catch { if (own) Rollback(); throw; }
            s.Done(rows.Count, true, false);
        }
        catch (Exception e) { Fail(e); }
    }

    // ---------- statements
    void ExecScript(string sql, Scope sc)
    {
        if (string.IsNullOrWhiteSpace(sql)) return; // EXEC (NULL) / sp_executesql NULL run nothing
        var parser = new TSql160Parser(true);
        var frag = parser.Parse(new StringReader(sql), out var errors);
        if (errors.Count > 0) throw new SqlError(102, $"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}");
        var tr = new Translator(frag) { Database = database, TableColumns = TableColumns };
        foreach (var b in ((TSqlScript)frag).Batches) ExecList(b.Statements, sc, tr);
    }

    void ExecList(IEnumerable<TSqlStatement> list, Scope sc, Translator tr) { tr.TableVars = sc.Tables; foreach (var s in list) Exec(s, sc, tr); }

    // A table variable is a TEMP table of this connection, dropped when its scope ends.
    void NewTableVar(Scope sc, string var, string type, Func<string, string> create)
    {
        string name = $"__tv{++tableVars}_{type}";
        // The table is part of the SQLite transaction, so a ROLLBACK undoes rows written to a
        // table variable, and drops the table when it was declared inside that transaction; SQL
        // Server leaves table variables untouched by a rollback.
        Run(create(name), null);
        sc.Tables[var] = name; sc.Owned.Add(name);
    }

    void NewTableVar(Scope sc, string var, string type)
    {
        var body = Scalar("SELECT body FROM __procs WHERE name = @v_n AND type = 'TT'", Vars(("@v_n", type))) as string;
        if (body == null) throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {type}.");
        var frag = new TSql160Parser(true).Parse(new StringReader(body), out _);
        var ct = (CreateTypeTableStatement)((TSqlScript)frag).Batches[0].Statements[0];
        NewTableVar(sc, var, type, n => new Translator(frag).CreateTable(n, ct.Definition, true));
    }

    bool IsTableType(DataTypeReference t) => t is UserDataTypeReference u &&
        Scalar("SELECT count(*) FROM __procs WHERE name = @v_n AND type = 'TT'", Vars(("@v_n", u.Name.BaseIdentifier.Value))) is long n && n > 0;

    void EndScope(Scope sc)
    {
        foreach (var t in sc.Owned) try { Run($"DROP TABLE IF EXISTS temp.{Translator.Quote(t)}", null); } catch (SqliteException) { }
        sc.Owned.Clear();
    }

    void Done(long n, bool select = false) { rowCount = n; sink.Done(n, !noCount, select); }

    void Exec(TSqlStatement s, Scope sc, Translator tr)
    {
        tr.MarkDates(s);
        switch (s)
        {
            case SelectStatement sel: Select(sel, sc, tr); break;
            case InsertBulkStatement ib: bulkTable = ib.To.BaseIdentifier.Value; break;
            case BulkInsertStatement bi: // from a text file on this machine: FIELDTERMINATOR, ROWTERMINATOR ('\n' is CR LF or LF), FIRSTROW
                {
                    string Opt(BulkInsertOptionKind k, string d) => bi.Options.OfType<LiteralBulkInsertOption>().FirstOrDefault(o => o.OptionKind == k)?.Value is Literal l ? l.Value : d;
                    string ft = Opt(BulkInsertOptionKind.FieldTerminator, "\t").Replace("\\t", "\t"), rt = Opt(BulkInsertOptionKind.RowTerminator, "\\n");
                    var text = File.ReadAllText(Values.ToText(bi.From.ValueExpression is Literal fl ? fl.Value : bi.From.Identifier.Value));
                    var lines = (rt == "\\n" ? Regex.Split(text, "\r?\n") : text.Split(rt)).Skip(int.Parse(Opt(BulkInsertOptionKind.FirstRow, "1")) - 1).Where(l => l.Length > 0).ToList();
                    var tcols = Rows($"SELECT name, type FROM pragma_table_info({Translator.Lit(bi.To.BaseIdentifier.Value)})", null);
                    object Val(string v, int i) => i >= tcols.Count || v == "" ? null : Regex.IsMatch((string)tcols[i][1], "date|time", RegexOptions.IgnoreCase) ? Values.Text(Values.ToDate(v).Value) : v;
                    bulkTable = bi.To.BaseIdentifier.Value;
                    BulkInsert(tcols.Select(r => (string)r[0]).ToList(), lines.Select(l => l.Split(ft).Concat(Enumerable.Repeat("", tcols.Count)).Take(tcols.Count).Select(Val).ToArray()).ToList(), sink);
                    break;
                }
            case InsertStatement or UpdateStatement or DeleteStatement or MergeStatement: Done(Run(tr.Render(s), sc)); break;
            case DeclareVariableStatement d:
                foreach (var v in d.Declarations)
                {
                    if (IsTableType(v.DataType)) { NewTableVar(sc, v.VariableName.Value, ((UserDataTypeReference)v.DataType).Name.BaseIdentifier.Value); continue; }
                    sc.Types[v.VariableName.Value] = tr.Raw(v.DataType);
                    sc.Vars[v.VariableName.Value] = null;
                    if (v.Value != null) sc.Set(v.VariableName.Value, Eval(v.Value, sc, tr));
                }
                break;
            case DeclareTableVariableStatement dtv:
                NewTableVar(sc, dtv.Body.VariableName.Value, "table", n => tr.CreateTable(n, dtv.Body.Definition, true)); break;
            case CreateTypeTableStatement ctt:
                if (IsTableType(new UserDataTypeReference { Name = ctt.Name }))
                    throw new SqlError(219, $"The type '{ctt.Name.BaseIdentifier.Value}' already exists, or you do not have permission to create it.");
                Run("INSERT INTO __procs (name, type, body, created) VALUES (@v_n, 'TT', @v_b, datetime('now'))", Vars(("@v_n", ctt.Name.BaseIdentifier.Value), ("@v_b", tr.Raw(ctt))));
                break;
            case DropTypeStatement dty:
                if (Run("DELETE FROM __procs WHERE name = @v_n AND type = 'TT'", Vars(("@v_n", dty.Name.BaseIdentifier.Value))) == 0 && !dty.IsIfExists)
                    throw new SqlError(218, $"Cannot find the type '{dty.Name.BaseIdentifier.Value}', because it does not exist or you do not have permission.");
                break;
            case SetVariableStatement sv:
                var val = Eval(sv.Expression, sc, tr);
                if (sv.AssignmentKind == AssignmentKind.AddEquals) val = Functions.Add(sc.Vars.GetValueOrDefault(sv.Variable.Name), val);
                sc.Set(sv.Variable.Name, val); break;
            case IfStatement i:
                if (Pred(i.Predicate, sc, tr)) Exec(i.ThenStatement, sc, tr); else if (i.ElseStatement != null) Exec(i.ElseStatement, sc, tr);
                break;
            case WhileStatement w:
                while (Pred(w.Predicate, sc, tr))
                {
                    try { Exec(w.Statement, sc, tr); } catch (BreakSignal) { break; } catch (ContinueSignal) { }
                }
                break;
            case BeginEndBlockStatement be: ExecList(be.StatementList.Statements, sc, tr); break;
            case ReturnStatement r: throw new ReturnSignal { Value = r.Expression == null ? null : Eval(r.Expression, sc, tr) };
            case BreakStatement: throw new BreakSignal();
            case ContinueStatement: throw new ContinueSignal();
            case TryCatchStatement tc:
                try { ExecList(tc.TryStatements.Statements, sc, tr); }
                catch (Exception e) when (e is SqlError or SqliteException or FormatException) { sc.Vars["@@error_message"] = e.Message; ExecList(tc.CatchStatements.Statements, sc, tr); }
                break;
            case RaiseErrorStatement re:
                var msg = Values.ToText(Eval(re.FirstParameter, sc, tr));
                var args = re.OptionalParameters.Select(p => Eval(p, sc, tr)).ToArray();
                // Flags and widths are dropped and each placeholder, %x and %X included, becomes
                // the argument's plain text, where SQL Server applies the width and prints %x in
                // hex.
                int k = 0; msg = Regex.Replace(msg, @"%[-+ 0#]*\d*[disuxX]", m => k < args.Length ? Values.ToText(args[k++]) : m.Value);
                // Severity 10 or less sends nothing to the client here, while SQL Server returns
                // the text as an informational message.
                if (Convert.ToInt64(Eval(re.SecondParameter, sc, tr)) >= 11) throw new SqlError(50000, msg);
                break;
            // A bare THROW rethrows as error 50000 with the saved message, while SQL Server
            // rethrows the caught error under its own number.
            case ThrowStatement th: throw new SqlError(th.ErrorNumber == null ? 50000 : Convert.ToInt32(Eval(th.ErrorNumber, sc, tr)), th.Message == null ? (string)sc.Vars.GetValueOrDefault("@@error_message") : Values.ToText(Eval(th.Message, sc, tr)));
            case BeginTransactionStatement: Begin(); break;
            case CommitTransactionStatement: Commit(); break;
            case RollbackTransactionStatement: Rollback(); break;
            case PredicateSetStatement ps:
                if (ps.Options.HasFlag(SetOptions.NoCount)) noCount = ps.IsOn;
                if (ps.Options.HasFlag(SetOptions.FmtOnly)) fmtOnly = ps.IsOn;
                if (ps.Options.HasFlag(SetOptions.NoBrowsetable)) browse = ps.IsOn;
                break;
            case CreateTableStatement ct: Run(tr.CreateTable(ct), sc); break;
            case AlterTableAddTableElementStatement at:
                foreach (var c in at.Definition.ColumnDefinitions) Run($"ALTER TABLE {tr.ObjectName(at.SchemaObjectName)} ADD COLUMN {tr.ColumnDef(c, false)}", sc);
                break;
            case AlterTableDropTableElementStatement ad:
                foreach (var e in ad.AlterTableDropTableElements.Where(e => e.TableElementType == TableElementType.Column))
                    Run($"ALTER TABLE {tr.ObjectName(ad.SchemaObjectName)} DROP COLUMN {Translator.Quote(e.Name.Value)}", sc);
                break;
            case DropTableStatement dt: foreach (var o in dt.Objects) Run($"DROP TABLE {(dt.IsIfExists ? "IF EXISTS " : "")}{tr.ObjectName(o)}", sc); break;
            case DropViewStatement dv: foreach (var o in dv.Objects) Run($"DROP VIEW {(dv.IsIfExists ? "IF EXISTS " : "")}{tr.ObjectName(o)}", sc); break;
            case CreateViewStatement cv: Run($"CREATE VIEW {tr.ObjectName(cv.SchemaObjectName)} AS {tr.Render(cv.SelectStatement)}", sc); break;
            case AlterViewStatement av:
                Run($"DROP VIEW IF EXISTS {tr.ObjectName(av.SchemaObjectName)}", sc);
                Run($"CREATE VIEW {tr.ObjectName(av.SchemaObjectName)} AS {tr.Render(av.SelectStatement)}", sc); break;
            case CreateIndexStatement ci:
                string tbl = ci.OnName.BaseIdentifier.Value;
                // Only the key column names are kept: DESC order, INCLUDE columns and a WHERE
                // filter are dropped.
                Run($"CREATE {(ci.Unique ? "UNIQUE " : "")}INDEX {Translator.Quote(tbl + "$" + ci.Name.Value)} ON {Translator.Quote(tbl)} ({string.Join(", ", ci.Columns.Select(c => Translator.Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value)))})", sc);
                break;
            case DropIndexStatement di:
                foreach (var c in di.DropIndexClauses.OfType<DropIndexClause>()) Run($"DROP INDEX IF EXISTS {Translator.Quote(c.Object.BaseIdentifier.Value + "$" + c.Index.Value)}", sc);
                foreach (var c in di.DropIndexClauses.OfType<BackwardsCompatibleDropIndexClause>()) Run($"DROP INDEX IF EXISTS {Translator.Quote(c.Index.BaseIdentifier.Value + "$" + c.Index.ChildIdentifier.Value)}", sc);
                break;
            case TruncateTableStatement tt: Run($"DELETE FROM {tr.ObjectName(tt.TableName)}", sc); break;
            case ProcedureStatementBody pb when pb is CreateProcedureStatement or AlterProcedureStatement or CreateOrAlterProcedureStatement:
                Define(pb.ProcedureReference.Name.BaseIdentifier.Value, "P", tr.Raw(pb), pb is AlterProcedureStatement ? -1 : pb is CreateProcedureStatement ? 1 : 0); break;
            case FunctionStatementBody fb when fb is CreateFunctionStatement or AlterFunctionStatement or CreateOrAlterFunctionStatement:
                Define(fb.Name.BaseIdentifier.Value, "FN", tr.Raw(fb), fb is AlterFunctionStatement ? -1 : fb is CreateFunctionStatement ? 1 : 0); break;
            case DropProcedureStatement dp: foreach (var o in dp.Objects) Drop(o.BaseIdentifier.Value, dp.IsIfExists); break;
            case DropFunctionStatement df: foreach (var o in df.Objects) Drop(o.BaseIdentifier.Value, df.IsIfExists); break;
            case ExecuteStatement ex: Execute(ex.ExecuteSpecification, sc, tr); break;
            case DeclareCursorStatement dc: cursors[dc.Name.Value] = (dc.CursorDefinition.Select, tr, sc, null, -1); break;
            case OpenCursorStatement oc:
                var cur = cursors[oc.Cursor.Name.Value];
                cursors[oc.Cursor.Name.Value] = cur with { rows = Rows(tr.Render(cur.q), sc), pos = -1 }; break;
            case FetchCursorStatement fc:
                var f = cursors[fc.Cursor.Name.Value];
                // Each FETCH takes the next row whatever its orientation (PRIOR, FIRST, ABSOLUTE),
                // from rows read once at OPEN, so table changes made after OPEN are not seen, as
                // if every cursor were STATIC.
                f.pos++; cursors[fc.Cursor.Name.Value] = f;
                fetchStatus = f.pos < f.rows.Count ? 0 : -1;
                if (fetchStatus == 0) for (int i = 0; i < fc.IntoVariables.Count; i++) sc.Set(fc.IntoVariables[i].Name, f.rows[f.pos][i]);
                break;
            case DeallocateCursorStatement dc2: cursors.Remove(dc2.Cursor.Name.Value); break;
            // These do nothing here: PRINT sends no message, CLOSE leaves the cursor fetchable,
            // SET ROWCOUNT limits no rows, ALTER COLUMN and constraint changes leave the table as
            // it was, SAVE TRANSACTION sets no savepoint, and USE, isolation level and
            // IDENTITY_INSERT have no effect.
            case CloseCursorStatement or PrintStatement or UseStatement or SetTransactionIsolationLevelStatement or SetIdentityInsertStatement
                or AlterTableAlterColumnStatement or AlterTableConstraintModificationStatement or AlterTableAddTableElementStatement or SetRowCountStatement
                or SetCommandStatement or SaveTransactionStatement: break;
            default: Run(tr.Render(s), sc); break;
        }
    }

    void Select(SelectStatement sel, Scope sc, Translator tr)
    {
        var spec = sel.QueryExpression as QuerySpecification;
        if (sel.Into != null)
        {
            int intoKw = sel.Into.FirstTokenIndex - 1;
            while (sel.ScriptTokenStream[intoKw].TokenType != TSqlTokenType.Into) intoKw--;
            string name = sel.Into.BaseIdentifier.Value;
            string q = tr.Render(sel.FirstTokenIndex, intoKw - 1) + " " + tr.Render(sel.Into.LastTokenIndex + 1, sel.LastTokenIndex);
            // SQLite's CREATE TABLE AS gives the new table no key, NOT NULL or identity and only a
            // type affinity per column (TEXT, INT, NUM, REAL or none), where SQL Server's SELECT
            // INTO keeps the source columns' types, nullability and identity.
            Run($"CREATE {(name.StartsWith("#") ? "TEMP " : "")}TABLE {Translator.Quote(name)} AS {q}", sc);
            Done((long)Scalar($"SELECT count(*) FROM {Translator.Quote(name)}", sc));
            return;
        }
        if (spec != null && spec.SelectElements.Any(e => e is SelectSetVariable))
        {
            string q = tr.Render(sel);
            var rows = Rows(q, sc);
            var vars = spec.SelectElements.OfType<SelectSetVariable>().ToList();
            bool seen = vars.Any(v => q.Contains(Translator.VarName(v.Variable.Name))); // each row sees the values the one before left
            for (int k = 0; k < rows.Count; k++)
                for (int i = 0; i < vars.Count; i++)
                {
                    var r = seen && k + i > 0 ? Rows(q, sc).ElementAtOrDefault(k) ?? rows[k] : rows[k];
                    sc.Set(vars[i].Variable.Name, vars[i].AssignmentKind == AssignmentKind.AddEquals ? Functions.Add(sc.Vars.GetValueOrDefault(vars[i].Variable.Name), r[i]) : r[i]);
                }
            rowCount = rows.Count;
            return;
        }
        var blank = spec != null && !spec.SelectElements.Any(e => e is SelectStarExpression)
            ? spec.SelectElements.Select(e => e is SelectScalarExpression x && x.ColumnName == null && x.Expression is not ColumnReferenceExpression).ToList() : null;
        Query(tr.Render(sel), sc, blank);
    }

    object Eval(ScalarExpression e, Scope sc, Translator tr) => Scalar("SELECT " + tr.Render(e), sc);
    bool Pred(BooleanExpression e, Scope sc, Translator tr) => Scalar($"SELECT CASE WHEN {tr.Render(e)} THEN 1 ELSE 0 END", sc) is long l && l == 1;

    // ---------- procedures and functions
    static string Name(string n) => n.Split('.').Last().Trim('[', ']');

    void Define(string name, string type, string body, int mode)
    {
        bool exists = Scalar("SELECT count(*) FROM sysobjects WHERE name = @v_n", Vars(("@v_n", name))) is long c && c > 0;
        if (mode == 1 && exists) throw new SqlError(2714, $"There is already an object named '{name}' in the database.");
        if (mode == -1 && !exists) throw new SqlError(208, $"Invalid object name '{name}'.");
        Run("INSERT OR REPLACE INTO __procs (name, type, body, created) VALUES (@v_n, @v_t, @v_b, datetime('now'))", Vars(("@v_n", name), ("@v_t", type), ("@v_b", body)));
        if (type == "FN") { var ln = name.ToLowerInvariant(); db.CreateFunction(ln, (object[] a) => CallFunction(ln, a)); }
    }

    void Drop(string name, bool ifExists)
    {
        // Any kind of object with the name is deleted, so DROP PROCEDURE also removes a function
        // or table type of that name and DROP FUNCTION a procedure, which SQL Server refuses; the
        // message speaks of a procedure in every case.
        if (Run("DELETE FROM __procs WHERE name = @v_n", Vars(("@v_n", name))) == 0 && !ifExists)
            throw new SqlError(3701, $"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.");
    }

    static Scope Vars(params (string, object)[] vs) { var s = new Scope(); foreach (var (k, v) in vs) s.Vars[k.Substring(3)] = v; return s; }

    TSqlFragment Load(string name, string type, out Translator tr)
    {
        var body = Scalar("SELECT body FROM __procs WHERE name = @v_n AND type = @v_t", Vars(("@v_n", name), ("@v_t", type))) as string;
        if (body == null) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var frag = new TSql160Parser(true).Parse(new StringReader(body), out var errs);
        if (errs.Count > 0) throw new SqlError(102, errs[0].Message);
        tr = new Translator(frag) { Database = database, TableColumns = TableColumns };
        return ((TSqlScript)frag).Batches[0].Statements[0];
    }

    int CallProcedure(string name, List<(string name, object value, bool output)> args, out Scope sc, List<Param> rpc = null)
    {
        if (name.Equals("sp_tablecollations_100", StringComparison.OrdinalIgnoreCase) || name.Equals("sp_tablecollations_90", StringComparison.OrdinalIgnoreCase))
        {
            sc = null;
            Query("SELECT cid + 1 AS colid, name, NULL AS tds_collation, NULL AS collation_name FROM pragma_table_info(tsql_objname(@v_t))", Vars(("@v_t", args[0].value)));
            return 0;
        }
        if (name.Equals("sp_helpindex", StringComparison.OrdinalIgnoreCase))
        {
            sc = null;
            // The primary key is always named PK_ plus the table name and every index is placed on
            // PRIMARY, whereas SQL Server reports the key constraint's real name and filegroup.
            Query(@"SELECT CASE WHEN il.origin = 'pk' THEN 'PK_' || @v_t ELSE substr(il.name, length(@v_t) + 2) END AS index_name,
                CASE WHEN il.origin = 'pk' THEN 'clustered, unique, primary key located on PRIMARY' WHEN il.""unique"" THEN 'nonclustered, unique located on PRIMARY' ELSE 'nonclustered located on PRIMARY' END AS index_description,
                (SELECT group_concat(name, ', ') FROM pragma_index_info(il.name)) AS index_keys FROM pragma_index_list(@v_t) il", Vars(("@v_t", Functions.ObjName(Values.ToText(args[0].value)))));
            return 0;
        }
        var p = (ProcedureStatementBody)Load(name, "P", out var tr);
        if (args.Count > p.Parameters.Count) throw new SqlError(8144, $"Procedure or function {name} has too many arguments specified.");
        sc = new Scope();
        for (int i = 0; i < p.Parameters.Count; i++)
        {
            var pp = p.Parameters[i]; string pn = pp.VariableName.Value;
            sc.Types[pn] = tr.Raw(pp.DataType);
            int at = args.FindIndex(a => string.Equals(a.name, pn, StringComparison.OrdinalIgnoreCase));
            if (at < 0 && i < args.Count && string.IsNullOrEmpty(args[i].name)) at = i;
            if (at >= 0 && args[at].value is TableRef tref) sc.Tables[pn] = tref.Name;
            else if (IsTableType(pp.DataType))
            {
                NewTableVar(sc, pn, ((UserDataTypeReference)pp.DataType).Name.BaseIdentifier.Value);
                if (at >= 0 && args[at].value is TableValue tv)
                    foreach (var row in tv.Rows)
                        Run($"INSERT INTO {Translator.Quote(sc.Tables[pn])} VALUES ({string.Join(", ", row.Select((_, k) => "@v_c" + k))})", Vars(row.Select((v, k) => ("@v_c" + k, Values.ToDb(v))).ToArray()));
            }
            else if (at >= 0) sc.Set(pn, args[at].value);
            else if (pp.Value != null) sc.Set(pn, Eval(pp.Value, sc, tr));
            else throw new SqlError(201, $"Procedure or function '{name}' expects parameter '{pn}', which was not supplied.");
        }
        int status = 0; bool nc = noCount;
        const string temps = "SELECT name FROM temp.sqlite_master WHERE type = 'table' AND name LIKE '#%'";
        var before = Rows(temps, null).Select(r => (string)r[0]).ToHashSet();
        try { ExecList(p.StatementList.Statements, sc, tr); }
        catch (ReturnSignal r) { status = r.Value == null ? 0 : Convert.ToInt32(r.Value); }
        finally
        {
            noCount = nc; EndScope(sc); // the procedure's #tables end with it
            foreach (var t in Rows(temps, null).Select(r => (string)r[0]).Where(t => !before.Contains(t))) Run($"DROP TABLE temp.{Translator.Quote(t)}", null);
        }
        if (rpc != null) foreach (var a in rpc) if (a.Output) a.Value = sc.Vars.GetValueOrDefault(a.Name);
        return status;
    }

    object CallFunction(string name, object[] args)
    {
        var saved = (rowCount, sink);
        var f = (FunctionStatementBody)Load(name, "FN", out var tr);
        var sc = new Scope();
        for (int i = 0; i < f.Parameters.Count; i++)
        {
            sc.Types[f.Parameters[i].VariableName.Value] = tr.Raw(f.Parameters[i].DataType);
            sc.Set(f.Parameters[i].VariableName.Value, i < args.Length ? args[i] : null);
        }
        try
        {
            // For a RETURNS TABLE function this yields only the first column of the first row, or
            // null with no rows, rather than a table to select from.
            if (f.ReturnType is SelectFunctionReturnType sr) return Scalar(tr.Render(sr.SelectStatement), sc);
            ExecList(f.StatementList.Statements, sc, tr);
            return null;
        }
        catch (ReturnSignal r)
        {
            var t = f.ReturnType is ScalarFunctionReturnType st ? tr.Raw(st.DataType) : null;
            return r.Value == null || t == null ? r.Value : Functions.ConvertTo(t, r.Value, 0);
        }
        finally { (rowCount, sink) = saved; }
    }

    void Execute(ExecuteSpecification spec, Scope sc, Translator tr)
    {
        if (spec.ExecutableEntity is ExecutableStringList sl)
        {
            // Nothing drops what the string creates, so its #tables and table variables outlast
            // the EXEC, while SQL Server drops a #table made inside EXEC ('...') when that call
            // returns.
            ExecScript(string.Concat(sl.Strings.Select(x => Values.ToText(Eval(x, sc, tr)))), new Scope());
            return;
        }
        var pr = (ExecutableProcedureReference)spec.ExecutableEntity;
        string name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
        var args = pr.Parameters.Select(a => (a.Variable?.Name, a.ParameterValue is DefaultLiteral ? null
            : a.ParameterValue is VariableReference tv && sc.Tables.TryGetValue(tv.Name, out var tn) ? new TableRef(tn) : Eval(a.ParameterValue, sc, tr), a.IsOutput)).ToList();
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var inner = new Scope();
            // A value given by position takes the name at that place in the parameter definition (the second argument).
            var declared = args.Count > 1 ? Regex.Matches(Values.ToText(args[1].Item2) ?? "", @"@\w+").Select(m => m.Value).ToList() : new List<string>();
            string Named(string name, int i) => name ?? declared[i - 2];
            foreach (var (a, i) in args.Select((a, i) => (a, i)).Skip(2)) inner.Vars[Named(a.Name, i)] = a.Item2;
            ExecScript(Values.ToText(args[0].Item2), inner);
            foreach (var (a, i) in pr.Parameters.Select((a, i) => (a, i)).Skip(2)) if (a.IsOutput && a.ParameterValue is VariableReference vr) sc.Set(vr.Name, inner.Vars.GetValueOrDefault(Named(a.Variable?.Name, i)));
            return;
        }
        int status = CallProcedure(name, args, out var inner2);
        if (inner2 != null)
            foreach (var a in pr.Parameters.Where(a => a.IsOutput && a.ParameterValue is VariableReference))
                sc.Set(((VariableReference)a.ParameterValue).Name, inner2.Vars.GetValueOrDefault(a.Variable.Name));
        if (spec.Variable != null) sc.Set(spec.Variable.Name, (long)status);
    }

    // ---------- SQLite access
    List<(string, string)> TableColumns(string table)
    {
        using var c = db.CreateCommand();
        c.CommandText = "SELECT name, type FROM pragma_table_info(@t)";
        c.Parameters.AddWithValue("@t", table);
        using var r = c.ExecuteReader();
        var l = new List<(string, string)>();
        while (r.Read())
        {
            var m = Regex.Match(r.IsDBNull(1) ? "" : r.GetString(1), @"^\s*(smalldatetime|datetime2|datetime|date)\b", RegexOptions.IgnoreCase);
            l.Add((r.GetString(0), m.Success ? m.Groups[1].Value.ToLowerInvariant() : null));
        }
        return l;
    }

    SqliteCommand Command(string sql, Scope sc)
    {
        var c = db.CreateCommand();
        c.CommandText = sql;
        if (Trace) Console.Error.WriteLine("SQL> " + sql);
        c.CommandTimeout = 600;
        if (sc != null) foreach (var (k, v) in sc.Vars) if (!k.StartsWith("@@")) c.Parameters.AddWithValue(Translator.VarName(k), v ?? DBNull.Value);
        c.Parameters.AddWithValue("@g_rowcount", rowCount);
        c.Parameters.AddWithValue("@g_fetch_status", fetchStatus);
        c.Parameters.AddWithValue("@g_trancount", (long)tranCount);
        c.Parameters.AddWithValue("@g_servername", "SQLSTANDIN");
        return c;
    }

    int Run(string sql, Scope sc)
    {
        using var c = Command(sql, sc);
        try { return c.ExecuteNonQuery(); }
        catch (SqliteException e) when (e.Message.Contains("no such function")) { RegisterFunctions(); return c.ExecuteNonQuery(); }
    }

    object Scalar(string sql, Scope sc)
    {
        var r = Rows(sql, sc);
        return r.Count > 0 && r[0].Length > 0 ? r[0][0] : null;
    }

    List<object[]> Rows(string sql, Scope sc) => Read(sql, sc, out _);

    List<object[]> Read(string sql, Scope sc, out List<Col> cols)
    {
        using var c = Command(sql, sc);
        SqliteDataReader rd;
        try { rd = c.ExecuteReader(); }
        catch (SqliteException e) when (e.Message.Contains("no such function")) { RegisterFunctions(); rd = c.ExecuteReader(); }
        using (rd)
        {
            var rows = new List<object[]>();
            var types = new string[rd.FieldCount];
            var decl = new string[rd.FieldCount];
            for (int i = 0; i < decl.Length; i++) decl[i] = DeclType(rd, i);
            while (rd.Read() && !fmtOnly)
            {
                var row = new object[rd.FieldCount];
                for (int i = 0; i < row.Length; i++)
                {
                    row[i] = rd.IsDBNull(i) ? null : rd.GetValue(i);
                }
                rows.Add(row);
            }
            cols = new List<Col>();
            for (int i = 0; i < rd.FieldCount; i++) cols.Add(Describe(rd.GetName(i), decl[i], rows, i));
            if (browse && Stmt(rd) is { } h)
                for (int i = 0; i < cols.Count; i++)
                {
                    var col = cols[i]; col.Browse = true;
                    col.Table = SQLitePCL.raw.sqlite3_column_table_name(h, i).utf8_to_string();
                    if (col.Table == null) continue;
                    col.BaseName = SQLitePCL.raw.sqlite3_column_origin_name(h, i).utf8_to_string();
                    SQLitePCL.raw.sqlite3_table_column_metadata(db.Handle, SQLitePCL.raw.sqlite3_column_database_name(h, i).utf8_to_string(), col.Table, col.BaseName,
                        out string _, out string _, out int nn, out int pk, out int ai);
                    col.Key = pk != 0; col.Identity = ai != 0; col.NotNull = nn != 0 || pk != 0;
                }
            foreach (var g in cols.Where(k => k.Key).GroupBy(k => k.Table)) // a key counts only when all its columns are in the result
            {
                using var pc = Command("SELECT count(*) FROM pragma_table_info(@v_t) WHERE pk > 0", Vars(("@v_t", g.Key)));
                if ((long)pc.ExecuteScalar() != g.Count()) foreach (var k in g) k.Key = false;
            }
            rowCount = rows.Count;
            return rows;
        }
    }

    void Query(string sql, Scope sc, List<bool> blank = null)
    {
        var rows = Read(sql, sc, out var cols);
        for (int i = 0; blank != null && i < cols.Count && i < blank.Count; i++) if (blank[i]) cols[i].Name = "";
        if (cols.Count == 0) { Done(rowCount); return; }
        sink.Result(cols, rows);
        Done(rows.Count, true);
    }

    static readonly System.Reflection.FieldInfo RecordField = typeof(SqliteDataReader).GetField("_record", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);

    static SQLitePCL.sqlite3_stmt Stmt(SqliteDataReader rd)
    {
        var rec = RecordField?.GetValue(rd);
        return rec?.GetType().GetProperty("Handle", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance)?.GetValue(rec) as SQLitePCL.sqlite3_stmt;
    }

    // The column's declared type in full (GetDataTypeName drops the "(18,2)"), or null for an expression.
    static string DeclType(SqliteDataReader rd, int i)
    {
        if (Stmt(rd) is { } h) return SQLitePCL.raw.sqlite3_column_decltype(h, i).utf8_to_string();
        var t = rd.GetDataTypeName(i);
        return t == "BLOB" ? null : t;
    }

    /// <summary>
    /// Types are guessed per result rather than read from a fixed schema: an expression or TEXT
    /// column of whole numbers is reported as int (bigint when one falls outside the int range),
    /// all date-like strings as datetime, no rows and no declared type as nvarchar, and text past
    /// 4000 characters as nvarchar(max), so one query can report other types for other data.
    /// </summary>
    static Col Describe(string name, string decl, List<object[]> rows, int i)
    {
        var t = (decl ?? "").ToUpperInvariant();
        var vals = rows.Select(r => r[i]).Where(v => v != null).ToList();
        var m = Regex.Match(t, @"\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)");
        Kind k;
        byte prec = 38, scale = 0;
        if (t.Contains("UNIQUEIDENTIFIER")) k = Kind.Guid;
        else if (t.Contains("BLOB") || t.Contains("BINARY") || t.Contains("IMAGE") || t.Contains("TIMESTAMP") || vals.Any(v => v is byte[]))
            k = vals.Any(v => v is byte[] b && b.Length > 8000) || t.Contains("IMAGE") || t.Contains("2147483647") ? Kind.VarBinaryMax : Kind.VarBinary;
        else if (t.Contains("BIGINT")) k = Kind.BigInt;
        else if (t.Contains("INT")) k = vals.Any(v => v is long l && (l > int.MaxValue || l < int.MinValue)) ? Kind.BigInt : Kind.Int;
        else if (t.Contains("BIT")) k = Kind.Bit;
        else if (t.Contains("MONEY")) { k = Kind.Decimal; prec = 19; scale = 4; }
        else if (t.Contains("DEC") || t.Contains("NUMERIC") && m.Success)
        {
            k = Kind.Decimal;
            if (m.Success) { prec = (byte)Math.Min(38, int.Parse(m.Groups[1].Value)); scale = m.Groups[2].Success ? byte.Parse(m.Groups[2].Value) : (byte)0; }
        }
        else if (t.Contains("FLOAT") || t.Contains("DOUBLE")) k = Kind.Float;
        else if (t == "REAL" || t == "NUM" || t == "NUMERIC") { k = Kind.Decimal; scale = Scale(vals); }
        else if ((t.Contains("DATE") || t.Contains("TIME")) && vals.All(v => v is string s && Values.LooksLikeDate(s) || v is long or double)) k = Kind.DateTime;
        else if (t == "" || t == "TEXT")
        {
            if (vals.Count > 0 && vals.All(v => v is string s && Values.LooksLikeDate(s))) k = Kind.DateTime;
            else if (vals.Count > 0 && vals.All(v => v is long)) k = vals.Any(v => (long)v > int.MaxValue || (long)v < int.MinValue) ? Kind.BigInt : Kind.Int;
            else if (vals.Count > 0 && vals.All(v => v is long or double)) { k = Kind.Decimal; scale = Scale(vals); }
            else k = Kind.NVarChar;
        }
        else k = Kind.NVarChar;
        if (k is Kind.Int or Kind.BigInt or Kind.Bit or Kind.Decimal or Kind.Float && vals.Any(v => v is string && !Values.TryNumber(v, out _))) k = Kind.NVarChar;
        if (k == Kind.NVarChar && (t.Contains("2147483647") || t.Contains("NTEXT") || vals.Any(v => Values.ToText(v).Length > 4000))) k = Kind.NVarCharMax;
        return new Col(name, k) { Precision = prec, Scale = scale };
    }

    /// <summary>
    /// The scale is the most decimal places any double shows once trailing zeros go, at least 2 and
    /// at most 8: 1.5 and 2.125 give 3, 4.0 alone gives 2.
    /// </summary>
    static byte Scale(List<object> vals)
    {
        int s = 2;
        foreach (var v in vals)
        {
            if (v is not double d || double.IsNaN(d) || double.IsInfinity(d) || Math.Abs(d) > 1e20) continue;
            var m = Math.Round((decimal)d, 8) / 1.000000000000000000000000000000000m;
            s = Math.Max(s, (decimal.GetBits(m)[3] >> 16) & 0xFF);
        }
        return (byte)Math.Min(s, 8);
    }
}
