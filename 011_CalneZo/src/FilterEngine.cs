using System;
using System.Collections.Generic;
using System.Text;

namespace CalneZo
{
    /// <summary>
    /// One condition of a request's filter list: a field name, an operator (eq, neq, gt, gte, lt,
    /// lte, contains, startswith, endswith, isnull, isnotnull, eqdate) and its values.
    /// </summary>
    public class FilterCondition
    {
        public string field { get; set; }
        public string op { get; set; }
        public string[] values { get; set; }
    }

    /// <summary>
    /// Base of the filters that turn request fields into database columns and literal values.
    /// GetValues runs before ToDBColumn, since it may rewrite the operator that ToDBColumn reads.
    /// </summary>
    public abstract class IRapiFilter
    {
        public int m_language = 1033;

        /// <summary>True: the first condition opens the WHERE clause; false: every condition begins with AND.</summary>
        public bool withWhere = false;

        protected DsnType dsnType = DsnType.SqlServer;

        protected IRapiFilter()
        {
            Enum.TryParse(MyConfig.AppSettings("DsnType"), out dsnType);
        }

        public abstract void Validate(FilterCondition condition);

        public abstract string ToDBColumn(FilterCondition condition);

        public abstract string GetValues(FilterCondition condition);

        /// <summary>A date literal of the database: the whole timestamp, or the day alone.</summary>
        public string ToSqlFormattedDate(DateTime date, bool dateOnly)
        {
            if (dsnType == DsnType.Oracle)
            {
                return dateOnly
                    ? string.Format("TO_DATE('{0:yyyy-MM-dd}','YYYY-MM-DD')", date)
                    : string.Format("TO_DATE('{0:yyyy-MM-dd HH:mm:ss}','YYYY-MM-DD HH24:MI:SS')", date);
            }
            return dateOnly
                ? string.Format("{{d '{0:yyyy-MM-dd}'}}", date)
                : string.Format("{{ts '{0:yyyy-MM-dd HH:mm:ss}'}}", date);
        }

        /// <summary>
        /// The range of a named period (today, yesterday, thisweek from Monday, thismonth, thisyear)
        /// as "start AND end" for BETWEEN; the operator becomes "between".
        /// </summary>
        public string GetIncludedDateValue(FilterCondition condition)
        {
            DateTime start = DateTime.Today;
            DateTime end = start.AddDays(1);
            switch (condition.values[0])
            {
                case "today":
                    break;
                case "yesterday":
                    start = start.AddDays(-1);
                    end = start.AddDays(1);
                    break;
                case "thisweek":
                    start = start.AddDays(-1 * ((7 + ((int)start.DayOfWeek - 1)) % 7));
                    break;
                case "thismonth":
                    start = start.AddDays(1 - start.Day);
                    break;
                case "thisyear":
                    start = start.AddDays(1 - start.DayOfYear);
                    break;
                default:
                    throw new Exception(condition.field);
            }
            condition.op = "between";
            return string.Format("{0} AND {1}", ToSqlFormattedDate(start, false), ToSqlFormattedDate(end.AddSeconds(-1), false));
        }

        /// <summary>
        /// Values of a plain column: two or more values under eq/neq become an IN / NOT IN list,
        /// eq/neq values are quoted (quotes doubled), other operators take the bare value; a field
        /// stored as a number gives its enum names to toNumber.
        /// </summary>
        protected string FormatValues(FilterCondition condition, Func<string, string> toNumber = null)
        {
            Func<string, string> quoted = v => toNumber != null ? toNumber(v) : string.Format("'{0}'", v.Replace("'", "''"));
            if (condition.values.Length > 1 && (condition.op == "eq" || condition.op == "neq"))
            {
                condition.op = condition.op == "eq" ? "in" : "notin";
                return "(" + string.Join(",", Array.ConvertAll(condition.values, v => quoted(v))) + ")";
            }
            if (toNumber != null || condition.op == "eq" || condition.op == "neq")
                return quoted(condition.values[0]);
            return condition.values[0].Replace("'", "''");
        }

        /// <summary>A date: a named period under eq, else the literal date.</summary>
        protected string FormatDate(FilterCondition condition)
        {
            if (condition.op == "eq")
                return GetIncludedDateValue(condition);
            try
            {
                return ToSqlFormattedDate(condition.values[0].ToDateTime(), false);
            }
            catch
            {
                throw new Exception(condition.field);
            }
        }

        /// <summary>The number stored for an enum name; a name that does not parse stops the filter.</summary>
        protected static string EnumNumber<T>(string value) where T : struct
        {
            if (Enum.TryParse(value, true, out T e))
                return Convert.ToInt64(e).ToString();
            throw new Exception(value);
        }

        internal DsnType DsnType { get { return dsnType; } }
    }

    /// <summary>
    /// Writes a filter list as SQL text: " WHERE a AND b " when the filter opens the clause,
    /// " AND a AND b " when it appends to one, empty when there is no condition.
    /// </summary>
    public static class DbFilterClause
    {
        public static string ToString(List<FilterCondition> conditions, IRapiFilter filter)
        {
            if (conditions == null || conditions.Count == 0)
                return string.Empty;

            var sb = new StringBuilder();
            bool first = true;
            foreach (var condition in conditions)
            {
                filter.Validate(condition);
                string op = condition.op;
                string values = (op == "isnull" || op == "isnotnull") ? null : filter.GetValues(condition);
                string column = filter.ToDBColumn(condition);
                sb.Append(first && filter.withWhere ? " WHERE " : " AND ");
                sb.Append(Condition(column, condition.op, values, filter.DsnType));
                first = false;
            }
            sb.Append(' ');
            return sb.ToString();
        }

        static string Condition(string column, string op, string values, DsnType dsnType)
        {
            switch (op)
            {
                case "eq":
                    return values == "null" ? column + " IS NULL" : column + " = " + values;
                case "neq":
                    return values == "null" ? column + " IS NOT NULL" : column + " <> " + values;
                case "gt":
                    return column + " > " + values;
                case "jul":
                case "gte":
                    return column + " >= " + values;
                case "lt":
                    return column + " < " + values;
                case "lte":
                    return column + " <= " + values;
                case "contains":
                    return column + " LIKE '%" + values + "%'";
                case "startswith":
                    return column + " LIKE '" + values + "%'";
                case "endswith":
                    return column + " LIKE '%" + values + "'";
                case "isnull":
                    return column + " IS NULL";
                case "isnotnull":
                    return column + " IS NOT NULL";
                case "in":
                    return column + " IN " + values;
                case "notin":
                    return column + " NOT IN " + values;
                case "between":
                    return column + " BETWEEN " + values;
                case "eqdate":
                    return dsnType == DsnType.Oracle
                        ? "TRUNC(" + column + ") = TRUNC(" + values + ")"
                        : "CAST(" + column + " AS DATE) = CAST(" + values + " AS DATE)";
                case "null":
                    // The filter has put the whole test (IS NULL / IS NOT NULL) in the value.
                    return column + " " + values;
                default:
                    throw new Exception(op);
            }
        }
    }
}
