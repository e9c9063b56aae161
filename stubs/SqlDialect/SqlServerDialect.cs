// Shared by the data stand-ins (stubs/ADODB and the System.Data.OleDb sources compiled into 011):
// turns the OLE DB connection strings the code reads into MySqlConnector ones for the project's
// MariaDB, and rewrites the little SQL Server syntax the project's SQL uses that MariaDB lacks.
// The defaults are the settings in db/db.env (port 3307, database/user/password "backend").
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Text.RegularExpressions;

namespace SqlDialect
{
    internal static class SqlServerDialect
    {
        internal const string Host = "127.0.0.1";
        internal const uint DefaultPort = 3307;
        internal const string DefaultDatabase = "backend";
        internal const string DefaultUser = "backend";
        internal const string DefaultPassword = "backend";

        /// <summary>OLE DB form (Provider=…;Data Source=host,port;Initial Catalog=…;User ID=…;Password=…,
        /// or Server/Database/Uid/Pwd) to a MySqlConnector connection string for this machine's MariaDB.
        /// The host is always 127.0.0.1; the port comes from DB_PORT (db/db.env) when set, else from "host,port".</summary>
        internal static string ConnectionString(string p_strOleDb, string p_strUser = "", string p_strPassword = "")
        {
            var l_oIn = new DbConnectionStringBuilder { ConnectionString = p_strOleDb ?? "" };
            string l_strSource = Get(l_oIn, "Data Source", "Server", "Address", "Addr", "Network Address") ?? "";
            uint l_uPort = DefaultPort;
            int l_iComma = l_strSource.LastIndexOf(',');
            if (l_iComma >= 0 && uint.TryParse(l_strSource.Substring(l_iComma + 1).Trim(), out uint l_uGiven)) l_uPort = l_uGiven;
            if (uint.TryParse(Environment.GetEnvironmentVariable("DB_PORT"), out uint l_uEnv)) l_uPort = l_uEnv;

            var l_oOut = new DbConnectionStringBuilder
            {
                ["Server"] = Host,
                ["Port"] = l_uPort,
                ["Database"] = Get(l_oIn, "Initial Catalog", "Database") ?? DefaultDatabase,
                ["User ID"] = !string.IsNullOrEmpty(p_strUser) ? p_strUser : Get(l_oIn, "User ID", "UID", "User") ?? DefaultUser,
                ["Password"] = !string.IsNullOrEmpty(p_strPassword) ? p_strPassword : Get(l_oIn, "Password", "PWD") ?? DefaultPassword,
                ["Allow User Variables"] = true,
                ["GUID Format"] = "None",
                ["SSL Mode"] = "None",
                // The server runs with NO_BACKSLASH_ESCAPES (scripts/db.sh): binary and text values
                // are then sent without backslash escapes, else a BLOB comes back altered.
                ["No Backslash Escapes"] = true,
            };
            return l_oOut.ConnectionString;
        }

        internal static string Provider(string p_strOleDb)
            => Get(new DbConnectionStringBuilder { ConnectionString = p_strOleDb ?? "" }, "Provider") ?? "";

        /// <summary>The "DBMS Name" the OLE DB provider named in the connection string reports.</summary>
        internal static string DbmsName(string p_strProvider)
            => p_strProvider.IndexOf("ORA", StringComparison.OrdinalIgnoreCase) >= 0 ? "Oracle" : "Microsoft SQL Server";

        private static string Get(DbConnectionStringBuilder p_oCs, params string[] p_aKeys)
        {
            foreach (string l_strKey in p_aKeys)
                if (p_oCs.TryGetValue(l_strKey, out object l_oValue) && !string.IsNullOrEmpty(Convert.ToString(l_oValue)))
                    return Convert.ToString(l_oValue);
            return null;
        }

        /// <summary>The SQL as MariaDB runs it. String literals are set aside first, so only the
        /// statement's own words are rewritten: SELECT TOP n, @@DATEFIRST, DATEPART/DATEADD with
        /// their date-part keywords, SUBSTRING from 0, the day of a date through float, FROM (VALUES …) S(col), OUTER APPLY, and the
        /// column name MOD. LEN, CHARINDEX, GETDATE and the dbo. functions are stored functions
        /// (db/schema.sql).</summary>
        internal static string Rewrite(string p_strSql)
        {
            if (string.IsNullOrEmpty(p_strSql)) return p_strSql;
            var l_lstLiterals = new List<string>();
            string l_strSql = Regex.Replace(p_strSql, "'(?:[^']|'')*'", m => { l_lstLiterals.Add(m.Value); return "\u0001" + (l_lstLiterals.Count - 1) + "\u0002"; });

            Match l_oTop = Regex.Match(l_strSql, @"^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase);
            if (l_oTop.Success)
                l_strSql = "SELECT " + l_strSql.Substring(l_oTop.Length).TrimEnd().TrimEnd(';') + " LIMIT " + l_oTop.Groups[1].Value;
            l_strSql = Regex.Replace(l_strSql, @"@@DATEFIRST\b", "7", RegexOptions.IgnoreCase);
            l_strSql = Calls(l_strSql, "DATEPART", DatePart);
            l_strSql = Calls(l_strSql, "DATEADD", DateAdd);
            l_strSql = Calls(l_strSql, "SUBSTRING", (a, before) =>
                a.Count == 3 && a[1].Trim() == "0" ? "SUBSTRING(" + a[0] + ",1,(" + a[2] + ")-1)" : null);
            l_strSql = Regex.Replace(l_strSql, @"FROM\s*\(\s*VALUES\s*(\([^()]*\)(?:\s*,\s*\([^()]*\))*)\s*\)\s*(\w+)\s*\(\s*(\w+)\s*\)", m =>
            {
                var l_lstRows = new List<string>();
                foreach (Match l_oRow in Regex.Matches(m.Groups[1].Value, @"\(([^()]*)\)")) l_lstRows.Add(l_oRow.Groups[1].Value);
                return "FROM(SELECT " + l_lstRows[0] + " AS " + m.Groups[3].Value + (l_lstRows.Count > 1 ? " UNION ALL SELECT " : "")
                    + string.Join(" UNION ALL SELECT ", l_lstRows.GetRange(1, l_lstRows.Count - 1)) + ") " + m.Groups[2].Value;
            }, RegexOptions.IgnoreCase);
            // CAST(FLOOR(CAST(d AS float)) AS datetime) is the day of d, and "day - n" is n days earlier.
            l_strSql = Regex.Replace(l_strSql, @"CAST\s*\(\s*FLOOR\s*\(\s*CAST\s*\((.+?)\s+AS\s+float\s*\)\s*\)\s*AS\s+datetime\s*\)(?:\s*-\s*(\d+))?",
                m => m.Groups[2].Success ? "(DATE(" + m.Groups[1].Value + ") - INTERVAL " + m.Groups[2].Value + " DAY)" : "DATE(" + m.Groups[1].Value + ")", RegexOptions.IgnoreCase);
            l_strSql = OuterApply(l_strSql);
            l_strSql = Regex.Replace(l_strSql, @"(?<![\w.`@])MOD\b(?!\s*\()", "`MOD`", RegexOptions.IgnoreCase);

            return Regex.Replace(l_strSql, "\u0001(\\d+)\u0002", m => l_lstLiterals[int.Parse(m.Groups[1].Value)]);
        }

        private static readonly Dictionary<string, string> s_dicDateParts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["year"] = "YEAR", ["yy"] = "YEAR", ["yyyy"] = "YEAR", ["quarter"] = "QUARTER", ["qq"] = "QUARTER", ["q"] = "QUARTER",
            ["month"] = "MONTH", ["mm"] = "MONTH", ["m"] = "MONTH", ["day"] = "DAY", ["dd"] = "DAY", ["d"] = "DAY",
            ["dayofyear"] = "DAY", ["dy"] = "DAY", ["y"] = "DAY", ["weekday"] = "DAY", ["dw"] = "DAY", ["w"] = "DAY",
            ["week"] = "WEEK", ["wk"] = "WEEK", ["ww"] = "WEEK", ["hour"] = "HOUR", ["hh"] = "HOUR",
            ["minute"] = "MINUTE", ["mi"] = "MINUTE", ["n"] = "MINUTE", ["second"] = "SECOND", ["ss"] = "SECOND", ["s"] = "SECOND",
        };

        // DATEPART(weekday, d) counts from Sunday = 1 as SQL Server does with @@DATEFIRST 7.
        private static string DatePart(List<string> p_lstArgs, string p_strBefore)
        {
            if (p_lstArgs.Count != 2 || !s_dicDateParts.TryGetValue(p_lstArgs[0].Trim(), out string l_strUnit)) return null;
            string l_strPart = p_lstArgs[0].Trim().ToLowerInvariant();
            if (l_strPart == "weekday" || l_strPart == "dw" || l_strPart == "w") return "DAYOFWEEK(" + p_lstArgs[1] + ")";
            if (l_strPart == "dayofyear" || l_strPart == "dy" || l_strPart == "y") return "DAYOFYEAR(" + p_lstArgs[1] + ")";
            return "EXTRACT(" + l_strUnit + " FROM " + p_lstArgs[1] + ")";
        }

        // DATEADD(part, n, d); "… + DATEADD(part, n, 0)" adds a span to a date, as SQL Server's date 0 does.
        private static string DateAdd(List<string> p_lstArgs, string p_strBefore)
        {
            if (p_lstArgs.Count != 3 || !s_dicDateParts.TryGetValue(p_lstArgs[0].Trim(), out string l_strUnit)) return null;
            if (p_lstArgs[2].Trim() == "0" && p_strBefore.TrimEnd().EndsWith("+"))
                return "INTERVAL (" + p_lstArgs[1] + ") " + l_strUnit;
            return "TIMESTAMPADD(" + l_strUnit + "," + p_lstArgs[1] + "," + (p_lstArgs[2].Trim() == "0" ? "'1900-01-01'" : p_lstArgs[2]) + ")";
        }

        /// <summary>Replaces each call NAME(args) (innermost first) by what p_fnRewrite makes of its
        /// top-level arguments; null keeps the call as it is.</summary>
        private static string Calls(string p_strSql, string p_strName, Func<List<string>, string, string> p_fnRewrite)
        {
            MatchCollection l_colCalls = Regex.Matches(p_strSql, @"(?<![\w.])" + p_strName + @"\s*\(", RegexOptions.IgnoreCase);
            for (int c = l_colCalls.Count - 1; c >= 0; c--)
            {
                int l_iStart = l_colCalls[c].Index, l_iOpen = l_iStart + l_colCalls[c].Length - 1;
                int l_iClose = Close(p_strSql, l_iOpen);
                if (l_iClose < 0) continue;
                string l_strNew = p_fnRewrite(Split(p_strSql.Substring(l_iOpen + 1, l_iClose - l_iOpen - 1), ","), p_strSql.Substring(0, l_iStart));
                if (l_strNew != null) p_strSql = p_strSql.Substring(0, l_iStart) + l_strNew + p_strSql.Substring(l_iClose + 1);
            }
            return p_strSql;
        }

        /// <summary>OUTER APPLY (SELECT … WHERE inner = outer.col AND …) A becomes a LEFT JOIN on a
        /// derived table: each condition tying an inner column to an alias of the outer query moves
        /// to the ON clause.</summary>
        private static string OuterApply(string p_strSql)
        {
            Match l_oApply;
            while ((l_oApply = Regex.Match(p_strSql, @"OUTER\s+APPLY\s*\(", RegexOptions.IgnoreCase)).Success)
            {
                int l_iOpen = l_oApply.Index + l_oApply.Length - 1, l_iClose = Close(p_strSql, l_iOpen);
                Match l_oAlias = Regex.Match(p_strSql.Substring(l_iClose + 1), @"^\s*(?:AS\s+)?(\w+)", RegexOptions.IgnoreCase);
                string l_strInner = p_strSql.Substring(l_iOpen + 1, l_iClose - l_iOpen - 1), l_strAlias = l_oAlias.Groups[1].Value;
                var l_lstInnerAliases = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (Match m in Regex.Matches(l_strInner, @"\b(?:FROM|JOIN)\s+\w+\s+(?:AS\s+)?(\w+)", RegexOptions.IgnoreCase)) l_lstInnerAliases.Add(m.Groups[1].Value);

                List<string> l_lstWhere = Split(l_strInner, "WHERE");
                string l_strSelect = l_lstWhere[0], l_strOn = "";
                var l_lstKeep = new List<string>();
                if (l_lstWhere.Count > 1)
                {
                    int k = 0;
                    foreach (string l_strCond in Split(l_lstWhere[l_lstWhere.Count - 1], "AND"))
                    {
                        Match l_oTie = Regex.Match(l_strCond, @"^\s*([\w.]+)\s*=\s*(\w+)\.(\w+)\s*$");
                        if (l_oTie.Success && !l_lstInnerAliases.Contains(l_oTie.Groups[2].Value))
                        {
                            k++;
                            l_strSelect = new Regex(@"\s+FROM\b", RegexOptions.IgnoreCase).Replace(l_strSelect, "," + l_oTie.Groups[1].Value + " AS APPLY_K" + k + "$0", 1);
                            l_strOn += (l_strOn.Length > 0 ? " AND " : "") + l_strAlias + ".APPLY_K" + k + "=" + l_oTie.Groups[2].Value + "." + l_oTie.Groups[3].Value;
                        }
                        else l_lstKeep.Add(l_strCond);
                    }
                }
                string l_strJoin = "LEFT JOIN (" + l_strSelect + (l_lstKeep.Count > 0 ? " WHERE " + string.Join(" AND ", l_lstKeep) : "")
                    + ") " + l_strAlias + " ON " + (l_strOn.Length > 0 ? l_strOn : "1=1");
                p_strSql = p_strSql.Substring(0, l_oApply.Index) + l_strJoin + p_strSql.Substring(l_iClose + 1 + l_oAlias.Length);
            }
            return p_strSql;
        }

        private static int Close(string p_strSql, int p_iOpen)
        {
            for (int i = p_iOpen, l_iDepth = 0; i < p_strSql.Length; i++)
            {
                if (p_strSql[i] == '(') l_iDepth++;
                else if (p_strSql[i] == ')' && --l_iDepth == 0) return i;
            }
            return -1;
        }

        /// <summary>Splits at a separator (a comma or a keyword) that is outside parentheses.</summary>
        private static List<string> Split(string p_strText, string p_strSeparator)
        {
            var l_lstParts = new List<string>();
            int l_iDepth = 0, l_iFrom = 0;
            bool l_blnWord = char.IsLetter(p_strSeparator[0]);
            for (int i = 0; i < p_strText.Length; i++)
            {
                char ch = p_strText[i];
                if (ch == '(') l_iDepth++;
                else if (ch == ')') l_iDepth--;
                else if (l_iDepth == 0 && string.Compare(p_strText, i, p_strSeparator, 0, p_strSeparator.Length, StringComparison.OrdinalIgnoreCase) == 0
                    && (!l_blnWord || ((i == 0 || !IsWordChar(p_strText[i - 1])) && (i + p_strSeparator.Length >= p_strText.Length || !IsWordChar(p_strText[i + p_strSeparator.Length])))))
                {
                    l_lstParts.Add(p_strText.Substring(l_iFrom, i - l_iFrom));
                    l_iFrom = i + p_strSeparator.Length;
                    i = l_iFrom - 1;
                }
            }
            l_lstParts.Add(p_strText.Substring(l_iFrom));
            return l_lstParts;
        }

        private static bool IsWordChar(char p_ch) => char.IsLetterOrDigit(p_ch) || p_ch == '_';
    }
}
