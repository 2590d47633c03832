// Stand-in for SQL Server: turns one parsed T-SQL statement into SQLite SQL. The statement's own tokens are copied, and the
// pieces SQLite reads otherwise are rewritten: TOP, N'…', ISNULL and the other built-ins (tsql_* functions of Functions.cs),
// string/date '+', CONVERT/CAST, ODBC literals, dbo. names, table hints, 'alias = expr', UPDATE/DELETE … FROM … JOIN, views
// over one table (written to their table), dates compared with text, CREATE TABLE (identity, defaults, case-insensitive text).
using Microsoft.SqlServer.TransactSql.ScriptDom;

/// <summary>
/// Walks the statement once and records each fragment that needs rewriting under its first token
/// index, with the longest fragment first when several share a start. Emit then either rewrites
/// such a fragment or copies its tokens in order, and Copy swaps in the rewrite of any recorded
/// fragment it reaches. The skip set hides tokens while they are being copied, as with TOP and
/// SELECT … INTO, and toText marks float values that are bound for text columns.
/// </summary>
sealed class Translator
{
    readonly Catalog cat;
    readonly IList<TSqlParserToken> toks;
    readonly Dictionary<int, List<TSqlFragment>> starts = new();
    readonly HashSet<TSqlFragment> active = new();
    readonly HashSet<int> skip = new();
    public readonly HashSet<string> Variables = new();
    readonly TSqlFragment root;

    static readonly HashSet<string> Prefixed = new(StringComparer.OrdinalIgnoreCase)
    {
        "charindex", "year", "month", "day", "round", "floor", "ceiling", "power", "sqrt", "sign", "str", "replicate", "space", "stuff",
        "reverse", "patindex", "isnumeric", "isdate", "host_name", "suser_sname", "db_name", "user_name", "ascii", "eomonth", "concat",
        "left", "right", "format", "square", "log", "exp", "newid", "len", "getdate", "dateadd", "datediff", "datepart", "datename",
    };

    public Translator(Catalog c, TSqlFragment root)
    {
        cat = c;
        this.root = root;
        toks = root.ScriptTokenStream;
        root.Accept(new Collector(this));
        foreach (var l in starts.Values) l.Sort((a, b) => (b.LastTokenIndex - b.FirstTokenIndex).CompareTo(a.LastTokenIndex - a.FirstTokenIndex));
    }

    sealed class Collector : TSqlFragmentVisitor
    {
        readonly Translator t;
        public Collector(Translator t) { this.t = t; }
        public override void Visit(TSqlFragment node)
        {
            if (node.FirstTokenIndex >= 0 && t.IsSpecial(node))
            {
                if (!t.starts.TryGetValue(node.FirstTokenIndex, out var l)) t.starts[node.FirstTokenIndex] = l = new();
                l.Add(node);
            }
        }
    }

    bool IsDateCol(ScalarExpression e) => e is ColumnReferenceExpression c && c.MultiPartIdentifier != null && cat.DateColumns.Contains(c.MultiPartIdentifier.Identifiers[^1].Value);

    // A text column compared with a number: SQL Server compares as numbers.
    bool IsTextCol(ScalarExpression e) => e is ColumnReferenceExpression c && c.MultiPartIdentifier != null && cat.TextColumns.Contains(c.MultiPartIdentifier.Identifiers[^1].Value);
    static bool IsNumber(ScalarExpression e) => e switch
    {
        IntegerLiteral or NumericLiteral or RealLiteral or MoneyLiteral => true,
        UnaryExpression u => IsNumber(u.Expression),
        ParenthesisExpression p => IsNumber(p.Expression),
        ConvertCall c => TypeCodec.FromDeclared(TypeText(c.DataType))?.Kind is ColKind.Float or ColKind.Int4 or ColKind.Int8 or ColKind.Decimal or ColKind.Real or ColKind.Int2 or ColKind.Int1,
        CastCall c => TypeCodec.FromDeclared(TypeText(c.DataType))?.Kind is ColKind.Float or ColKind.Int4 or ColKind.Int8 or ColKind.Decimal or ColKind.Real or ColKind.Int2 or ColKind.Int1,
        _ => false,
    };
    bool TextVsNumber(BooleanComparisonExpression b) => (IsTextCol(b.FirstExpression) && IsNumber(b.SecondExpression)) || (IsTextCol(b.SecondExpression) && IsNumber(b.FirstExpression));

    // A float stored into a text column gets SQL Server's text of it (style 0: '7701', '1.5'), not SQLite's ('7701.0').
    static bool IsFloat(ScalarExpression e) => e switch
    {
        ParenthesisExpression p => IsFloat(p.Expression),
        UnaryExpression u => IsFloat(u.Expression),
        ConvertCall c => TypeCodec.FromDeclared(TypeText(c.DataType))?.Kind is ColKind.Float or ColKind.Real,
        CastCall c => TypeCodec.FromDeclared(TypeText(c.DataType))?.Kind is ColKind.Float or ColKind.Real,
        _ => false,
    };
    readonly HashSet<TSqlFragment> toText = new();
    bool IsTextColumn(string table, string col) => cat.Columns.TryGetValue(cat.Views.GetValueOrDefault(table, table), out var l) && l.Any(x => x.Text && x.Name.Equals(col, StringComparison.OrdinalIgnoreCase));
    void StoreAsText(ScalarExpression e)
    {
        if (!IsFloat(e)) return;
        toText.Add(e);
        if (!starts.TryGetValue(e.FirstTokenIndex, out var l)) starts[e.FirstTokenIndex] = l = new();
        if (!l.Contains(e)) l.Insert(0, e);
    }
    void StoreAsText(QueryExpression q, List<bool> text)
    {
        switch (q)
        {
            case QuerySpecification s:
                for (int i = 0; i < s.SelectElements.Count && i < text.Count; i++)
                    if (text[i] && s.SelectElements[i] is SelectScalarExpression e) StoreAsText(e.Expression);
                break;
            case BinaryQueryExpression b: StoreAsText(b.FirstQueryExpression, text); StoreAsText(b.SecondQueryExpression, text); break;
            case QueryParenthesisExpression p: StoreAsText(p.QueryExpression, text); break;
        }
    }

    bool IsSpecial(TSqlFragment f) => f switch
    {
        FunctionCall or LeftFunctionCall or RightFunctionCall or ConvertCall or CastCall or TryConvertCall or TryCastCall or ParameterlessCall
            or GlobalVariableExpression or OdbcLiteral or NamedTableReference or SelectSetVariable or VariableReference => true,
        BinaryExpression b => b.BinaryExpressionType is BinaryExpressionType.Add or BinaryExpressionType.Subtract,
        StringLiteral s => s.IsNational,
        QuerySpecification q => q.TopRowFilter != null,
        ColumnReferenceExpression c => c.MultiPartIdentifier?.Count >= 3,
        SelectScalarExpression s => s.ColumnName != null && s.ColumnName.FirstTokenIndex < s.Expression.FirstTokenIndex,
        BooleanComparisonExpression b => IsDateCol(b.FirstExpression) != IsDateCol(b.SecondExpression) || TextVsNumber(b),
        BooleanTernaryExpression t => IsDateCol(t.FirstExpression),
        _ => false,
    };

    public string Emit(TSqlFragment f)
    {
        if (f == null) return "";
        if (toText.Remove(f)) return "tsql_text(" + Emit(f) + ")";
        if (!active.Contains(f) && IsSpecial(f))
        {
            active.Add(f);
            try { return Rewrite(f); } finally { active.Remove(f); }
        }
        return Copy(f.FirstTokenIndex, f.LastTokenIndex, f);
    }

    string Copy(int a, int b, TSqlFragment self)
    {
        var sb = new System.Text.StringBuilder();
        for (int i = a; i <= b; i++)
        {
            if (skip.Contains(i)) continue;
            if (starts.TryGetValue(i, out var l))
            {
                var g = l.FirstOrDefault(x => x != self && x.LastTokenIndex <= b && !active.Contains(x));
                if (g != null)
                {
                    sb.Append(Emit(g));
                    i = g.LastTokenIndex;
                    continue;
                }
            }
            var t = toks[i];
            sb.Append(t.TokenType is TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment ? " " : t.Text);
        }
        return sb.ToString();
    }

    static string Quote(string s) => "'" + s.Replace("'", "''") + "'";
    static string Br(string s) => "[" + s + "]";
    static string Op(BooleanComparisonType t) => t switch
    {
        BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
        BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=", _ => "<>",
    };

    public static string TypeText(DataTypeReference d) =>
        string.Concat(Enumerable.Range(d.FirstTokenIndex, d.LastTokenIndex - d.FirstTokenIndex + 1).Select(i => d.ScriptTokenStream[i].Text))
            .Replace("[", "").Replace("]", "").Replace(" ", "").ToLowerInvariant().Replace("dbo.", "");

    string Rewrite(TSqlFragment f)
    {
        switch (f)
        {
            case FunctionCall fc:
                {
                    string name = fc.FunctionName.Value, l = name.ToLowerInvariant();
                    var args = fc.Parameters.Select(Emit).ToList();
                    if (l is "dateadd" or "datediff" or "datepart" or "datename" && args.Count > 0) args[0] = Quote(Emit(fc.Parameters[0]).Trim().ToLowerInvariant());
                    string distinct = fc.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
                    string over = fc.OverClause != null ? " " + Copy(fc.OverClause.FirstTokenIndex, fc.OverClause.LastTokenIndex, fc.OverClause) : "";
                    string mapped = l switch
                    {
                        "isnull" => "ifnull", "datalength" => "length", "substring" => "substr", "count_big" => "count",
                        "sysdatetime" or "getutcdate" => "tsql_getdate",
                        "scope_identity" or "ident_current" => "last_insert_rowid",
                        _ when Prefixed.Contains(l) => "tsql_" + l,
                        _ => name,
                    };
                    // SCOPE_IDENTITY and IDENT_CURRENT both become last_insert_rowid() and lose
                    // their arguments, so the table named to IDENT_CURRENT is ignored. SQL Server
                    // gives the last identity value of that table from any session.
                    if (mapped == "last_insert_rowid") return "last_insert_rowid()";
                    return mapped + "(" + distinct + string.Join(", ", args) + ")" + over;
                }
            case LeftFunctionCall lf: return "tsql_left(" + string.Join(", ", lf.Parameters.Select(Emit)) + ")";
            case RightFunctionCall rf: return "tsql_right(" + string.Join(", ", rf.Parameters.Select(Emit)) + ")";
            case ConvertCall c: return "tsql_convert(" + Quote(TypeText(c.DataType)) + ", " + Emit(c.Parameter) + (c.Style != null ? ", " + Emit(c.Style) : "") + ")";
            case TryConvertCall c: return "tsql_convert(" + Quote(TypeText(c.DataType)) + ", " + Emit(c.Parameter) + (c.Style != null ? ", " + Emit(c.Style) : "") + ")";
            case CastCall c: return "tsql_convert(" + Quote(TypeText(c.DataType)) + ", " + Emit(c.Parameter) + ")";
            case TryCastCall c: return "tsql_convert(" + Quote(TypeText(c.DataType)) + ", " + Emit(c.Parameter) + ")";
            // USER, SESSION_USER, SYSTEM_USER and the other parameterless calls give the fixed
            // text 'sa' in this stub, whereas SQL Server returns the current user or login name.
            case ParameterlessCall p: return p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "tsql_getdate()" : "'sa'";
            case GlobalVariableExpression g:
                switch (g.Name.ToUpperInvariant())
                {
                    case "@@ROWCOUNT": Variables.Add("__rowcount"); return "@__rowcount";
                    case "@@IDENTITY": return "last_insert_rowid()";
                    // @@DATEFIRST is fixed at 7 and @@ERROR at 0 here, where SQL Server returns
                    // the current SET DATEFIRST value and the error number of the last statement.
                    // Any other global variable, such as @@SPID or @@VERSION, gives NULL in this
                    // stub, unlike SQL Server.
                    case "@@DATEFIRST": return "7";
                    case "@@ERROR": return "0";
                    default: return "NULL";
                }
            case VariableReference v:
                {
                    var k = Session.Key(v.Name);
                    Variables.Add(k);
                    return "@" + k;
                }
            case OdbcLiteral o:
                {
                    var d = TypeCodec.ParseDate(o.Value);
                    return d == null ? Quote(o.Value) : Quote(TypeCodec.Dt(d.Value));
                }
            case StringLiteral s: return Quote(s.Value);
            case BinaryExpression b:
                return (b.BinaryExpressionType == BinaryExpressionType.Add ? "tsql_add(" : "tsql_sub(") + Emit(b.FirstExpression) + ", " + Emit(b.SecondExpression) + ")";
            case QuerySpecification q:
                {
                    var top = q.TopRowFilter;
                    for (int i = top.FirstTokenIndex; i <= top.LastTokenIndex; i++) skip.Add(i);
                    var body = Copy(q.FirstTokenIndex, q.LastTokenIndex, q);
                    for (int i = top.FirstTokenIndex; i <= top.LastTokenIndex; i++) skip.Remove(i);
                    return body + " LIMIT " + Emit(top.Expression);
                }
            case NamedTableReference n:
                {
                    var baseName = n.SchemaObject.BaseIdentifier.Value;
                    bool mapped = cat.Views.TryGetValue(baseName, out var table);
                    var alias = n.Alias?.Value ?? (mapped ? baseName : null);
                    return Br(mapped ? table : baseName) + (alias != null ? " AS " + Br(alias) : "");
                }
            case ColumnReferenceExpression c:
                {
                    var ids = c.MultiPartIdentifier.Identifiers;
                    return Br(ids[^2].Value) + "." + (c.ColumnType == ColumnType.Wildcard ? "*" : Br(ids[^1].Value));
                }
            case SelectScalarExpression s: return Emit(s.Expression) + " AS " + Br(s.ColumnName.Value);
            case SelectSetVariable v: return Emit(v.Expression);
            case BooleanComparisonExpression b when TextVsNumber(b):
                {
                    string l = Emit(b.FirstExpression), r = Emit(b.SecondExpression);
                    if (IsTextCol(b.FirstExpression)) l = "tsql_num(" + l + ")"; else r = "tsql_num(" + r + ")";
                    return l + " " + Op(b.ComparisonType) + " " + r;
                }
            case BooleanComparisonExpression b:
                {
                    bool firstDate = IsDateCol(b.FirstExpression);
                    string l = Emit(b.FirstExpression), r = Emit(b.SecondExpression);
                    return firstDate ? l + " " + Op(b.ComparisonType) + " tsql_dt(" + r + ")" : "tsql_dt(" + l + ") " + Op(b.ComparisonType) + " " + r;
                }
            case BooleanTernaryExpression t:
                return Emit(t.FirstExpression) + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT" : "")
                    + " BETWEEN tsql_dt(" + Emit(t.SecondExpression) + ") AND tsql_dt(" + Emit(t.ThirdExpression) + ")";
        }
        throw new NotSupportedException(f.GetType().Name);
    }

    // ---- names ----
    public string TableName(SchemaObjectName o) => Br(o.BaseIdentifier.Value);
    public string MappedTable(SchemaObjectName o) => Br(cat.Views.GetValueOrDefault(o.BaseIdentifier.Value, o.BaseIdentifier.Value));

    public string SelectInto(SelectStatement s)
    {
        int kw = s.Into.FirstTokenIndex - 1;
        while (kw > 0 && toks[kw].TokenType != TSqlTokenType.Into) kw--;
        for (int i = kw; i <= s.Into.LastTokenIndex; i++) skip.Add(i);
        return Emit(s.QueryExpression);
    }

    string Where(WhereClause w, IEnumerable<BooleanExpression> extra = null)
    {
        var parts = (extra ?? Enumerable.Empty<BooleanExpression>()).Select(e => "(" + Emit(e) + ")").ToList();
        if (w?.SearchCondition != null) parts.Add("(" + Emit(w.SearchCondition) + ")");
        return parts.Count == 0 ? "" : " WHERE " + string.Join(" AND ", parts);
    }

    sealed class FromItem { public TableReference Ref; public BooleanExpression On; public QualifiedJoinType Type; }

    static void Flatten(TableReference r, List<FromItem> items)
    {
        if (r is QualifiedJoin q)
        {
            Flatten(q.FirstTableReference, items);
            items.Add(new FromItem { Ref = q.SecondTableReference, On = q.SearchCondition, Type = q.QualifiedJoinType });
        }
        else items.Add(new FromItem { Ref = r });
    }

    static bool Names(TableReference r, string name) => r is NamedTableReference n &&
        (string.Equals(n.Alias?.Value, name, StringComparison.OrdinalIgnoreCase) || (n.Alias == null && string.Equals(n.SchemaObject.BaseIdentifier.Value, name, StringComparison.OrdinalIgnoreCase)));

    public string Dml()
    {
        switch (root)
        {
            case InsertStatement i:
                {
                    var spec = i.InsertSpecification;
                    var target = (NamedTableReference)spec.Target;
                    var cols = spec.Columns.Count > 0 ? " (" + string.Join(", ", spec.Columns.Select(c => Br(c.MultiPartIdentifier.Identifiers[^1].Value))) + ")" : "";
                    var name = target.SchemaObject.BaseIdentifier.Value;
                    var text = spec.Columns.Count > 0 ? spec.Columns.Select(c => IsTextColumn(name, c.MultiPartIdentifier.Identifiers[^1].Value)).ToList()
                        : cat.Columns.GetValueOrDefault(cat.Views.GetValueOrDefault(name, name))?.Select(c => c.Text).ToList() ?? new();
                    if (spec.InsertSource is ValuesInsertSource vs)
                        foreach (var row in vs.RowValues)
                            for (int c = 0; c < row.ColumnValues.Count && c < text.Count; c++)
                                if (text[c]) StoreAsText(row.ColumnValues[c]);
                    if (spec.InsertSource is SelectInsertSource ss) StoreAsText(ss.Select, text);
                    string source = spec.InsertSource is ValuesInsertSource v && v.IsDefaultValues ? "DEFAULT VALUES" : Emit(spec.InsertSource);
                    return "INSERT INTO " + MappedTable(target.SchemaObject) + cols + " " + source;
                }
            case UpdateStatement u:
                {
                    var spec = u.UpdateSpecification;
                    var target = (NamedTableReference)spec.Target;
                    string tname = target.Alias?.Value ?? target.SchemaObject.BaseIdentifier.Value;
                    var items = new List<FromItem>();
                    foreach (var r in spec.FromClause?.TableReferences ?? new List<TableReference>()) Flatten(r, items);
                    var own = items.FirstOrDefault(x => Names(x.Ref, tname));
                    var table = own != null ? ((NamedTableReference)own.Ref).SchemaObject : target.SchemaObject;
                    var sets = string.Join(", ", spec.SetClauses.Cast<AssignmentSetClause>().Select(a =>
                    {
                        var col = Br(a.Column.MultiPartIdentifier.Identifiers[^1].Value);
                        if (IsTextColumn(table.BaseIdentifier.Value, a.Column.MultiPartIdentifier.Identifiers[^1].Value)) StoreAsText(a.NewValue);
                        var val = Emit(a.NewValue);
                        return col + " = " + a.AssignmentKind switch { AssignmentKind.AddEquals => "tsql_add(" + col + ", " + val + ")", AssignmentKind.SubtractEquals => "tsql_sub(" + col + ", " + val + ")", _ => val };
                    }));
                    if (spec.FromClause == null)
                    {
                        bool mapped = cat.Views.ContainsKey(target.SchemaObject.BaseIdentifier.Value);
                        return "UPDATE " + MappedTable(target.SchemaObject) + (target.Alias != null || mapped ? " AS " + Br(tname) : "") + " SET " + sets + Where(spec.WhereClause);
                    }
                    var extra = new List<BooleanExpression>();
                    if (own != null)
                    {
                        if (own.On != null) extra.Add(own.On);
                        int at = items.IndexOf(own);
                        items.RemoveAt(at);
                        if (at == 0 && items.Count > 0 && items[0].On != null) { extra.Add(items[0].On); items[0].On = null; }
                    }
                    var from = new System.Text.StringBuilder();
                    foreach (var it in items)
                    {
                        if (from.Length == 0) from.Append(Emit(it.Ref));
                        else if (it.On == null) from.Append(", ").Append(Emit(it.Ref));
                        else from.Append(it.Type == QualifiedJoinType.Inner ? " INNER JOIN " : " LEFT JOIN ").Append(Emit(it.Ref)).Append(" ON ").Append(Emit(it.On));
                    }
                    return "UPDATE " + MappedTable(table) + " AS " + Br(tname) + " SET " + sets + (from.Length > 0 ? " FROM " + from : "") + Where(spec.WhereClause, extra);
                }
            case DeleteStatement d:
                {
                    var spec = d.DeleteSpecification;
                    var target = (NamedTableReference)spec.Target;
                    string tname = target.Alias?.Value ?? target.SchemaObject.BaseIdentifier.Value;
                    string limit = spec.TopRowFilter != null ? " LIMIT " + Emit(spec.TopRowFilter.Expression) : "";
                    if (spec.FromClause == null)
                    {
                        bool mapped = cat.Views.ContainsKey(target.SchemaObject.BaseIdentifier.Value);
                        var t = MappedTable(target.SchemaObject);
                        if (limit != "") return "DELETE FROM " + t + " WHERE rowid IN (SELECT rowid FROM " + t + Where(spec.WhereClause) + limit + ")";
                        return "DELETE FROM " + t + (mapped ? " AS " + Br(tname) : "") + Where(spec.WhereClause);
                    }
                    var items = new List<FromItem>();
                    foreach (var r in spec.FromClause.TableReferences) Flatten(r, items);
                    var own = items.FirstOrDefault(x => Names(x.Ref, tname))?.Ref as NamedTableReference ?? target;
                    string refName = own.Alias?.Value ?? own.SchemaObject.BaseIdentifier.Value;
                    return "DELETE FROM " + MappedTable(own.SchemaObject) + " WHERE rowid IN (SELECT " + Br(refName) + ".rowid FROM "
                        + string.Join(", ", spec.FromClause.TableReferences.Select(Emit)) + Where(spec.WhereClause) + limit + ")";
                }
        }
        throw new NotSupportedException("statement");
    }

    // ---- CREATE TABLE ----
    public IEnumerable<string> CreateTable(CreateTableStatement ct)
    {
        var name = TableName(ct.SchemaObjectName);
        bool temp = name.StartsWith("[#");
        var defs = new List<string>();
        var sets = new Dictionary<string, string>();
        var dates = new List<string>();
        bool identity = ct.Definition.ColumnDefinitions.Any(c => c.IdentityOptions != null);
        foreach (var c in ct.Definition.ColumnDefinitions)
        {
            var col = Br(c.ColumnIdentifier.Value);
            if (c.ComputedColumnExpression != null)
            {
                defs.Add(col + " AS (" + Emit(c.ComputedColumnExpression) + ")");
                continue;
            }
            var type = TypeText(c.DataType);
            var kind = TypeCodec.FromDeclared(type);
            // An identity column's seed and increment are not written, so IDENTITY(100,5) numbers
            // from SQLite's own start with a step of one. SQL Server starts at the seed and steps
            // by the increment.
            string d = col + " " + (c.IdentityOptions != null ? "INTEGER PRIMARY KEY AUTOINCREMENT" : type.Replace("(max)", ""));
            if (kind?.Kind == ColKind.NVarChar) d += " COLLATE NOCASE";
            if (kind?.Kind == ColKind.DateTime && c.IdentityOptions == null) d = d.Replace(type, type + " text");
            // Only NOT NULL and PRIMARY KEY are carried over from the column constraints. A UNIQUE
            // that is not a key, a CHECK or a foreign key is dropped, while SQL Server enforces
            // all of them.
            foreach (var k in c.Constraints)
            {
                if (k is NullableConstraintDefinition n && !n.Nullable) d += " NOT NULL";
                // If the table has any identity column, every other declared primary key is
                // dropped, here and in the table constraints below. SQL Server would keep the
                // declared key.
                if (k is UniqueConstraintDefinition u && u.IsPrimaryKey && !identity) d += " PRIMARY KEY";
            }
            // A default that is not a plain or signed literal is applied by an after-insert
            // trigger through coalesce. An explicitly inserted NULL therefore also gets the
            // default, whereas SQL Server keeps the explicit NULL.
            if (c.DefaultConstraint != null)
            {
                var e = c.DefaultConstraint.Expression;
                while (e is ParenthesisExpression p) e = p.Expression;
                if (e is Literal lit && e is not StringLiteral) d += " DEFAULT " + lit.Value;
                else if (e is StringLiteral s) d += " DEFAULT " + Quote(s.Value);
                else if (e is UnaryExpression un && un.Expression is Literal) d += " DEFAULT (" + Emit(e) + ")";
                else sets[col] = "coalesce(" + col + ", " + Emit(e) + ")";
            }
            if (kind?.Kind == ColKind.DateTime)
            {
                dates.Add(col);
                sets[col] = "tsql_dt(" + sets.GetValueOrDefault(col, col) + ")";
            }
            defs.Add(d);
        }
        foreach (var k in ct.Definition.TableConstraints)
            if (k is UniqueConstraintDefinition u && u.IsPrimaryKey && !identity)
                defs.Add("PRIMARY KEY (" + string.Join(", ", u.Columns.Select(x => Br(x.Column.MultiPartIdentifier.Identifiers[^1].Value))) + ")");
        var tmp = temp ? "TEMP " : "";
        yield return "CREATE " + tmp + "TABLE " + name + " (" + string.Join(", ", defs) + ")";
        var tn = name.Trim('[', ']');
        if (sets.Count > 0)
            yield return "CREATE " + tmp + "TRIGGER [tr_ins_" + tn + "] AFTER INSERT ON " + name + " BEGIN UPDATE " + name + " SET "
                + string.Join(", ", sets.Select(x => x.Key + " = " + x.Value)) + " WHERE rowid = NEW.rowid; END";
        if (dates.Count > 0)
            yield return "CREATE " + tmp + "TRIGGER [tr_upd_" + tn + "] AFTER UPDATE OF " + string.Join(", ", dates) + " ON " + name + " BEGIN UPDATE " + name + " SET "
                + string.Join(", ", dates.Select(x => x + " = tsql_dt(" + x + ")")) + " WHERE rowid = NEW.rowid; END";
    }
}
