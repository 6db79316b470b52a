// The T-SQL forms of the given SQL, rewritten for PostgreSQL, and no more: [Name] → "name" (objects are created
// unquoted, so lowercase), #Name → name (CREATE TABLE #Name → CREATE TEMP TABLE name), ISNULL( → COALESCE(,
// GETDATE() → LOCALTIMESTAMP, CONVERT(varchar(10), x, 120) → to_char(x, 'YYYY-MM-DD'), AS DATETIME → AS timestamp.
// Text inside '...', "...", $$...$$ and comments is left alone. A batch is split into statements at top-level ';'.
using System.Text;
using System.Text.RegularExpressions;

static class TSql
{
    public static List<string> Statements(string batch)
    {
        string sql = Rewrite(batch);
        var list = new List<string>();
        for (int i = 0, start = 0; ; i = Skip(sql, i))
            if (i >= sql.Length || sql[i] == ';')
            {
                if (sql[start..i].Trim() is { Length: > 0 } st) list.Add(st);
                if (i >= sql.Length) break;
                start = i + 1;
            }
        return list;
    }

    public static string Rewrite(string s)
    {
        var b = new StringBuilder();
        for (int i = 0; i < s.Length;)
        {
            char c = s[i];
            if (c == '[')
            {
                int end = s.IndexOf(']', i);
                if (end < 0) end = s.Length;
                b.Append('"').Append(s[(i + 1)..end].ToLowerInvariant()).Append('"');
                i = end + 1;
            }
            else if (c == '#' && i + 1 < s.Length && IsWord(s[i + 1]))
            {
                int end = WordEnd(s, i + 1);
                var create = Regex.Match(b.ToString(), @"\bCREATE\s+TABLE\s+$", RegexOptions.IgnoreCase);
                if (create.Success) b.Length = create.Index;
                b.Append(create.Success ? "CREATE TEMP TABLE " : "").Append(s[(i + 1)..end].ToLowerInvariant());
                i = end;
            }
            else if (IsWord(c) && !char.IsDigit(c) && (i == 0 || !IsWord(s[i - 1])))
            {
                int end = WordEnd(s, i);
                string w = s[i..end].ToUpperInvariant();
                Match m;
                if (w == "ISNULL" && Regex.IsMatch(s[end..], @"^\s*\(")) b.Append("COALESCE");
                else if (w == "GETDATE" && (m = Regex.Match(s[end..], @"^\s*\(\s*\)")).Success) { b.Append("LOCALTIMESTAMP"); end += m.Length; }
                else if (w == "DATETIME" && Regex.IsMatch(b.ToString(), @"\bAS\s+$", RegexOptions.IgnoreCase)) b.Append("timestamp");
                else if (w == "CONVERT" && (m = Regex.Match(s[end..], @"^\s*\(\s*varchar\s*\(\s*10\s*\)\s*,", RegexOptions.IgnoreCase)).Success
                    && Arg(s, end + m.Length) is var xe && Regex.Match(s[xe..], @"^,\s*120\s*\)") is { Success: true } tail)
                {
                    b.Append("to_char(").Append(Rewrite(s[(end + m.Length)..xe].Trim())).Append(", 'YYYY-MM-DD')");
                    end = xe + tail.Length;
                }
                else b.Append(s, i, end - i);
                i = end;
            }
            else
            {
                int end = Skip(s, i);
                b.Append(s, i, end - i);
                i = end;
            }
        }
        return b.ToString();
    }

    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_';

    static int WordEnd(string s, int i)
    {
        while (i < s.Length && IsWord(s[i])) i++;
        return i;
    }

    // End of the expression that starts at i: the first ',' or ')' outside parentheses.
    static int Arg(string s, int i)
    {
        for (int depth = 0; i < s.Length; i = Skip(s, i))
            if (s[i] == '(') depth++;
            else if (s[i] == ')' && depth-- == 0 || s[i] == ',' && depth == 0) break;
        return i;
    }

    // End of the literal, quoted name, bracketed name or comment that starts at i; else i + 1.
    static int Skip(string s, int i)
    {
        int End(string close, int from) { int e = s.IndexOf(close, from, StringComparison.Ordinal); return e < 0 ? s.Length : e + close.Length; }
        char c = s[i];
        if (c == '\'') { int e = i; do e = End("'", e + 1); while (e < s.Length && s[e] == '\''); return e; }
        if (c == '"') return End("\"", i + 1);
        if (c == '[') return End("]", i + 1);
        if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') return End("\n", i);
        if (c == '/' && i + 1 < s.Length && s[i + 1] == '*') return End("*/", i + 2);
        if (c == '$' && (i == 0 || !IsWord(s[i - 1])) && Regex.Match(s[i..], @"^\$\w*\$") is { Success: true } tag) return End(tag.Value, i + tag.Length);
        return i + 1;
    }
}
