// Stand-in for Microsoft SQL Server: translation of T-SQL queries and expressions (ScriptDom tree) into SQLite SQL,
// keeping track of SQL Server's type of every expression (string + as concatenation, dmy dates, implicit conversions).
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

class Src { public string Alias, Table; public List<(string Name, T Type)> Cols; }
class Scope { public List<Src> Srcs = new(); public Scope Outer; public List<string> Hoists = new(); public bool HoistAll; }
class Q { public string Sql; public List<string> Names = new(); public List<T> Types = new(); public List<string> Vars; }

class Tr
{
    readonly Session S; readonly Frame F; readonly List<Scope> touched = new(); int inAgg;
    public Tr(Session s, Frame f) { S = s; F = f; }

    static string Qt(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";
    static bool Eq(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
    static string Al(int i, Q q, bool real) => real ? Qt(q.Names[i].Length > 0 ? q.Names[i] : "__c" + i) : "__c" + i;

    /// <summary>
    /// Only the last part of the name is used, looked up in the session's current database. Schema
    /// and database parts are ignored, so dbo.T and x.T reach the same table, whereas SQL Server
    /// resolves each part.
    /// </summary>
    List<(string Name, T Type)> Table(SchemaObjectName n) =>
        S.E.Table(n.BaseIdentifier.Value, S.Db) ?? throw new SqlError($"Invalid object name '{n.BaseIdentifier.Value}'.", 208);

    public Q Query(QueryExpression qe, Scope outer, bool real = false)
    {
        switch (qe)
        {
            case QuerySpecification qs: return Spec(qs, outer, real);
            case QueryParenthesisExpression p: return Query(p.QueryExpression, outer, real);
            case BinaryQueryExpression b:
                {
                    var l = Query(b.FirstQueryExpression, outer, real); var r = Query(b.SecondQueryExpression, outer, real);
                    if (l.Types.Count != r.Types.Count) throw new SqlError("All queries combined using a UNION, INTERSECT or EXCEPT operator must have an equal number of expressions in their target lists.", 205);
                    var q = new Q { Names = l.Names, Types = l.Types.Select((t, i) => T.Max(t, r.Types[i])).ToList() };
                    var op = b.BinaryQueryExpressionType switch { BinaryQueryExpressionType.Union => b.All ? "UNION ALL" : "UNION", BinaryQueryExpressionType.Except => "EXCEPT", _ => "INTERSECT" };
                    q.Sql = l.Sql + " " + op + " " + r.Sql;
                    if (b.OrderByClause != null)
                        q.Sql += " ORDER BY " + string.Join(", ", b.OrderByClause.OrderByElements.Select(o =>
                        {
                            int i = o.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier != null ? q.Names.FindIndex(n => Eq(n, c.MultiPartIdentifier.Identifiers.Last().Value))
                                : o.Expression is IntegerLiteral il ? int.Parse(il.Value) - 1 : -1;
                            if (i < 0) throw new SqlError("ORDER BY items must appear in the select list if the statement contains a UNION, INTERSECT or EXCEPT operator.", 104);
                            return Al(i, q, real) + (o.SortOrder == SortOrder.Descending ? " DESC" : "");
                        }));
                    return q;
                }
            default: throw new SqlError("Query form not supported: " + qe.GetType().Name);
        }
    }

    Q Spec(QuerySpecification qs, Scope outer, bool real)
    {
        var sc = new Scope { Outer = outer };
        var from = qs.FromClause == null ? "" : " FROM " + string.Join(", ", qs.FromClause.TableReferences.Select(t => TableRef(t, sc)));
        var q = new Q(); var cols = new List<string>(); var hoisted = new List<bool>(); var owner = new List<SelectElement>();
        foreach (var el in qs.SelectElements)
        {
            int h0 = sc.Hoists.Count;
            switch (el)
            {
                case SelectStarExpression st:
                    var qual = st.Qualifier?.Identifiers.Last().Value;
                    foreach (var src in sc.Srcs.Where(s => qual == null || Eq(s.Alias, qual)))
                        foreach (var c in src.Cols) { cols.Add(Qt(src.Alias) + "." + Qt(c.Name)); q.Names.Add(c.Name); q.Types.Add(c.Type); }
                    break;
                case SelectScalarExpression se:
                    cols.Add(Expr(se.Expression, sc, out var t)); q.Types.Add(t);
                    q.Names.Add(se.ColumnName?.Value ?? (se.Expression is ColumnReferenceExpression cr && cr.MultiPartIdentifier != null ? cr.MultiPartIdentifier.Identifiers.Last().Value : ""));
                    break;
                case SelectSetVariable sv:
                    cols.Add(Expr(sv.Expression, sc, out var vt)); q.Types.Add(vt); q.Names.Add("");
                    (q.Vars ??= new()).Add(sv.Variable.Name);
                    break;
            }
            while (hoisted.Count < cols.Count) { hoisted.Add(sc.Hoists.Count > h0); owner.Add(el); }
        }
        var sb = new System.Text.StringBuilder("SELECT ");
        if (qs.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
        bool wrap = sc.Hoists.Count > 0;
        if (wrap)
        {   // items that name this query's aggregates inside subqueries are evaluated over the grouped rows
            sc.HoistAll = true;
            for (int i = 0; i < cols.Count; i++)
                if (hoisted[i]) cols[i] = Expr(owner[i] is SelectScalarExpression se ? se.Expression : ((SelectSetVariable)owner[i]).Expression, sc, out _);
            sc.HoistAll = false;
        }
        sb.Append(string.Join(", ", cols.Select((c, i) => wrap && hoisted[i] ? null : c + " AS " + Al(i, q, real)).Where(c => c != null)
            .Concat(sc.Hoists.Select((h, i) => h + " AS __h" + i)))).Append(from);
        if (qs.WhereClause?.SearchCondition != null) sb.Append(" WHERE ").Append(Bool(qs.WhereClause.SearchCondition, sc));
        if (qs.GroupByClause != null)
            sb.Append(" GROUP BY ").Append(string.Join(", ", qs.GroupByClause.GroupingSpecifications.Select(g =>
                g is ExpressionGroupingSpecification eg ? Expr(eg.Expression, sc, out _) : throw new SqlError("GROUP BY form not supported."))));
        if (qs.HavingClause != null) sb.Append(" HAVING ").Append(Bool(qs.HavingClause.SearchCondition, sc));
        string order = null; bool orderOut = wrap;
        if (qs.OrderByClause != null)
            order = " ORDER BY " + (string.Join(", ", qs.OrderByClause.OrderByElements.Select(o =>
            {
                string x;
                int i = o.Expression is ColumnReferenceExpression c && c.MultiPartIdentifier?.Identifiers.Count == 1 ? q.Names.FindIndex(n => Eq(n, c.MultiPartIdentifier.Identifiers[0].Value)) : -1;
                if (i >= 0) x = Al(i, q, real);
                else if (o.Expression is IntegerLiteral il) x = il.Value;
                else { x = Expr(o.Expression, sc, out _); orderOut = false; }
                return x + (o.SortOrder == SortOrder.Descending ? " DESC" : "");
            })));
        if (order != null && !orderOut) { sb.Append(order); order = null; }
        // TOP becomes a plain LIMIT. The PERCENT and WITH TIES options are never read, so TOP 10
        // PERCENT returns 10 rows here, and no tied rows are added.
        if (qs.TopRowFilter != null) sb.Append(" LIMIT ").Append(Expr(qs.TopRowFilter.Expression, sc, out _));
        q.Sql = sb.ToString();
        // aggregates of this query named inside its subqueries: computed here, the subqueries evaluated in a wrapper
        if (wrap) q.Sql = "SELECT " + string.Join(", ", cols.Select((c, i) => (hoisted[i] ? c : "\"__w\"." + Al(i, q, real)) + " AS " + Al(i, q, real))) + " FROM (" + q.Sql + ") AS \"__w\"" + order;
        return q;
    }

    string TableRef(TableReference tr, Scope sc)
    {
        switch (tr)
        {
            case NamedTableReference n:
                {
                    var name = n.SchemaObject.BaseIdentifier.Value; var cols = Table(n.SchemaObject);
                    var alias = n.Alias?.Value ?? name;
                    sc.Srcs.Add(new Src { Alias = alias, Table = name, Cols = cols });
                    return Qt(name) + " AS " + Qt(alias);
                }
            case QualifiedJoin j:
                {
                    var a = TableRef(j.FirstTableReference, sc); var b = TableRef(j.SecondTableReference, sc);
                    if (j.SecondTableReference is JoinTableReference) b = "(" + b + ")";
                    var k = j.QualifiedJoinType switch { QualifiedJoinType.Inner => "JOIN", QualifiedJoinType.LeftOuter => "LEFT JOIN", QualifiedJoinType.RightOuter => "RIGHT JOIN", _ => "FULL JOIN" };
                    return a + " " + k + " " + b + " ON " + Bool(j.SearchCondition, sc);
                }
            // CROSS APPLY and OUTER APPLY are also UnqualifiedJoin nodes, and both become a plain
            // CROSS JOIN here. SQL Server evaluates the right side once per left row, and OUTER
            // APPLY also keeps left rows that have no match.
            case UnqualifiedJoin u: return TableRef(u.FirstTableReference, sc) + " CROSS JOIN " + TableRef(u.SecondTableReference, sc);
            case JoinParenthesisTableReference p: return "(" + TableRef(p.Join, sc) + ")";
            case QueryDerivedTable d:
                {
                    var q = Query(d.QueryExpression, sc.Outer, true);
                    sc.Srcs.Add(new Src { Alias = d.Alias.Value, Table = d.Alias.Value, Cols = q.Names.Select((n, i) => (n, q.Types[i])).ToList() });
                    return "(" + q.Sql + ") AS " + Qt(d.Alias.Value);
                }
            default: throw new SqlError("FROM form not supported: " + tr.GetType().Name);
        }
    }

    string Col(ColumnReferenceExpression c, Scope sc, out T t)
    {
        if (c.ColumnType == ColumnType.Wildcard || c.MultiPartIdentifier == null) { t = T.Int; return "*"; }
        var ids = c.MultiPartIdentifier.Identifiers; var col = ids.Last().Value;
        var qual = ids.Count > 1 ? ids[ids.Count - 2].Value : null;
        for (var s = sc; s != null; s = s.Outer)
        {
            Src found = null; string cn = null; T ft = null; int hits = 0;
            foreach (var src in s.Srcs)
                if (qual == null || Eq(src.Alias, qual))
                    foreach (var x in src.Cols)
                        if (Eq(x.Name, col)) { hits++; found = src; cn = x.Name; ft = x.Type; break; }
            if (hits > 1 && qual == null) throw new SqlError($"Ambiguous column name '{col}'.", 209);
            if (found != null)
            {
                t = ft; touched.Add(s); var r = Qt(found.Alias) + "." + Qt(cn);
                if (!s.HoistAll || inAgg > 0) return r;
                s.Hoists.Add(r); return "\"__w\".__h" + (s.Hoists.Count - 1);
            }
            if (qual != null && s.Srcs.Any(x => Eq(x.Alias, qual))) break;
        }
        throw qual != null && !AnyAlias(sc, qual) ? new SqlError($"The multi-part identifier \"{string.Join(".", ids.Select(i => i.Value))}\" could not be bound.", 4104)
            : new SqlError($"Invalid column name '{col}'.", 207);
    }
    static bool AnyAlias(Scope sc, string a) { for (var s = sc; s != null; s = s.Outer) if (s.Srcs.Any(x => Eq(x.Alias, a))) return true; return false; }

    // Text form of an expression (SQL Server's implicit conversion to varchar).
    static string AsStr(string x, T t) => t.K == 's' || t.K == 'n' ? x : $"tostr({x}, '{t.Code}', 0)";

    public static string Coerce(string x, T from, T to)
    {
        if (from.K == 'n' || to.K == 'n') return x;
        switch (to.K)
        {
            case 't': return from.K == 't' ? x : $"todt({x})";
            case 's': return AsStr(x, from);
            case 'i': case 'l': case 'x': return from.K is 'i' or 'l' or 'x' ? x : $"toint({x})";
            case 'd': return from.K is 'i' or 'l' or 'x' || (from.K == 'd' && from.S <= to.S) ? x : $"rnd(tonum({x}), {to.S})";
            case 'f': return from.Num ? x : $"tonum({x})";
            default: return x;
        }
    }

    // Brings both sides of a comparison to one type, as SQL Server's precedence does.
    static bool Unify(ref string l, T lt, ref string r, T rt)
    {
        if (lt.K == 'n' || rt.K == 'n') return false;
        if (lt.K == 't' && rt.K != 't') r = $"todt({r})";
        else if (rt.K == 't' && lt.K != 't') l = $"todt({l})";
        else if (lt.Num && rt.K == 's') r = $"tonum({r})";
        else if (rt.Num && lt.K == 's') l = $"tonum({l})";
        else return lt.K == 's' && rt.K == 's';
        return false;
    }

    public string Bool(BooleanExpression b, Scope sc)
    {
        switch (b)
        {
            case BooleanComparisonExpression c:
                {
                    var l = Expr(c.FirstExpression, sc, out var lt); var r = Expr(c.SecondExpression, sc, out var rt);
                    bool str = Unify(ref l, lt, ref r, rt);
                    var op = c.ComparisonType switch
                    {
                        BooleanComparisonType.Equals => "=", BooleanComparisonType.GreaterThan => ">", BooleanComparisonType.LessThan => "<",
                        BooleanComparisonType.GreaterThanOrEqualTo or BooleanComparisonType.NotLessThan => ">=",
                        BooleanComparisonType.LessThanOrEqualTo or BooleanComparisonType.NotGreaterThan => "<=", _ => "<>"
                    };
                    return "(" + l + " " + op + " " + r + (str ? " COLLATE CI" : "") + ")";
                }
            case BooleanBinaryExpression bb:
                return "(" + Bool(bb.FirstExpression, sc) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression, sc) + ")";
            case BooleanNotExpression n: return "(NOT " + Bool(n.Expression, sc) + ")";
            case BooleanParenthesisExpression p: return "(" + Bool(p.Expression, sc) + ")";
            case BooleanIsNullExpression i: return "(" + Expr(i.Expression, sc, out _) + (i.IsNot ? " IS NOT NULL)" : " IS NULL)");
            case LikePredicate lk:
                {
                    var x = AsStr(Expr(lk.FirstExpression, sc, out var xt), xt); var p = AsStr(Expr(lk.SecondExpression, sc, out var pt), pt);
                    return "(" + x + (lk.NotDefined ? " NOT LIKE " : " LIKE ") + p + (lk.EscapeExpression != null ? " ESCAPE " + Expr(lk.EscapeExpression, sc, out _) : "") + ")";
                }
            case InPredicate ip:
                {
                    var x = Expr(ip.Expression, sc, out var xt);
                    if (ip.Subquery != null) return "(" + x + (ip.NotDefined ? " NOT IN (" : " IN (") + Query(ip.Subquery.QueryExpression, sc).Sql + "))";
                    var vals = ip.Values.Select(v => { var s = Expr(v, sc, out var vt); var xx = x; Unify(ref xx, xt, ref s, vt); return s; }).ToList();
                    var lhs = xt.K == 's' ? x + " COLLATE CI" : x;
                    return "(" + lhs + (ip.NotDefined ? " NOT IN (" : " IN (") + string.Join(", ", vals) + "))";
                }
            case ExistsPredicate ep: return "(EXISTS (" + Query(ep.Subquery.QueryExpression, sc).Sql + "))";
            case BooleanTernaryExpression te:
                {
                    var x = Expr(te.FirstExpression, sc, out var xt); var a = Expr(te.SecondExpression, sc, out var at); var c = Expr(te.ThirdExpression, sc, out var ct);
                    var x2 = x; Unify(ref x, xt, ref a, at); Unify(ref x2, xt, ref c, ct);
                    return "(" + x + (te.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ") + a + " AND " + c + ")";
                }
            default: throw new SqlError("Condition not supported: " + b.GetType().Name);
        }
    }

    public string Expr(ScalarExpression e, Scope sc, out T t)
    {
        switch (e)
        {
            case ColumnReferenceExpression c: return Col(c, sc, out t);
            case IntegerLiteral il:
                // A literal beyond the int range is typed bigint here. SQL Server types it as
                // decimal with as many digits as it has, so 3000000000 is decimal(10,0). As a
                // result, 3000000000 / 7 divides as integers here but as decimals in SQL Server.
                t = long.TryParse(il.Value, out var lv) ? (lv is >= int.MinValue and <= int.MaxValue ? T.Int : T.BigInt) : T.Dec(38, 0);
                return il.Value;
            case NumericLiteral nl:
                {
                    var v = nl.Value.TrimStart('0'); int dot = v.IndexOf('.');
                    int s = dot < 0 ? 0 : v.Length - dot - 1; t = T.Dec(Math.Max(v.Length - (dot < 0 ? 0 : 1), s + 1), s);
                    return nl.Value.StartsWith(".") ? "0" + nl.Value : nl.Value;
                }
            case RealLiteral rl: t = T.Float; return rl.Value;
            case MoneyLiteral ml: t = T.Dec(19, 4); return ml.Value.TrimStart('$');
            case StringLiteral sl: t = T.Str(Math.Max(1, sl.Value.Length)); return "'" + sl.Value.Replace("'", "''") + "'";
            case NullLiteral: t = T.Null; return "NULL";
            case BinaryLiteral bl: t = T.Bin; return "X'" + (bl.Value.Length > 2 ? bl.Value[2..] : "") + "'";
            case VariableReference vr: t = Session.GetVar(F, vr.Name).Type; return "@" + Session.VarName(vr.Name);
            case ParenthesisExpression pe: { var x = Expr(pe.Expression, sc, out t); return "(" + x + ")"; }
            case UnaryExpression ue:
                {
                    var x = Expr(ue.Expression, sc, out t);
                    if (t.K == 's') { x = $"tonum({x})"; t = T.Float; }
                    return ue.UnaryExpressionType switch { UnaryExpressionType.Negative => "(-" + x + ")", UnaryExpressionType.BitwiseNot => "(~" + x + ")", _ => x };
                }
            case BinaryExpression be: return Arith(be, sc, out t);
            case FunctionCall fc: return Func(fc, sc, out t);
            case CastCall cc: return Cast(cc.Parameter, cc.DataType, null, sc, out t);
            case ConvertCall cv: return Cast(cv.Parameter, cv.DataType, cv.Style, sc, out t);
            case TryCastCall tc: return Cast(tc.Parameter, tc.DataType, null, sc, out t);
            case TryConvertCall tv: return Cast(tv.Parameter, tv.DataType, tv.Style, sc, out t);
            case ScalarSubquery sq: { var q = Query(sq.QueryExpression, sc); t = q.Types[0]; return "(" + q.Sql + ")"; }
            case SearchedCaseExpression ce:
                {
                    var conds = ce.WhenClauses.Select(w => Bool(w.WhenExpression, sc)).ToList();
                    return Case(conds, ce.WhenClauses.Select(w => w.ThenExpression).ToList(), ce.ElseExpression, sc, out t);
                }
            case SimpleCaseExpression se:
                {
                    var conds = se.WhenClauses.Select(w =>
                    {
                        var x = Expr(se.InputExpression, sc, out var xt); var v = Expr(w.WhenExpression, sc, out var vt);
                        return "(" + x + " = " + v + (Unify(ref x, xt, ref v, vt) ? " COLLATE CI)" : ")");
                    }).ToList();
                    return Case(conds, se.WhenClauses.Select(w => w.ThenExpression).ToList(), se.ElseExpression, sc, out t);
                }
            case CoalesceExpression co:
                {
                    var xs = co.Expressions.Select(x => (Expr(x, sc, out var xt), xt)).ToList();
                    t = xs.Aggregate(T.Null, (a, x) => T.Max(a, x.xt)); var tt = t;
                    return "coalesce(" + string.Join(", ", xs.Select(x => Coerce(x.Item1, x.xt, tt))) + ")";
                }
            case NullIfExpression ni: { var a = Expr(ni.FirstExpression, sc, out t); return "nullif(" + a + ", " + Expr(ni.SecondExpression, sc, out _) + ")"; }
            case IIfCall ii: return Case(new() { Bool(ii.Predicate, sc) }, new() { ii.ThenExpression }, ii.ElseExpression, sc, out t);
            case LeftFunctionCall lf: { var s = AsStr(Expr(lf.Parameters[0], sc, out var st), st); t = T.Str(-1); return $"substr({s}, 1, {Expr(lf.Parameters[1], sc, out _)})"; }
            case RightFunctionCall rf: { var s = AsStr(Expr(rf.Parameters[0], sc, out var st), st); t = T.Str(-1); var n = Expr(rf.Parameters[1], sc, out _); return $"CASE WHEN {n} <= 0 THEN '' ELSE substr({s}, -({n})) END"; }
            // Every parameterless call becomes the current date and time, CURRENT_USER,
            // SESSION_USER, SYSTEM_USER and USER included. SQL Server returns a user name for
            // those.
            case ParameterlessCall: t = T.DateTime; return "getdate()";
            default: throw new SqlError("Expression not supported: " + e.GetType().Name);
        }
    }

    string Case(List<string> conds, List<ScalarExpression> thens, ScalarExpression els, Scope sc, out T t)
    {
        var xs = thens.Select(x => (Expr(x, sc, out var xt), xt)).ToList();
        string es = null; T et = T.Null;
        if (els != null) es = Expr(els, sc, out et);
        t = xs.Aggregate(et, (a, x) => T.Max(a, x.xt)); var tt = t;
        var sb = new System.Text.StringBuilder("CASE");
        for (int i = 0; i < conds.Count; i++) sb.Append(" WHEN ").Append(conds[i]).Append(" THEN ").Append(Coerce(xs[i].Item1, xs[i].xt, tt));
        if (es != null) sb.Append(" ELSE ").Append(Coerce(es, et, tt));
        return sb.Append(" END").ToString();
    }

    string Arith(BinaryExpression b, Scope sc, out T t)
    {
        var l = Expr(b.FirstExpression, sc, out var lt); var r = Expr(b.SecondExpression, sc, out var rt);
        var op = b.BinaryExpressionType;
        if (op == BinaryExpressionType.Add && (lt.K == 's' || rt.K == 's') && !lt.Num && !rt.Num && lt.K != 't' && rt.K != 't')
        {
            t = T.Str(lt.Len < 0 || rt.Len < 0 || lt.K == 'n' || rt.K == 'n' ? -1 : lt.Len + rt.Len);
            return "(" + l + " || " + r + ")";
        }
        if (lt.K == 't' || rt.K == 't')
        {   // datetime +/- days
            var (d, n) = lt.K == 't' ? (l, r) : (r, l);
            t = T.DateTime;
            return $"todt(datetime(julianday({d}) {(op == BinaryExpressionType.Subtract ? "-" : "+")} ({n})))";
        }
        if (lt.K == 's') { l = $"tonum({l})"; lt = rt.K == 'n' ? T.Float : rt; }
        if (rt.K == 's') { r = $"tonum({r})"; rt = lt.K == 'n' ? T.Float : lt; }
        if (lt.K == 'n') lt = rt; if (rt.K == 'n') rt = lt;
        static T D(T x) => x.K == 'd' ? x : x.K == 'l' ? T.Dec(19, 0) : T.Dec(10, 0);
        if (lt.K == 'f' || rt.K == 'f') t = T.Float;
        else if (lt.K == 'd' || rt.K == 'd')
        {
            var a = D(lt); var c = D(rt); int p, s;
            switch (op)
            {
                case BinaryExpressionType.Multiply: p = a.P + c.P + 1; s = a.S + c.S; break;
                case BinaryExpressionType.Divide: s = Math.Max(6, a.S + c.P + 1); p = a.P - a.S + c.S + s; break;
                default: s = Math.Max(a.S, c.S); p = Math.Max(a.P - a.S, c.P - c.S) + s + 1; break;
            }
            if (p > 38) { s = Math.Max(Math.Min(s, 6), s - (p - 38)); p = 38; }
            t = T.Dec(p, s);
        }
        else t = lt.K == 'l' || rt.K == 'l' ? T.BigInt : lt.K == 'n' ? T.Null : T.Int;
        switch (op)
        {
            case BinaryExpressionType.Add: return "(" + l + " + " + r + ")";
            case BinaryExpressionType.Subtract: return "(" + l + " - " + r + ")";
            case BinaryExpressionType.Multiply: return "(" + l + " * " + r + ")";
            // Dividing by zero yields NULL in SQLite, while SQL Server raises error 8134.
            case BinaryExpressionType.Divide: return t.K is 'd' or 'f' ? "(CAST(" + l + " AS REAL) / " + r + ")" : "(" + l + " / " + r + ")";
            // A modulo by zero also yields NULL here instead of SQL Server's error 8134.
            case BinaryExpressionType.Modulo: return "(" + l + " % " + r + ")";
            case BinaryExpressionType.BitwiseAnd: return "(" + l + " & " + r + ")";
            case BinaryExpressionType.BitwiseOr: return "(" + l + " | " + r + ")";
            default: throw new SqlError("Operator not supported: " + op);
        }
    }

    string Cast(ScalarExpression p, DataTypeReference dt, ScalarExpression style, Scope sc, out T t)
    {
        var x = Expr(p, sc, out var pt);
        t = T.Parse(Engine.Text(dt));
        int st = style is IntegerLiteral il ? int.Parse(il.Value) : 0;
        switch (t.K)
        {
            case 's':
                var s = pt.K is 's' or 'n' ? x : $"tostr({x}, '{pt.Code}', {st})";
                return t.Len > 0 ? $"substr({s}, 1, {t.Len})" : s;
            // The CONVERT style is not used when converting to datetime, although SQL Server reads
            // date strings according to that style.
            case 't': return pt.K == 't' ? x : $"todt({x})";
            case 'i': case 'l': case 'x': return $"toint({x})";
            case 'd': return $"rnd(tonum({x}), {t.S})";
            case 'f': return $"CAST(tonum({x}) AS REAL)";
            default: return x;
        }
    }

    string Func(FunctionCall fc, Scope sc, out T t)
    {
        var name = fc.FunctionName.Value.ToUpperInvariant();
        var ps = fc.Parameters;
        if (fc.CallTarget != null || S.E.Funcs.ContainsKey(name))
        {
            if (!S.E.Funcs.TryGetValue(name, out var fn)) throw new SqlError($"Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo.{fc.FunctionName.Value}\", or the name is ambiguous.", 4121);
            S.EnsureUdf(fn.Name.BaseIdentifier.Value);
            t = T.Parse(Engine.Text(((ScalarFunctionReturnType)fn.ReturnType).DataType));
            return "udf_" + fn.Name.BaseIdentifier.Value + "(" + string.Join(", ", ps.Select(x => Expr(x, sc, out _))) + ")";
        }
        var a = new string[ps.Count]; var at = new T[ps.Count]; int tc = touched.Count;
        bool agg = name is "SUM" or "MAX" or "MIN" or "AVG" or "COUNT" or "COUNT_BIG";
        if (agg) inAgg++;
        try
        {
            for (int i = 0; i < ps.Count; i++)
                a[i] = ps[i] is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Wildcard ? "*"
                    : (name is "DATEPART" or "DATEADD" or "DATEDIFF") && i == 0 ? "" : Expr(ps[i], sc, out at[i]);
        }
        finally { if (agg) inAgg--; }
        T A(int i) => at[i] ?? T.Int;
        string Sx(int i) => AsStr(a[i], A(i));
        var dist = fc.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "";
        var ts = touched.Skip(tc).Distinct().ToList();
        var target = !agg || inAgg > 0 ? null : ts.Count == 1 && ts[0] != sc ? ts[0] : ts.All(x => x == sc) && sc?.HoistAll == true ? sc : null;
        if (target != null)
        {   // an aggregate of an outer query (or of this one while its items are evaluated over grouped rows)
            touched.RemoveRange(tc, touched.Count - tc);
            bool h = target.HoistAll; target.HoistAll = false;
            var x = Func(fc, target, out t); target.HoistAll = h;
            target.Hoists.Add(x); return "\"__w\".__h" + (target.Hoists.Count - 1);
        }
        switch (name)
        {
            case "ISNULL": t = A(0).K == 'n' ? A(1) : A(0); return $"ifnull({a[0]}, {Coerce(a[1], A(1), t)})";
            case "RTRIM": case "LTRIM": case "UPPER": case "LOWER":
                t = A(0).K == 's' ? A(0) : T.Str(30); return $"{name.ToLowerInvariant()}({Sx(0)})";
            case "TRIM": t = T.Str(-1); return $"trim({Sx(0)})";
            case "LEN": t = T.Int; return $"length(rtrim({Sx(0)}))";
            case "REPLACE": t = T.Str(-1); return $"replace({Sx(0)}, {Sx(1)}, {Sx(2)})";
            case "REPLICATE": t = T.Str(-1); return $"replicate({Sx(0)}, {a[1]})";
            case "SUBSTRING": t = T.Str(-1); return $"substr2({Sx(0)}, {a[1]}, {a[2]})";
            case "CHARINDEX": t = T.Int; return $"charindex({Sx(0)}, {Sx(1)})";
            case "SPACE": t = T.Str(-1); return $"replicate(' ', {a[0]})";
            case "YEAR": case "MONTH": case "DAY": t = T.Int; return $"dpart('{name.ToLowerInvariant()}', {a[0]})";
            case "DATEPART": t = T.Int; return $"dpart('{DatePart(ps[0])}', {a[1]})";
            case "GETDATE": case "SYSDATETIME": case "CURRENT_TIMESTAMP": t = T.DateTime; return "getdate()";
            case "ROUND": t = A(0).K == 's' ? T.Float : A(0); return $"rnd({a[0]}, {a[1]})";
            case "ABS": t = A(0); return $"abs({a[0]})";
            case "FLOOR": case "CEILING": t = A(0).K == 'd' ? T.Dec(A(0).P, 0) : A(0); return name == "FLOOR" ? $"toint(({a[0]}) - (({a[0]}) < toint({a[0]})))" : $"(toint({a[0]}) + (({a[0]}) > toint({a[0]})))";
            case "STR": t = T.Str(10); return $"strfn({a[0]}, {(ps.Count > 1 ? a[1] : "10")}, {(ps.Count > 2 ? a[2] : "0")})";
            case "SUM":
                t = A(0).K == 'd' ? T.Dec(38, A(0).S) : A(0).K is 'f' or 's' ? T.Float : A(0).K == 'l' ? T.BigInt : T.Int;
                return $"sum({dist}{(A(0).K == 's' ? $"tonum({a[0]})" : a[0])})";
            case "AVG":
                t = A(0).K == 'd' ? T.Dec(38, Math.Max(6, A(0).S)) : A(0).K is 'f' or 's' ? T.Float : A(0);
                return t.K is 'i' or 'l' ? $"toint(avg({dist}{a[0]}))" : $"avg({dist}{a[0]})";
            case "MAX": case "MIN": t = A(0); return $"{name.ToLowerInvariant()}({dist}{a[0]})";
            case "COUNT": t = T.Int; return $"count({dist}{a[0]})";
            case "COUNT_BIG": t = T.BigInt; return $"count({dist}{a[0]})";
            case "DATEADD": t = T.DateTime; return DateAdd(DatePart(ps[0]), a[1], a[2]);
            case "DATEDIFF": t = T.Int; return DateDiff(DatePart(ps[0]), a[1], a[2]);
            default: throw new SqlError($"'{fc.FunctionName.Value}' is not a recognized built-in function name.", 195);
        }
    }

    static string DatePart(ScalarExpression p)
    {
        var n = (p is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers.Last().Value : Engine.Text(p)).ToLowerInvariant();
        return n switch { "yy" or "yyyy" => "year", "mm" or "m" => "month", "dd" or "d" => "day", "hh" => "hour", "mi" or "n" => "minute", "ss" or "s" => "second", "dw" => "weekday", _ => n };
    }
    /// <summary>
    /// Any other part falls to seconds, so DATEADD(week, 1, d) adds one second here, where SQL
    /// Server adds a week. SQLite also rolls a month past a short month's end into the next month,
    /// so Jan 31 plus one month gives Mar 3, where SQL Server gives the last day of February.
    /// datetime() output also drops fractional seconds.
    /// </summary>
    static string DateAdd(string part, string n, string d) => part switch
    {
        "year" => $"todt(datetime(todt({d}), ({n}) || ' years'))",
        "month" => $"todt(datetime(todt({d}), ({n}) || ' months'))",
        "day" => $"todt(datetime(todt({d}), ({n}) || ' days'))",
        "hour" => $"todt(datetime(todt({d}), ({n}) || ' hours'))",
        "minute" => $"todt(datetime(todt({d}), ({n}) || ' minutes'))",
        _ => $"todt(datetime(todt({d}), ({n}) || ' seconds'))"
    };
    /// <summary>
    /// Any part other than year, month and day gives a difference in seconds, so DATEDIFF(hour, a,
    /// b) returns seconds here. SQL Server counts hour or minute boundaries instead.
    /// </summary>
    static string DateDiff(string part, string a, string b) => part switch
    {
        "year" => $"(dpart('year', {b}) - dpart('year', {a}))",
        "month" => $"((dpart('year', {b}) - dpart('year', {a})) * 12 + dpart('month', {b}) - dpart('month', {a}))",
        "day" => $"toint(julianday(date(todt({b}))) - julianday(date(todt({a}))))",
        _ => $"toint((julianday(todt({b})) - julianday(todt({a}))) * 86400)"
    };

    // INSERT [INTO] t [(cols)] VALUES (...) | SELECT ...
    public string Insert(InsertSpecification s)
    {
        if (s.Target is not NamedTableReference nt) throw new SqlError("INSERT target not supported.");
        var name = nt.SchemaObject.BaseIdentifier.Value; var cols = Table(nt.SchemaObject);
        var target = s.Columns.Count == 0 ? cols : s.Columns.Select(c =>
        {
            var n = c.MultiPartIdentifier.Identifiers.Last().Value;
            var x = cols.FirstOrDefault(k => Eq(k.Name, n));
            return x.Name != null ? x : throw new SqlError($"Invalid column name '{n}'.", 207);
        }).ToList();
        var head = $"INSERT INTO {Qt(name)} ({string.Join(", ", target.Select(c => Qt(c.Name)))}) ";
        var sc = new Scope();
        switch (s.InsertSource)
        {
            case ValuesInsertSource v:
                return head + "VALUES " + string.Join(", ", v.RowValues.Select(rv =>
                {
                    // Message 110 is raised whatever the mismatch. SQL Server uses 109 when the
                    // column list is longer than the values.
                    if (rv.ColumnValues.Count != target.Count) throw new SqlError("There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.", 110);
                    return "(" + string.Join(", ", rv.ColumnValues.Select((e, i) => Coerce(Expr(e, sc, out var t), t, target[i].Type))) + ")";
                }));
            case SelectInsertSource si:
                var q = Query(si.Select, null);
                if (q.Types.Count != target.Count) throw new SqlError("Column name or number of supplied values does not match table definition.", 213);
                return head + "SELECT " + string.Join(", ", q.Types.Select((t, i) => Coerce("__c" + i, t, target[i].Type))) + " FROM (" + q.Sql + ")";
            default: throw new SqlError("INSERT source not supported.");
        }
    }

    Scope One(TableReference tr, out string name)
    {
        if (tr is not NamedTableReference nt) throw new SqlError("UPDATE/DELETE target not supported.");
        name = nt.SchemaObject.BaseIdentifier.Value;
        var sc = new Scope(); sc.Srcs.Add(new Src { Alias = name, Table = name, Cols = Table(nt.SchemaObject) });
        return sc;
    }

    public string Update(UpdateSpecification u)
    {
        if (u.FromClause != null) throw new SqlError("UPDATE ... FROM is not supported by this stand-in.");
        var sc = One(u.Target, out var name); var cols = sc.Srcs[0].Cols;
        var sets = u.SetClauses.Select(c =>
        {
            if (c is not AssignmentSetClause a || a.Column == null) throw new SqlError("SET form not supported.");
            var n = a.Column.MultiPartIdentifier.Identifiers.Last().Value;
            var col = cols.FirstOrDefault(k => Eq(k.Name, n));
            if (col.Name == null) throw new SqlError($"Invalid column name '{n}'.", 207);
            var v = Coerce(Expr(a.NewValue, sc, out var t), t, col.Type);
            // Only += is honoured. Every other compound assignment, such as -= or *=, is written
            // as a plain assignment of the right side, so SET x -= 1 sets x to 1, where SQL Server
            // subtracts.
            if (a.AssignmentKind == AssignmentKind.AddEquals) v = Qt(col.Name) + (col.Type.K == 's' ? " || " : " + ") + v;
            return Qt(col.Name) + " = " + v;
        });
        // The TOP and OUTPUT clauses of UPDATE are never read, so every matching row is updated
        // and nothing is output. SQL Server honours both.
        var sql = $"UPDATE {Qt(name)} SET {string.Join(", ", sets)}";
        return u.WhereClause?.SearchCondition != null ? sql + " WHERE " + Bool(u.WhereClause.SearchCondition, sc) : sql;
    }

    public string Delete(DeleteSpecification d)
    {
        if (d.FromClause != null) throw new SqlError("DELETE ... FROM is not supported by this stand-in.");
        var sc = One(d.Target, out var name);
        // DELETE likewise ignores TOP and OUTPUT and removes every matching row.
        var sql = $"DELETE FROM {Qt(name)}";
        return d.WhereClause?.SearchCondition != null ? sql + " WHERE " + Bool(d.WhereClause.SearchCondition, sc) : sql;
    }
}
