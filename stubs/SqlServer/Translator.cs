// Stand-in for Microsoft SQL Server (TDS over SQLite) used to run the program here; not a real SQL Server.
// Renders a parsed T-SQL fragment as SQLite SQL: walks its tokens and rewrites the nodes SQLite reads differently.
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

class Translator
{
    readonly IList<TSqlParserToken> toks;
    readonly Dictionary<int, List<TSqlFragment>> nodes = new();
    readonly HashSet<TSqlFragment> active = new();
    public readonly HashSet<string> Vars = new();
    public string Database = "master";
    public Dictionary<string, string> TableVars;
    public Func<string, List<(string name, string dateType)>> TableColumns; // a table's columns; dateType is date/datetime/… or null
    readonly Dictionary<TSqlFragment, string> dateWraps = new(ReferenceEqualityComparer.Instance);
    readonly HashSet<TSqlFragment> marked = new(ReferenceEqualityComparer.Instance), wrapped = new(ReferenceEqualityComparer.Instance);

    public Translator(TSqlFragment root)
    {
        toks = root.ScriptTokenStream;
        root.Accept(new Collector(this));
    }

    class Collector : TSqlFragmentVisitor
    {
        readonly Translator t;
        public Collector(Translator t) { this.t = t; }
        public override void Visit(TSqlFragment n)
        {
            bool want = n switch
            {
                SchemaObjectName or NamedTableReference or FunctionCall or CastCall or ConvertCall or TryCastCall or TryConvertCall
                    or LeftFunctionCall or RightFunctionCall or IIfCall or ExistsPredicate or ParameterlessCall or GlobalVariableExpression or SelectSetVariable or VariableTableReference => true,
                BinaryExpression b => b.BinaryExpressionType == BinaryExpressionType.Add,
                QuerySpecification q => q.TopRowFilter != null,
                SelectScalarExpression s => s.ColumnName != null && s.ColumnName.FirstTokenIndex < s.Expression.FirstTokenIndex,
                UpdateSpecification u => u.FromClause != null,
                _ => false
            };
            if (want) Add(n);
            // SQL Server compares by data-type precedence: against a number, text (a column, a parameter, ISNULL(…)) is converted to a number
            if (n is BooleanComparisonExpression bc) { t.NumberWins(bc.FirstExpression, bc.SecondExpression); t.NumberWins(bc.SecondExpression, bc.FirstExpression); }
            else if (n is BooleanTernaryExpression bt) { t.NumberWins(bt.FirstExpression, bt.SecondExpression); t.NumberWins(bt.FirstExpression, bt.ThirdExpression); }
            else if (n is InPredicate ip) foreach (var v in ip.Values) t.NumberWins(ip.Expression, v);
            else if (n is SimpleCaseExpression sc) foreach (var w in sc.WhenClauses) { t.NumberWins(sc.InputExpression, w.WhenExpression); t.NumberWins(w.WhenExpression, sc.InputExpression); }
            // SQLite takes no parentheses around a whole query, a UNION operand or an INSERT source: each becomes SELECT * FROM (…)
            if (n is BinaryQueryExpression bq) { Wrap(bq.FirstQueryExpression); Wrap(bq.SecondQueryExpression); }
            else if (n is SelectStatement ss) Wrap(ss.QueryExpression);
            else if (n is SelectInsertSource si) Wrap(si.Select);
        }

        void Wrap(QueryExpression q) { if (q is QueryParenthesisExpression) Add(q); }

        void Add(TSqlFragment n)
        {
            if (n.FirstTokenIndex < 0) return;
            if (!t.nodes.TryGetValue(n.FirstTokenIndex, out var l)) t.nodes[n.FirstTokenIndex] = l = new();
            l.Add(n);
        }
    }

    // SQL Server converts a string stored into (or compared with) a date column to a date: such values go through tsql_convert.
    class DateSites : TSqlFragmentVisitor
    {
        public readonly List<TSqlFragment> All = new();
        public override void Visit(TSqlFragment n) { if (n is TSqlStatement or NamedTableReference or InsertSpecification or UpdateSpecification or BooleanComparisonExpression or BooleanTernaryExpression) All.Add(n); }
    }

    public void MarkDates(TSqlStatement s)
    {
        if (TableColumns == null || s is ProcedureStatementBodyBase || !marked.Add(s)) return;
        var v = new DateSites(); s.Accept(v);
        var cache = new Dictionary<string, List<(string name, string dateType)>>(StringComparer.OrdinalIgnoreCase);
        var refs = v.All.OfType<NamedTableReference>().Where(t => t.SchemaObject.SchemaIdentifier?.Value?.ToLowerInvariant() is not ("sys" or "information_schema")).ToList();
        List<(string name, string dateType)> Cols(NamedTableReference t)
        {
            var n = t.SchemaObject.BaseIdentifier.Value;
            if (!cache.TryGetValue(n, out var c)) cache[n] = c = TableColumns(n);
            return c;
        }
        NamedTableReference Target(TableReference t, FromClause from) => t is NamedTableReference n && n.SchemaObject.SchemaIdentifier == null && from != null
            ? Tables(from.TableReferences).FirstOrDefault(x => string.Equals(x.Alias?.Value, n.SchemaObject.BaseIdentifier.Value, StringComparison.OrdinalIgnoreCase)) ?? n : t as NamedTableReference;
        string TypeOf(List<(string name, string dateType)> cols, string col) => cols.FirstOrDefault(c => string.Equals(c.name, col, StringComparison.OrdinalIgnoreCase)).dateType;
        var any = refs.SelectMany(Cols).Where(c => c.dateType != null).GroupBy(c => c.name, StringComparer.OrdinalIgnoreCase).ToDictionary(g => g.Key, g => g.First().dateType, StringComparer.OrdinalIgnoreCase);
        foreach (var n in v.All)
            switch (n)
            {
                case TSqlStatement st: marked.Add(st); break;
                case InsertSpecification ins when Target(ins.Target, null) is { } t:
                    var cols = Cols(t);
                    var types = ins.Columns.Count > 0 ? ins.Columns.Select(c => TypeOf(cols, c.MultiPartIdentifier.Identifiers.Last().Value)).ToList() : cols.Select(c => c.dateType).ToList();
                    if (ins.InsertSource is ValuesInsertSource vs)
                        foreach (var row in vs.RowValues) for (int i = 0; i < row.ColumnValues.Count && i < types.Count; i++) Wrap(row.ColumnValues[i], types[i]);
                    else if (ins.InsertSource is SelectInsertSource si) WrapQuery(si.Select, types);
                    break;
                case UpdateSpecification up when Target(up.Target, up.FromClause) is { } t:
                    foreach (var sc in up.SetClauses.OfType<AssignmentSetClause>())
                        if (sc.Column != null && sc.AssignmentKind == AssignmentKind.Equals) Wrap(sc.NewValue, TypeOf(Cols(t), sc.Column.MultiPartIdentifier.Identifiers.Last().Value));
                    break;
                case BooleanComparisonExpression bc: Compare(bc.FirstExpression, bc.SecondExpression, any); Compare(bc.SecondExpression, bc.FirstExpression, any); break;
                case BooleanTernaryExpression bt: Compare(bt.FirstExpression, bt.SecondExpression, any); Compare(bt.FirstExpression, bt.ThirdExpression, any); break;
            }
    }

    void Compare(ScalarExpression col, ScalarExpression other, Dictionary<string, string> dateCols)
    {
        if (col is ColumnReferenceExpression c && c.MultiPartIdentifier != null && other is StringLiteral or VariableReference
            && dateCols.TryGetValue(c.MultiPartIdentifier.Identifiers.Last().Value, out var t)) Wrap(other, t);
    }

    void WrapQuery(QueryExpression q, List<string> types)
    {
        switch (q)
        {
            case QuerySpecification qs:
                for (int i = 0; i < qs.SelectElements.Count && i < types.Count; i++) if (qs.SelectElements[i] is SelectScalarExpression e) Wrap(e.Expression, types[i]);
                break;
            case BinaryQueryExpression b: WrapQuery(b.FirstQueryExpression, types); WrapQuery(b.SecondQueryExpression, types); break;
            case QueryParenthesisExpression p: WrapQuery(p.QueryExpression, types); break;
        }
    }

    static bool IsNumber(ScalarExpression e) => e is IntegerLiteral or NumericLiteral or RealLiteral or MoneyLiteral || e is UnaryExpression u && IsNumber(u.Expression);

    void NumberWins(ScalarExpression e, ScalarExpression other) { if (IsNumber(other) && !IsNumber(e)) Wrap(e, "NUMERIC"); }

    void Wrap(ScalarExpression e, string type)
    {
        if (type == null || e == null || e is NullLiteral || e.FirstTokenIndex < 0 || !wrapped.Add(e)) return;
        var m = new ParenthesisExpression { FirstTokenIndex = e.FirstTokenIndex, LastTokenIndex = e.LastTokenIndex };
        dateWraps[m] = type;
        if (!nodes.TryGetValue(m.FirstTokenIndex, out var l)) nodes[m.FirstTokenIndex] = l = new();
        l.Insert(0, m);
    }

    public static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";
    public static string VarName(string v) =>
        "@v_" + Regex.Replace(v.TrimStart('@').ToLowerInvariant(), "[^a-z0-9_]", m => "_" + ((int)m.Value[0]).ToString("x"));
    public static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    public string Render(TSqlFragment f) => f == null ? "" : Render(f.FirstTokenIndex, f.LastTokenIndex);
    public string Raw(TSqlFragment f) => string.Concat(Enumerable.Range(f.FirstTokenIndex, f.LastTokenIndex - f.FirstTokenIndex + 1).Select(i => toks[i].Text));

    public string Render(int from, int to)
    {
        var sb = new StringBuilder();
        for (int i = from; i <= to;)
        {
            TSqlFragment pick = null;
            if (nodes.TryGetValue(i, out var l))
                foreach (var n in l)
                    if (!active.Contains(n) && n.LastTokenIndex <= to && (pick == null || n.LastTokenIndex > pick.LastTokenIndex)) pick = n;
            if (pick != null)
            {
                active.Add(pick);
                try { sb.Append(Node(pick)); } finally { active.Remove(pick); }
                i = pick.LastTokenIndex + 1;
            }
            else sb.Append(Token(i++));
        }
        return sb.ToString();
    }

    static readonly Regex IsoDate = new(@"^\d{4}-\d{1,2}-\d{1,2}([ T]\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?)?$"), UsDate = new(@"^\d{1,2}/\d{1,2}/\d{4}( \d{1,2}:\d{2}(:\d{2})?( ?[AaPp][Mm])?)?$");

    string Token(int i)
    {
        var t = toks[i];
        switch (t.TokenType)
        {
            case TSqlTokenType.QuotedIdentifier: return Quote(t.Text.Substring(1, t.Text.Length - 2).Replace("]]", "]"));
            case TSqlTokenType.Identifier: return t.Text.StartsWith("#") ? Quote(t.Text) : t.Text;
            case TSqlTokenType.Variable: Vars.Add(t.Text.ToLowerInvariant()); return VarName(t.Text);
            case TSqlTokenType.Exists: return "";
            case TSqlTokenType.SingleLineComment: return " ";
            case TSqlTokenType.MultilineComment: return " ";
            case TSqlTokenType.AsciiStringLiteral:
            case TSqlTokenType.UnicodeStringLiteral:
                var s = t.Text.Substring(t.Text.IndexOf('\'') + 1); s = s.Substring(0, s.Length - 1).Replace("''", "'");
                if (IsoDate.IsMatch(s) || UsDate.IsMatch(s)) try { s = Values.Text(Values.ToDate(s).Value); } catch (FormatException) { }
                return Lit(s);
            case TSqlTokenType.Insert:
                int j = i + 1; while (j < toks.Count && toks[j].TokenType is TSqlTokenType.WhiteSpace or TSqlTokenType.MultilineComment or TSqlTokenType.SingleLineComment) j++;
                return j < toks.Count && toks[j].TokenType != TSqlTokenType.Into ? "INSERT INTO" : t.Text;
            case TSqlTokenType.Integer: // SQL Server reads "2026AND" as a number and a keyword; SQLite needs a space between them
            case TSqlTokenType.Numeric:
                return i + 1 < toks.Count && toks[i + 1].Text?.Length > 0 && char.IsLetter(toks[i + 1].Text[0]) ? t.Text + " " : t.Text;
            default: return t.Text;
        }
    }

    public string ObjectName(SchemaObjectName o)
    {
        string b = o.BaseIdentifier.Value, s = o.SchemaIdentifier?.Value?.ToLowerInvariant();
        if (s == "sys") return "sys_" + b.ToLowerInvariant();
        if (s == "information_schema") return "INFORMATION_SCHEMA_" + b.ToUpperInvariant();
        return Quote(b);
    }

    string Args(IList<ScalarExpression> ps, int from = 0) => string.Join(", ", ps.Skip(from).Select(Render));
    string Arg(IList<ScalarExpression> ps, int i) => i < ps.Count ? Render(ps[i]) : "NULL";

    string Node(TSqlFragment n)
    {
        if (dateWraps.TryGetValue(n, out var dt) && dt == "NUMERIC") return $"CAST({Render(n.FirstTokenIndex, n.LastTokenIndex)} AS NUMERIC)";
        if (dt != null) return $"tsql_convert({Lit(dt)}, {Render(n.FirstTokenIndex, n.LastTokenIndex)}, NULL)";
        switch (n)
        {
            case SchemaObjectName o: return ObjectName(o);
            case VariableTableReference v:
                if (TableVars == null || !TableVars.TryGetValue(v.Variable.Name, out var tv)) throw new SqlError(1087, $"Must declare the table variable \"{v.Variable.Name}\".");
                return Quote(tv) + (v.Alias != null ? " AS " + Quote(v.Alias.Value) : "");
            case NamedTableReference t: return ObjectName(t.SchemaObject) + (t.Alias != null ? " AS " + Quote(t.Alias.Value) : "");
            case BinaryExpression b: return $"tsql_add({Render(b.FirstExpression)}, {Render(b.SecondExpression)})";
            case CastCall c: return $"tsql_convert({Lit(Raw(c.DataType))}, {Render(c.Parameter)}, NULL)";
            case TryCastCall c: return $"tsql_convert({Lit(Raw(c.DataType))}, {Render(c.Parameter)}, NULL)";
            case ConvertCall c: return $"tsql_convert({Lit(Raw(c.DataType))}, {(c.Style != null && c.Parameter is StringLiteral sl ? Lit(sl.Value) : Render(c.Parameter))}, {(c.Style == null ? "NULL" : Render(c.Style))})";
            case TryConvertCall c: return $"tsql_convert({Lit(Raw(c.DataType))}, {Render(c.Parameter)}, {(c.Style == null ? "NULL" : Render(c.Style))})";
            case LeftFunctionCall l: return $"tsql_left({Args(l.Parameters)})";
            case RightFunctionCall r: return $"tsql_right({Args(r.Parameters)})";
            case IIfCall i: return $"(CASE WHEN {Render(i.Predicate)} THEN {Render(i.ThenExpression)} ELSE {Render(i.ElseExpression)} END)";
            // Every parameterless call other than CURRENT_TIMESTAMP, such as CURRENT_USER,
            // SESSION_USER or SYSTEM_USER, gives the fixed text 'sa' in this stub, whereas SQL
            // Server returns the name of the current user or login.
            case ParameterlessCall p: return p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "tsql_now()" : "'sa'";
            case GlobalVariableExpression g:
                var gn = g.Name.ToLowerInvariant();
                if (gn == "@@identity") return "last_insert_rowid()";
                // @@VERSION is a fixed text here, whereas SQL Server returns its real version and
                // build description.
                if (gn == "@@version") return "'Microsoft SQL Server stand-in (SQLite)'";
                // @@SPID is always 53 and @@ERROR always 0 in this stub, whereas SQL Server
                // returns the session's own id and the error number of the statement just run.
                if (gn is "@@spid" or "@@error") return gn == "@@spid" ? "53" : "0";
                Vars.Add(gn); return "@g_" + gn.Substring(2);
            case ExistsPredicate ep:
                var sub = Render(ep.Subquery);
                return "EXISTS " + (toks[ep.Subquery.FirstTokenIndex].TokenType == TSqlTokenType.LeftParenthesis ? sub : "(" + sub + ")");
            case SelectSetVariable v: return Render(v.Expression);
            case SelectScalarExpression s: return Render(s.Expression) + " AS " + Quote(s.ColumnName.Value ?? s.ColumnName.Identifier.Value);
            case QuerySpecification q:
                var top = q.TopRowFilter;
                // Only the TOP expression reaches LIMIT, and the tokens of the TOP clause itself
                // are dropped, so TOP 10 PERCENT gives 10 rows and WITH TIES adds no tied rows,
                // unlike SQL Server, which returns ten percent of the rows or the extra ties.
                return Render(q.FirstTokenIndex, top.FirstTokenIndex - 1) + Render(top.LastTokenIndex + 1, q.LastTokenIndex) + " LIMIT " + Render(top.Expression);
            case UpdateSpecification u: return UpdateFrom(u);
            case QueryParenthesisExpression p: return "SELECT * FROM " + Render(p.FirstTokenIndex, p.LastTokenIndex);
            case FunctionCall f: return Function(f);
        }
        return Render(n.FirstTokenIndex, n.LastTokenIndex);
    }

    string Function(FunctionCall f)
    {
        var ps = f.Parameters;
        string name = f.FunctionName.Value.ToLowerInvariant(), over = f.OverClause != null ? " " + Render(f.OverClause) : "";
        if (f.CallTarget != null) return Quote(name) + "(" + Args(ps) + ")";
        string Part() => Lit(Raw(ps[0]).Trim('\'', '[', ']', '"'));
        // Several arms ignore their arguments, unlike SQL Server. DB_NAME(id) always gives the
        // current Database, whatever id is passed. IDENT_CURRENT('t') gives the last rowid
        // inserted on the connection rather than the last identity of table t. USER_NAME,
        // SUSER_SNAME, HOST_NAME and APP_NAME always give 'sa'. INDEXPROPERTY returns the index's
        // rowid and ignores the property asked for. COL_LENGTH gives 8 for any type without a
        // length, where SQL Server gives that type's own size, for example 4 for int.
        return name switch
        {
            "isnull" => $"ifnull({Args(ps)})",
            "len" => $"tsql_len({Args(ps)})",
            "datalength" => $"length({Args(ps)})",
            "getdate" or "sysdatetime" => "tsql_now()",
            "getutcdate" => "datetime('now')",
            "year" or "month" or "day" => $"tsql_datepart('{name}', {Args(ps)})",
            "datepart" => $"tsql_datepart({Part()}, {Arg(ps, 1)})",
            "datename" => $"tsql_datename({Part()}, {Arg(ps, 1)})",
            "dateadd" => $"tsql_dateadd({Part()}, {Arg(ps, 1)}, {Arg(ps, 2)})",
            "datediff" => $"tsql_datediff({Part()}, {Arg(ps, 1)}, {Arg(ps, 2)})",
            "substring" => $"substr({Args(ps)})",
            "charindex" => $"tsql_charindex({Arg(ps, 0)}, {Arg(ps, 1)}, {Arg(ps, 2)})",
            "space" => $"tsql_replicate(' ', {Args(ps)})",
            "replicate" => $"tsql_replicate({Args(ps)})",
            "str" => $"tsql_str({Arg(ps, 0)}, {Arg(ps, 1)}, {Arg(ps, 2)})",
            "round" => $"tsql_round({Arg(ps, 0)}, {Arg(ps, 1)}, {Arg(ps, 2)})",
            "newid" => "tsql_newid()",
            "scope_identity" or "ident_current" => "last_insert_rowid()",
            "col_length" => $"(SELECT CASE WHEN type LIKE '%2147483647%' THEN -1 WHEN type LIKE '%(%' THEN CAST(substr(type, instr(type, '(') + 1) AS INTEGER) * CASE WHEN type LIKE 'n%' THEN 2 ELSE 1 END ELSE 8 END FROM pragma_table_info(tsql_objname({Arg(ps, 0)})) WHERE name = {Arg(ps, 1)} COLLATE NOCASE)",
            "indexproperty" => $"(SELECT m.rowid FROM main.sqlite_master m JOIN sysobjects o ON m.tbl_name = o.name WHERE o.id = {Arg(ps, 0)} AND m.type = 'index' AND lower(m.name) = lower(o.name || '$' || {Arg(ps, 1)}))",
            "stuff" or "patindex" => $"tsql_{name}({Args(ps)})",
            "object_id" => $"(SELECT id FROM sysobjects WHERE name = tsql_objname({Arg(ps, 0)}))",
            "db_name" => Lit(Database),
            "ceiling" or "floor" or "power" or "sqrt" or "concat" or "isnumeric" or "isdate" or "format" => $"tsql_{name}({Args(ps)})",
            "count_big" => $"count({(f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "")}{Args(ps)})" + over,
            "user_name" or "suser_sname" or "suser_name" or "host_name" or "app_name" => "'sa'",
            _ => $"{f.FunctionName.Value}({(f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "")}{Args(ps)})" + over
        };
    }

    // UPDATE x SET … FROM … WHERE … : each SET value and the row choice come from a correlated subquery.
    string UpdateFrom(UpdateSpecification u)
    {
        var target = (u.Target as NamedTableReference)?.SchemaObject.BaseIdentifier.Value;
        string alias = target, table = target;
        bool Is(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        var refs = Tables(u.FromClause.TableReferences).ToList(); // the target is an alias, else the unaliased table, else the table under an alias
        var r = refs.FirstOrDefault(x => Is(x.Alias?.Value, target)) ?? refs.FirstOrDefault(x => x.Alias == null && Is(x.SchemaObject.BaseIdentifier.Value, target))
            ?? refs.FirstOrDefault(x => Is(x.SchemaObject.BaseIdentifier.Value, target));
        if (r != null) { table = r.SchemaObject.BaseIdentifier.Value; alias = r.Alias?.Value ?? table; }
        string from = Render(u.FromClause), where = u.WhereClause != null ? Render(u.WhereClause) + " AND " : "WHERE ";
        string corr = $"{Quote(alias)}.rowid = \"__u\".rowid";
        var sets = u.SetClauses.OfType<AssignmentSetClause>().Select(s =>
            $"{Quote(s.Column.MultiPartIdentifier.Identifiers.Last().Value)} = (SELECT {Render(s.NewValue)} {from} {where}{corr})");
        return $"UPDATE {Quote(table)} AS \"__u\" SET {string.Join(", ", sets)} WHERE \"__u\".rowid IN (SELECT {Quote(alias)}.rowid {from} {(u.WhereClause != null ? Render(u.WhereClause) : "")})";
    }

    static IEnumerable<NamedTableReference> Tables(IEnumerable<TableReference> refs)
    {
        foreach (var r in refs)
        {
            if (r is NamedTableReference n) yield return n;
            else if (r is JoinTableReference j) foreach (var x in Tables(new[] { j.FirstTableReference, j.SecondTableReference })) yield return x;
        }
    }

    public string ColumnDef(ColumnDefinition c, bool allowPk)
    {
        var sb = new StringBuilder(Quote(c.ColumnIdentifier.Value));
        if (c.ComputedColumnExpression != null) return sb + $" GENERATED ALWAYS AS ({Render(c.ComputedColumnExpression)}) VIRTUAL";
        string type = Regex.Replace(Raw(c.DataType), @"\(\s*max\s*\)", "(2147483647)", RegexOptions.IgnoreCase).Replace("[", "").Replace("]", "");
        // An IDENTITY column always becomes INTEGER PRIMARY KEY AUTOINCREMENT, so its declared
        // type and any seed or increment are dropped, whereas SQL Server keeps the type and starts
        // and steps the values as declared.
        if (c.IdentityOptions != null) return sb + " INTEGER PRIMARY KEY AUTOINCREMENT";
        sb.Append(' ').Append(type);
        if (Regex.IsMatch(type, "char|text", RegexOptions.IgnoreCase)) sb.Append(" COLLATE CI");
        foreach (var k in c.Constraints)
        {
            if (k is NullableConstraintDefinition nc && !nc.Nullable) sb.Append(" NOT NULL");
            else if (k is UniqueConstraintDefinition uc) sb.Append(uc.IsPrimaryKey ? (allowPk ? " PRIMARY KEY" : "") : " UNIQUE");
        }
        if (c.DefaultConstraint != null) sb.Append(" DEFAULT (" + Render(c.DefaultConstraint.Expression) + ")");
        return sb.ToString();
    }

    public string CreateTable(CreateTableStatement s) => CreateTable(s.SchemaObjectName.BaseIdentifier.Value, s.Definition, false);

    public string CreateTable(string name, TableDefinition d, bool temp)
    {
        bool identity = d.ColumnDefinitions.Any(c => c.IdentityOptions != null);
        var parts = d.ColumnDefinitions.Select(c => ColumnDef(c, !identity)).ToList();
        foreach (var k in d.TableConstraints.OfType<UniqueConstraintDefinition>())
            if (!(k.IsPrimaryKey && identity))
                parts.Add((k.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", k.Columns.Select(c => Quote(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) + ")");
        // Only a name beginning with # makes the table TEMP, unless the caller passes temp; ##
        // global temporary names also start with #, so they become connection-local temp tables
        // too, unlike SQL Server, which shares ## tables across sessions.
        return $"CREATE {(temp || name.StartsWith("#") ? "TEMP " : "")}TABLE {Quote(name)} (\n  {string.Join(",\n  ", parts)}\n)";
    }
}
