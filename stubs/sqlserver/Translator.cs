// Stand-in for SQL Server: turns the parts of a parsed T-SQL statement into SQLite SQL. The text is
// rebuilt from the statement's own tokens; only the fragments SQLite reads differently are rewritten.
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Translator
{
    readonly Session session;
    readonly Scope scope;
    readonly IList<TSqlParserToken> tokens;
    readonly Dictionary<int, List<TSqlFragment>> rewrites = new();
    readonly HashSet<TSqlFragment> active = new();
    readonly TSqlFragment statement;
    readonly Dictionary<TSqlFragment, string[]> conversions = new();
    public Dictionary<string, object> Parameters { get; } = new();

    static readonly HashSet<string> DatePartFunctions = new(StringComparer.OrdinalIgnoreCase) { "DATEPART", "DATEADD", "DATEDIFF", "DATENAME" };
    static readonly HashSet<string> SessionFunctions = new(StringComparer.OrdinalIgnoreCase)
    {
        "SCOPE_IDENTITY", "IDENT_CURRENT", "ERROR_MESSAGE", "ERROR_NUMBER", "ERROR_SEVERITY", "ERROR_STATE", "ERROR_LINE", "ERROR_PROCEDURE",
        "USER_NAME", "SUSER_SNAME", "SUSER_NAME", "HOST_NAME", "APP_NAME", "COUNT_BIG",
    };

    public Translator(Session session, Scope scope, TSqlFragment statement)
    {
        this.session = session;
        this.scope = scope;
        this.statement = statement;
        tokens = statement.ScriptTokenStream;
        statement.Accept(new RewriteFinder(this));
    }

    sealed class RewriteFinder : TSqlFragmentVisitor
    {
        readonly Translator owner;
        public RewriteFinder(Translator owner) => this.owner = owner;

        public override void Visit(TSqlFragment node)
        {
            bool rewrite = node switch
            {
                NamedTableReference or BulkOpenRowset or QuerySpecification or SelectScalarExpression or CastCall or ConvertCall or TryCastCall or TryConvertCall
                    or LeftFunctionCall or RightFunctionCall or IIfCall or ParameterlessCall or GlobalVariableExpression => true,
                FunctionCall call => DatePartFunctions.Contains(call.FunctionName.Value) || SessionFunctions.Contains(call.FunctionName.Value)
                    || call.FunctionName.Value.Equals("ISNULL", StringComparison.OrdinalIgnoreCase),
                BooleanComparisonExpression comparison => owner.FindConversions(comparison, comparison.FirstExpression, comparison.SecondExpression),
                BooleanTernaryExpression between => owner.FindConversions(between, between.FirstExpression, between.SecondExpression, between.ThirdExpression),
                BinaryExpression binary => binary.BinaryExpressionType == BinaryExpressionType.Divide || binary.BinaryExpressionType == BinaryExpressionType.Add
                    && binary.FirstExpression is not (IntegerLiteral or NumericLiteral) && binary.SecondExpression is not (IntegerLiteral or NumericLiteral),
                _ => false,
            };
            if (!rewrite || node.FirstTokenIndex < 0) return;
            if (!owner.rewrites.TryGetValue(node.FirstTokenIndex, out var list)) owner.rewrites[node.FirstTokenIndex] = list = new();
            list.Add(node);
        }
    }

    /// <summary>Notes which operands of a comparison (the first against each other one) convert as SQL Server's data-type
    /// precedence converts them where SQLite would compare otherwise: text against a number or a datetime becomes one.</summary>
    bool FindConversions(TSqlFragment comparison, params ScalarExpression[] operands)
    {
        var types = operands.Select(o => session.OperandType(o, statement, scope)).ToArray();
        var targets = operands.Select((_, i) => i == 0 ? types.Skip(1).Select(t => ConversionTarget(types[0], t)).FirstOrDefault(t => t != null)
            : ConversionTarget(types[i], types[0])).ToArray();
        if (targets.All(t => t == null)) return false;
        conversions[comparison] = targets;
        return true;
    }

    static string ConversionTarget(TypeInfo operand, TypeInfo other) => operand?.Type != SqlType.NVarChar ? null : other?.Type switch
    {
        SqlType.Int or SqlType.BigInt or SqlType.SmallInt or SqlType.TinyInt => other.Type.ToString().ToLowerInvariant(),
        SqlType.Decimal => "decimal(38,15)",
        SqlType.Float => "float",
        SqlType.DateTime => "datetime",
        _ => null,
    };

    /// <summary>A comparison with its operands converted as FindConversions noted.</summary>
    string Comparison(TSqlFragment comparison, params ScalarExpression[] operands)
    {
        var targets = conversions[comparison];
        var text = new System.Text.StringBuilder(EmitTokens(comparison.FirstTokenIndex, operands[0].FirstTokenIndex - 1));
        for (int i = 0; i < operands.Length; i++)
        {
            text.Append(targets[i] == null ? Emit(operands[i]) : $"TSQL_CONVERT('{targets[i]}', {Emit(operands[i])}, NULL)");
            text.Append(EmitTokens(operands[i].LastTokenIndex + 1, (i + 1 < operands.Length ? operands[i + 1].FirstTokenIndex : comparison.LastTokenIndex + 1) - 1));
        }
        return text.ToString();
    }

    /// <summary>The SQLite text of a fragment of the statement.</summary>
    public string Emit(TSqlFragment fragment)
    {
        if (fragment == null) return "";
        if (active.Contains(fragment) || rewrites.GetValueOrDefault(fragment.FirstTokenIndex)?.Contains(fragment) != true)
            return EmitTokens(fragment.FirstTokenIndex, fragment.LastTokenIndex);
        active.Add(fragment);
        try { return " " + Rewrite(fragment) + " "; }
        finally { active.Remove(fragment); }
    }

    string EmitTokens(int first, int last)
    {
        var text = new System.Text.StringBuilder();
        for (int i = first; i <= last;)
        {
            var rewrite = rewrites.GetValueOrDefault(i)?.Where(f => f.LastTokenIndex <= last && !active.Contains(f))
                .OrderByDescending(f => f.LastTokenIndex).FirstOrDefault();
            if (rewrite != null)
            {
                text.Append(Emit(rewrite));
                i = rewrite.LastTokenIndex + 1;
                continue;
            }
            text.Append(TokenText(tokens[i]));
            i++;
        }
        return text.ToString();
    }

    public static string Original(TSqlFragment fragment) =>
        string.Concat(Enumerable.Range(fragment.FirstTokenIndex, fragment.LastTokenIndex - fragment.FirstTokenIndex + 1)
            .Select(i => fragment.ScriptTokenStream[i].Text));

    string TokenText(TSqlParserToken token)
    {
        switch (token.TokenType)
        {
            case TSqlTokenType.WhiteSpace: case TSqlTokenType.SingleLineComment: case TSqlTokenType.MultilineComment:
                return " ";
            case TSqlTokenType.UnicodeStringLiteral:
                return token.Text[1..];
            case TSqlTokenType.HexLiteral:
                return "X'" + (token.Text.Length % 2 == 1 ? "0" : "") + token.Text[2..] + "'";
            case TSqlTokenType.Variable:
                if (token.Text.StartsWith("@@")) return Literal(session.GlobalVariable(token.Text, scope));
                return Parameter(token.Text);
            default:
                return token.Text;
        }
    }

    string Parameter(string variable)
    {
        var value = scope.Get(variable).Value;
        string name = "@v_" + variable[1..].ToLowerInvariant();
        Parameters[name] = value;
        return name;
    }

    public static string Literal(object value) => value switch
    {
        null or DBNull => "NULL",
        string text => "'" + text.Replace("'", "''") + "'",
        double number => number.ToString("R", CultureInfo.InvariantCulture),
        decimal number => number.ToString(CultureInfo.InvariantCulture),
        byte[] bytes => "X'" + Convert.ToHexString(bytes) + "'",
        _ => Convert.ToString(value, CultureInfo.InvariantCulture),
    };

    public static string Quote(string identifier) => "[" + identifier.Replace("]", "]]") + "]";

    string Rewrite(TSqlFragment fragment)
    {
        switch (fragment)
        {
            case NamedTableReference table:
                return TableSource(table);
            case QuerySpecification query:
                return Query(query);
            case BulkOpenRowset bulk:
                return $"{session.BulkFile((string)session.Evaluate(bulk.DataFiles[0], scope), bulk.Options.Select(o => o.OptionKind).FirstOrDefault())} AS {Quote(bulk.Alias?.Value ?? "BULK")}";
            case SelectScalarExpression element:
                return Emit(element.Expression) + (element.ColumnName != null ? " AS " + Quote(element.ColumnName.Value) : "");
            case CastCall cast:
                return $"TSQL_CONVERT('{Original(cast.DataType)}', {Emit(cast.Parameter)}, NULL)";
            case TryCastCall cast:
                return $"TSQL_TRY_CONVERT('{Original(cast.DataType)}', {Emit(cast.Parameter)}, NULL)";
            case ConvertCall convert:
                return $"TSQL_CONVERT('{Original(convert.DataType)}', {Emit(convert.Parameter)}, {(convert.Style == null ? "NULL" : Emit(convert.Style))})";
            case TryConvertCall convert:
                return $"TSQL_TRY_CONVERT('{Original(convert.DataType)}', {Emit(convert.Parameter)}, {(convert.Style == null ? "NULL" : Emit(convert.Style))})";
            case LeftFunctionCall left:
                return $"TSQL_LEFT({string.Join(", ", left.Parameters.Select(Emit))})";
            case RightFunctionCall right:
                return $"TSQL_RIGHT({string.Join(", ", right.Parameters.Select(Emit))})";
            case IIfCall iif:
                return $"(CASE WHEN {Emit(iif.Predicate)} THEN {Emit(iif.ThenExpression)} ELSE {Emit(iif.ElseExpression)} END)";
            case ParameterlessCall call:
                // Every parameterless call other than CURRENT_TIMESTAMP yields the same session
                // user, where SQL Server tells the login name (SYSTEM_USER) from the database user
                // name (CURRENT_USER, SESSION_USER, USER).
                return call.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "GETDATE()" : Literal(session.User);
            case GlobalVariableExpression global:
                return Literal(session.GlobalVariable(global.Name, scope));
            case BooleanComparisonExpression comparison:
                return Comparison(comparison, comparison.FirstExpression, comparison.SecondExpression);
            case BooleanTernaryExpression between:
                return Comparison(between, between.FirstExpression, between.SecondExpression, between.ThirdExpression);
            case BinaryExpression binary:
                return $"{(binary.BinaryExpressionType == BinaryExpressionType.Add ? "TSQL_ADD" : "TSQL_DIVIDE")}({Emit(binary.FirstExpression)}, {Emit(binary.SecondExpression)})";
            case FunctionCall call when DatePartFunctions.Contains(call.FunctionName.Value):
                var part = call.Parameters[0] switch
                {
                    IdentifierLiteral identifier => Literal(identifier.Value),
                    ColumnReferenceExpression column => Literal(column.MultiPartIdentifier.Identifiers.Last().Value),
                    var other => Emit(other),
                };
                return $"{call.FunctionName.Value}({string.Join(", ", call.Parameters.Skip(1).Select(Emit).Prepend(part))})";
            case FunctionCall call when call.FunctionName.Value.Equals("ISNULL", StringComparison.OrdinalIgnoreCase):
                return $"TSQL_ISNULL({string.Join(", ", call.Parameters.Select(Emit))})";
            case FunctionCall call when call.FunctionName.Value.Equals("COUNT_BIG", StringComparison.OrdinalIgnoreCase):
                return "COUNT(" + (call.Parameters.Count == 0 ? "*" : (call.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + Emit(call.Parameters[0])) + ")";
            case FunctionCall call:
                return Literal(session.SessionFunction(call.FunctionName.Value, call.Parameters.Select(p => session.Evaluate(p, scope)).ToArray(), scope));
        }
        return Emit(fragment);
    }

    string Query(QuerySpecification query)
    {
        var text = new System.Text.StringBuilder("SELECT ");
        if (query.UniqueRowFilter == UniqueRowFilter.Distinct) text.Append("DISTINCT ");
        text.Append(string.Join(", ", query.SelectElements.Select(e => e is SelectSetVariable set ? Emit(set.Expression) : Emit(e))));
        foreach (var part in new TSqlFragment[] { query.FromClause, query.WhereClause, query.GroupByClause, query.HavingClause, query.OrderByClause })
            if (part != null) text.Append(' ').Append(Emit(part));
        // TOP becomes a plain LIMIT, so TOP ... PERCENT and WITH TIES are not honoured as they are
        // in SQL Server.
        if (query.TopRowFilter != null) text.Append(" LIMIT ").Append(Emit(query.TopRowFilter.Expression));
        else if (query.OffsetClause != null) text.Append(" LIMIT ").Append(query.OffsetClause.FetchExpression == null ? "-1" : Emit(query.OffsetClause.FetchExpression));
        if (query.OffsetClause != null) text.Append(" OFFSET ").Append(Emit(query.OffsetClause.OffsetExpression));
        return text.ToString();
    }

    string TableSource(NamedTableReference table)
    {
        string name = TableName(table.SchemaObject, out string defaultAlias);
        string alias = table.Alias?.Value ?? defaultAlias;
        return alias != null ? $"{name} AS {Quote(alias)}" : name;
    }

    /// <summary>The SQLite name of a table: temporary tables, system views made from the catalog, other databases.</summary>
    public string TableName(SchemaObjectName name, out string defaultAlias)
    {
        string table = name.BaseIdentifier.Value, schema = name.SchemaIdentifier?.Value, database = name.DatabaseIdentifier?.Value;
        defaultAlias = null;
        if (table.StartsWith('#')) return "temp." + Quote(table);
        var system = session.SystemView(database, schema, table);
        if (system != null)
        {
            defaultAlias = table;
            return system;
        }
        if (database != null && !database.Equals(session.Database, StringComparison.OrdinalIgnoreCase))
        {
            defaultAlias = table;
            return Quote(session.Attach(database)) + "." + Quote(table);
        }
        return Quote(table);
    }
}
