/*
 * Turns one filter condition on file records into SQL fragments. ToDBColumn maps a public field
 * name to a column. For filename and repo it instead maps to an expression that keeps the text
 * after the last backslash, written in Oracle or SQL Server syntax depending on dsnType. GetValues
 * builds the right-hand side. It gives a parenthesised list when eq or neq have several values,
 * and rewrites the operator to in or notin in that case. Otherwise it gives a single literal. Enum
 * fields are written as numbers, and quotes in string literals are doubled.
 */
using System;
using System.Globalization;
using System.Linq;

namespace CalneZo
{
    public class TRF_FIC_Filter : IRapiFilter
    {
        public override void Validate(FilterCondition condition)
        {
        }

        private readonly String[] opEqual = { "eq", "neq" };

        /// <summary>
        /// Operators whose single value is accepted even if it is not numeric. GetValues requires a
        /// numeric literal for any other operator that is not eq or neq.
        /// </summary>
        private readonly String[] opPattern = { "contains", "startswith", "endswith", "isnull", "isnotnull" };

        private static bool IsNumericLiteral(string value)
        {
            decimal number;
            // Allows an optional sign and decimal point in the invariant culture, so "-12.5"
            // passes, while "1e3", "1,000" and values with spaces fail.
            return value != null && decimal.TryParse(value, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out number);
        }

        /// <summary>
        /// Field names are matched exactly and case-sensitively.
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            string _toDBColumn = String.Empty;

            switch (condition.field)
            {
                case "id":
                    _toDBColumn = "F.ID_FIC";
                    break;

                case "mode":
                    _toDBColumn = "F.MODEFIC";
                    break;

                case "dir":
                    _toDBColumn = "F.ACCESFIC";
                    break;

                case "entitycode":
                    _toDBColumn = "F.VPNAMEFIC";
                    break;

                case "protocol":
                    _toDBColumn = "F.TYPE_PTC";
                    break;

                case "servicecode":
                    _toDBColumn = "F.VXNAMEFIC";
                    break;

                case "clientcode":
                    _toDBColumn = "F.VCNAMEFIC";
                    break;

                case "credate":
                    _toDBColumn = "F.DATETIMECRE";
                    break;

                case "lastaccess":
                    _toDBColumn = "F.DATETIMEACC";
                    break;

                case "session":
                    _toDBColumn = "F.NUMSESSION";
                    break;

                case "req":
                    _toDBColumn = "F.NUMREQINT";
                    break;

                case "externalreference":
                    _toDBColumn = "F.NUMREQEX";
                    break;

                case "ackcount":
                    _toDBColumn = "F.NBRACCACK";
                    break;

                case "nackcount":
                    _toDBColumn = "F.NBRACCNAK";
                    break;

                case "filename":
                    // Keeps the part of the path after the last backslash; repo below does the
                    // same with another column. On SQL Server, reversing the string locates that
                    // backslash. In both forms a value without a backslash is returned whole.
                    _toDBColumn = dsnType == DsnType.Oracle ? "SUBSTR(F.NOMFICORG,(INSTR(F.NOMFICORG,'\\',-1,1)+1),length(F.NOMFICORG))" : "RIGHT(F.NOMFICORG,CASE WHEN CHARINDEX('\\',REVERSE(F.NOMFICORG)) = 0 THEN LEN(F.NOMFICORG) ELSE CHARINDEX('\\',REVERSE(F.NOMFICORG))-1 END)";
                    break;

                case "repo":
                    _toDBColumn = dsnType == DsnType.Oracle ? "SUBSTR(F.NOMFICDEP,(INSTR(F.NOMFICDEP,'\\',-1,1)+1),length(F.NOMFICDEP))" : "RIGHT(F.NOMFICDEP,CASE WHEN CHARINDEX('\\',REVERSE(F.NOMFICDEP)) = 0 THEN LEN(F.NOMFICDEP) ELSE CHARINDEX('\\',REVERSE(F.NOMFICDEP))-1 END)";
                    break;

                case "aliasfic":
                    _toDBColumn = "F.ALIASFIC";
                    break;
                case "origin":
                    _toDBColumn = "F.OVPNAMEFIC";
                    break;
                // Unlike the other fields, fid maps to a column name without the F. alias.
                case "fid":
                    _toDBColumn = "ORDERID";
                    break;
            }
            // An unknown field name throws, with the field name as the message.
            if (String.IsNullOrEmpty(_toDBColumn))
            {
                throw new Exception(condition.field);
            }
            return _toDBColumn;
        }

        public override string GetValues(FilterCondition condition)
        {
            string _getValues = String.Empty;

            // Several values with eq or neq become an IN or NOT IN list. condition.op is rewritten
            // in place, so anything that reads the condition after this call sees in or notin.
            if (condition.values.Length > 1 && (condition.op == "eq" || condition.op == "neq"))
            {
                switch (condition.op)
                {
                    case "eq":
                        condition.op = "in";
                        break;
                    case "neq":
                        condition.op = "notin";
                        break;
                }
                // For protocol, mode and dir, each value is parsed as the enum ignoring case and
                // written as its number, giving "(n1,n2)". Any name that does not parse throws,
                // with that value as the message.
                if (condition.field == "protocol")
                {
                    _getValues = "(";
                    Protocol protocol;
                    // first suppresses the comma before the first number.
                    bool first = true;
                    foreach (string value in condition.values)
                    {
                        if (Enum.TryParse(value, true, out protocol))
                        {
                            if (first)
                            {
                                first = false;
                                _getValues += String.Format("{0}", (UInt32)protocol);
                            }
                            else
                            {
                                _getValues += String.Format(",{0}", (UInt32)protocol);
                            }
                        }
                        else
                        {
                            throw new Exception(value);
                        }
                    }
                    _getValues += ")";
                }
                else if (condition.field == "mode")
                {
                    _getValues = "(";
                    HstMode mode;
                    bool first = true;
                    foreach (string value in condition.values)
                    {
                        if (Enum.TryParse(value, true, out mode))
                        {
                            if (first)
                            {
                                first = false;
                                _getValues += String.Format("{0}", (UInt32)mode);
                            }
                            else
                            {
                                _getValues += String.Format(",{0}", (UInt32)mode);
                            }
                        }
                        else
                        {
                            throw new Exception(value);
                        }
                    }
                    _getValues += ")";
                }
                else if (condition.field == "dir")
                {
                    _getValues = "(";
                    HstDirection dir;
                    bool first = true;
                    foreach (string value in condition.values)
                    {
                        if (Enum.TryParse(value, true, out dir))
                        {
                            if (first)
                            {
                                first = false;
                                _getValues += String.Format("{0}", (UInt32)dir);
                            }
                            else
                            {
                                _getValues += String.Format(",{0}", (UInt32)dir);
                            }
                        }
                        else
                        {
                            throw new Exception(value);
                        }
                    }
                    _getValues += ")";
                }
                else
                {
                    // Other fields are quoted, with single quotes doubled: values x and it's give
                    // ('x','it''s').
                    String[] scrubbedValues = new String[condition.values.Length];
                    int idx = 0;
                    foreach (string curval in condition.values)
                    {
                        scrubbedValues[idx++] = curval.Replace("'", "''");
                    }
                    _getValues = String.Format("('{0}')", String.Join("','", scrubbedValues));
                }
            }
            else
            {
                // A single enum value that fails to parse leaves the result empty instead of
                // throwing.
                if (condition.field == "protocol")
                {
                    Protocol protocol;
                    if (Enum.TryParse(condition.values[0], true, out protocol))
                    {
                        _getValues = String.Format("{0}", (UInt32)protocol);
                    }
                }
                else if (condition.field == "dir")
                {
                    HstDirection dir;
                    if (Enum.TryParse(condition.values[0], true, out dir))
                    {
                        _getValues = String.Format("{0}", (UInt32)dir);
                    }
                }
                else if (condition.field == "mode")
                {
                    HstMode mode;
                    if (Enum.TryParse(condition.values[0], true, out mode))
                    {
                        _getValues = String.Format("{0}", (UInt32)mode);
                    }
                }
                else if (condition.field == "credate" || condition.field == "lastaccess")
                {
                    // eq goes through GetIncludedDateValue. Any other operator converts the single
                    // value with ToDateTime and ToSqlFormattedDate, and any failure there is
                    // rethrown with the field name.
                    if (condition.op == "eq")
                    {
                        _getValues = GetIncludedDateValue(condition);
                    }
                    else
                    {
                        try
                        {
                            _getValues = ToSqlFormattedDate(condition.values[0].ToDateTime(), false);
                        }
                        catch
                        {
                            throw new Exception(condition.field);
                        }
                    }
                }
                else
                {
                    if ((condition.op == "eq" || condition.op == "neq"))
                    {
                        // The literal null is written unquoted so that it stays SQL NULL. Any
                        // other value is quoted, with single quotes doubled.
                        _getValues = condition.values[0] != "null"
                            ? String.Format("'{0}'", condition.values[0].Replace("'", "''"))
                            : String.Format("{0}", condition.values[0]);
                    }
                    else
                    {
                        // For other operators the value is written without quotes. Pattern
                        // operators accept any text, while operators such as gt need a numeric
                        // literal or the field name is thrown. Single quotes are still doubled.
                        if (!opPattern.Contains(condition.op) && !IsNumericLiteral(condition.values[0]))
                        {
                            throw new Exception(condition.field);
                        }
                        _getValues = String.Format("{0}", condition.values[0].Replace("'", "''"));
                    }
                }
            }
            return _getValues;
        }
    }
}
