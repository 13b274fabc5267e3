// Stand-in for SQL Server: rewrites the T-SQL forms that the project's own SQL uses into MariaDB's.
// Add a form only when a statement of the code needs it.
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

static class TSql
{
    // An operand of + is a literal, a name or a variable (not a function's name); a chain with a literal is text.
    const string Literal = @"N?'(?:[^']|'')*'", Operand = "(?:" + Literal + @"|(?>[\w.@`]+)(?!\s*\())", Plus = @"\s*\+\s*";
    const string Version = "'Microsoft SQL Server 2008 (SP4) - 10.0.6000.29 (X64) (stand-in on MariaDB)'";

    static readonly Regex Forms = new(
        $@"(?<concat>(?:{Operand}{Plus})+{Literal}(?:{Plus}{Operand})*|{Literal}(?:{Plus}{Operand})+)|{Literal}|\[(?<name>[^\]]*)\]" +
        @"|\bTOP\s*\(?\s*(?<top>\d+)\s*\)?|\bGETDATE\s*\(\s*\)|\bISNULL\s*\(|@@VERSION\b",
        RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

    public static string Rewrite(string sql)
    {
        string top = null;
        // EXEC dbo.name @a, @b  (a procedure called from a text command)
        sql = Regex.Replace(sql, @"^\s*EXEC(?:UTE)?\s+(?:dbo\.)?(\w+)\s*(.*?)\s*$", "CALL $1($2)", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        sql = Forms.Replace(sql, m =>
        {
            var v = m.Value;
            if (m.Groups["concat"].Success) // a + 'text' + b
                return $"CONCAT({string.Join(", ", Regex.Matches(v, Operand).Select(o => Rewrite(o.Value)))})";
            if (m.Groups["name"].Success) return $"`{m.Groups["name"].Value}`";
            if (m.Groups["top"].Success) { top = m.Groups["top"].Value; return ""; }
            return char.ToUpperInvariant(v[0]) switch
            {
                'N' or '\'' => v.TrimStart('N', 'n').Replace(@"\", @"\\"), // N'text'; a backslash is no escape
                'G' => "NOW(3)",        // GETDATE()
                'I' => "IFNULL(",       // ISNULL(
                _ => Version,           // @@VERSION
            };
        });
        return top == null ? sql : sql.TrimEnd().TrimEnd(';') + " LIMIT " + top;
    }
}
