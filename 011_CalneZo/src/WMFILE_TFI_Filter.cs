/*
 * Turns REST filter conditions on file records into pieces of SQL. Validate checks raw values for
 * a few fields, ToDBColumn picks the column or column expression for a field, and GetValues
 * renders the value text: it quotes and escapes strings, maps status and state names to integers,
 * and turns dates into day numbers or formatted SQL dates. Both GetValues and ToDBColumn rewrite
 * condition.op in place, so whatever emits the operator has to read it after both calls.
 * ToDBColumn must also run after GetValues for a "jul" operator to become "gte" on the raw
 * day-number column. dsnType chooses Oracle or SQL Server syntax for the date column expressions.
 */
using System;

namespace CalneZo
{
    /// <summary>
    /// Class used to filter on wmfile_tfi file. Converts IRest filter fields to database field
    /// </summary>
    public class WMFILE_TFI_Filter : IRapiFilter
    {
        /// <summary>
        /// Checks only entitycode, servicecode, clientcode and externalreference; every other field
        /// returns without any check. Regex failures surface as the ValidationException thrown by
        /// RegularExpressionAttribute.Validate, while the length check throws a plain Exception
        /// carrying the field name.
        /// </summary>
        public override void Validate(FilterCondition condition)
        {
            string f = condition.field;
            // The nested conditions send entitycode and servicecode to the else branch, and
            // externalreference and every unlisted field to an early return. Only clientcode
            // reaches the check after the if.
            if (f != "entitycode" && f != "servicecode")
            {
                if (f != "clientcode")
                {
                    if (f == "externalreference")
                    {
                        foreach (string ss in condition.values)
                        {
                            if (ss.Length > 128)
                            {
                                throw new Exception(condition.field);
                            }
                        }
                        return;
                    }
                    return;
                }
            }
            else
            {
                // RegularExpressionAttribute requires the match to cover the whole string, so the
                // alternation acts like ^(\$AA\$|[a-zA-Z0-9_]{1,8})$ and a value such as "x$AA$"
                // is rejected.
                System.ComponentModel.DataAnnotations.RegularExpressionAttribute re = new System.ComponentModel.DataAnnotations.RegularExpressionAttribute("\\$AA\\$|^[a-zA-Z0-9_]{1,8}$");
                foreach (string ss in condition.values)
                {
                    re.Validate(ss, condition.field);
                }
                return;
            }
            // clientcode accepts any 1 to 8 characters, matching the rule used by
            // S_TFI_FilterConditionListAttribute.
            System.ComponentModel.DataAnnotations.RegularExpressionAttribute re_ = new System.ComponentModel.DataAnnotations.RegularExpressionAttribute("^.{1,8}$");
            foreach (string ss in condition.values)
            {
                re_.Validate(ss, condition.field);
            }
        }

        /// <summary>
        /// Parses the name ignoring case into FileStatus and returns the number carried in each
        /// member's name: "com2" gives 2 and "sign11005" gives 11005. Text that does not parse
        /// throws an Exception carrying that text. A parsed value outside the listed members, such
        /// as a numeric string, reaches the default case and throws "unknown status".
        /// </summary>
        public static int FromStatus(string str)
        {
            int intStatus = 0;
            if (!Enum.TryParse(str, true, out FileStatus status))
            {
                throw new Exception(str);
            }
            switch (status)
            {
                case FileStatus.Com0:
                    intStatus = 0;
                    break;
                case FileStatus.Com2:
                    intStatus = 2;
                    break;
                case FileStatus.Com3:
                    intStatus = 3;
                    break;
                case FileStatus.Sign11000:
                    intStatus = 11000;
                    break;
                case FileStatus.Sign11001:
                    intStatus = 11001;
                    break;
                case FileStatus.Sign11002:
                    intStatus = 11002;
                    break;
                case FileStatus.Sign11003:
                    intStatus = 11003;
                    break;
                case FileStatus.Sign11004:
                    intStatus = 11004;
                    break;
                case FileStatus.Sign11005:
                    intStatus = 11005;
                    break;
                case FileStatus.Sign11006:
                    intStatus = 11006;
                    break;
                case FileStatus.Sign11007:
                    intStatus = 11007;
                    break;
                case FileStatus.Sign11008:
                    intStatus = 11008;
                    break;
                case FileStatus.Sign11009:
                    intStatus = 11009;
                    break;
                case FileStatus.Sign11010:
                    intStatus = 11010;
                    break;
                case FileStatus.Sign11011:
                    intStatus = 11011;
                    break;
                case FileStatus.Sign11012:
                    intStatus = 11012;
                    break;
                case FileStatus.Sign11013:
                    intStatus = 11013;
                    break;
                case FileStatus.Sign11014:
                    intStatus = 11014;
                    break;
                case FileStatus.Sign11015:
                    intStatus = 11015;
                    break;
                case FileStatus.Sign11016:
                    intStatus = 11016;
                    break;
                case FileStatus.Sign11017:
                    intStatus = 11017;
                    break;
                case FileStatus.Sign11018:
                    intStatus = 11018;
                    break;
                case FileStatus.Sign11019:
                    intStatus = 11019;
                    break;
                case FileStatus.Sign11020:
                    intStatus = 11020;
                    break;
                case FileStatus.Sign11021:
                    intStatus = 11021;
                    break;
                case FileStatus.Sign11022:
                    intStatus = 11022;
                    break;
                case FileStatus.Sign11023:
                    intStatus = 11023;
                    break;
                case FileStatus.Sign11024:
                    intStatus = 11024;
                    break;
                case FileStatus.Sign11025:
                    intStatus = 11025;
                    break;
                case FileStatus.Sign11026:
                    intStatus = 11026;
                    break;
                case FileStatus.Sign11027:
                    intStatus = 11027;
                    break;
                case FileStatus.Sign11028:
                    intStatus = 11028;
                    break;
                case FileStatus.Sign11029:
                    intStatus = 11029;
                    break;
                case FileStatus.Sign11030:
                    intStatus = 11030;
                    break;
                case FileStatus.Sign11031:
                    intStatus = 11031;
                    break;
                case FileStatus.Sign11032:
                    intStatus = 11032;
                    break;
                case FileStatus.Sign11033:
                    intStatus = 11033;
                    break;
                case FileStatus.Sign11034:
                    intStatus = 11034;
                    break;
                case FileStatus.Sign11035:
                    intStatus = 11035;
                    break;
                case FileStatus.Sign11036:
                    intStatus = 11036;
                    break;
                case FileStatus.Sign11037:
                    intStatus = 11037;
                    break;
                case FileStatus.Sign11038:
                    intStatus = 11038;
                    break;
                case FileStatus.Sign11039:
                    intStatus = 11039;
                    break;
                case FileStatus.Sign11040:
                    intStatus = 11040;
                    break;
                case FileStatus.Sign11041:
                    intStatus = 11041;
                    break;
                case FileStatus.Sign11042:
                    intStatus = 11042;
                    break;
                case FileStatus.Sign11043:
                    intStatus = 11043;
                    break;
                case FileStatus.Sign11044:
                    intStatus = 11044;
                    break;
                case FileStatus.Sign11045:
                    intStatus = 11045;
                    break;
                case FileStatus.Sign11046:
                    intStatus = 11046;
                    break;
                case FileStatus.Sign11047:
                    intStatus = 11047;
                    break;
                case FileStatus.Sign11048:
                    intStatus = 11048;
                    break;
                case FileStatus.Sign11049:
                    intStatus = 11049;
                    break;
                default:
                    throw new Exception("unknown status");
            }
            return intStatus;
        }

        /// <summary>
        /// Maps an order state name, ignoring case, to a distinct power of two: added 1, prepared
        /// 2, allrefused 4, allrejected 8, archived 16, signed 32, antifraud 64. GetValues uses the
        /// antifraud code for cntrstate. Unknown names throw just as in FromStatus.
        /// </summary>
        public static int FromState(string str)
        {
            int intState = 0;
            if (!Enum.TryParse(str, true, out StatusOrderState status))
            {
                throw new Exception(str);
            }
            switch (status)
            {
                case StatusOrderState.added:
                    intState = 1;
                    break;
                case StatusOrderState.prepared:
                    intState = 2;
                    break;
                case StatusOrderState.archived:
                    intState = 16;
                    break;
                case StatusOrderState.signed:
                    intState = 32;
                    break;
                case StatusOrderState.antifraud:
                    intState = 64;
                    break;
                case StatusOrderState.allrefused:
                    intState = 4;
                    break;
                case StatusOrderState.allrejected:
                    intState = 8;
                    break;
                default:
                    throw new Exception("unknown state");
            }

            return intState;
        }

        /// <summary>
        /// Builds a SQL expression that turns a day-number column, plus an optional seconds column,
        /// into a date. It subtracts 2440588 and adds the remainder as days to 1970-01-01, so a
        /// stored 2440589 becomes 1970-01-02.
        /// </summary>
        public string ToSqlJulianColumn(string datecol, string timecol = null)
        {
            string strDBCol = string.Empty;
            if (dsnType == DsnType.Oracle)
            {
                // Oracle date arithmetic counts in days, so each second adds 1/86400 of a day; a
                // time column value of 3600 adds one hour.
                string strDateTime2 = timecol != null ? string.Format("+(1/86400*{0})", timecol) : string.Empty;
                strDBCol = string.Format("(TO_DATE('19700101','YYYYMMDD')+({0}-2440588){1})", datecol, strDateTime2);
            }
            else
            {
                // On SQL Server, DATEADD(SECOND,t,0) gives t seconds past the zero datetime, which
                // is added onto the day. The expression starts with "datecol<>0 AND", so a zero
                // day number can never match.
                string strDateTime2 = timecol != null ? string.Format("+DATEADD(SECOND,{0},0)", timecol) : string.Empty;
                strDBCol = string.Format("{0}<>0 AND(DATEADD(DAY,{0}-2440588,'19700101'){1})", datecol, strDateTime2);
            }
            return strDBCol;
        }

        /// <summary>
        /// Maps the REST field name to a qualified column. The three code columns are wrapped in
        /// RTRIM so trailing spaces in stored values don't affect comparisons with trimmed input.
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            string strDBCol = string.Empty;
            switch (condition.field)
            {
                case "id":
                    strDBCol = "WMFILE.REFTFI";
                    break;
                case "previousreference":
                    strDBCol = "T.REFANT_TFI";
                    break;
                case "entitycode":
                    strDBCol = "RTRIM(WMFILE.VPNAME)";
                    break;
                case "protocol":
                    strDBCol = "WMFILE.TYPEPTC";
                    break;
                case "servicecode":
                    strDBCol = "RTRIM(WMFILE.VXNAME)";
                    break;
                case "clientcode":
                    strDBCol = "RTRIM(WMFILE.VCNAME)";
                    break;
                case "vtotamount":
                    strDBCol = "WMFILE.AMOUNT";
                    break;
                case "externalreference":
                    strDBCol = "WMFILE.REFEXT";
                    break;
                case "vexecutiondate":
                    // "jul" is set by GetValues for relative date keywords. Here it becomes gte
                    // against the raw day-number column, so "thisweek" means on or after that
                    // week's first day. For other operators vexecutiondate also stays raw, because
                    // GetValues renders its absolute dates as day numbers too.
                    if (condition.op == "jul")
                    {
                        condition.op = "gte";
                        strDBCol = "S_TFI.DATEEXEC_TFI";
                    }
                    else
                    {
                        strDBCol = "S_TFI.DATEEXEC_TFI";
                    }
                    break;
                case "statusdate":
                    strDBCol = "WMFILE.STATUS_DATE";
                    break;
                case "adddate":
                    if (condition.op == "jul")
                    {
                        strDBCol = "T.PRED_TFI";
                        condition.op = "gte";
                    }
                    else
                    {
                        // For absolute dates, adddate and prepadate are compared as real SQL dates
                        // built by ToSqlJulianColumn, against the ToSqlFormattedDate text produced
                        // by GetValues.
                        strDBCol = ToSqlJulianColumn("T.PRED_TFI", "T.PRET_TFI");
                    }
                    break;
                case "prepadate":
                    if (condition.op == "jul")
                    {
                        strDBCol = "T.PRD_TFI";
                        condition.op = "gte";
                    }
                    else
                    {
                        strDBCol = ToSqlJulianColumn("T.PRD_TFI", "T.PRT_TFI");
                    }
                    break;
                case "filename":
                    strDBCol = "T.FILN_TFI";
                    break;
                case "holdercodelock":
                    strDBCol = "T.USRLCK_TFI";
                    break;
                case "withrejects":
                    strDBCol = "T.REJET_TFI";
                    break;
                case "withrefusals":
                    strDBCol = "T.REFUS_TFI";
                    break;
                case "isinternalsignature":
                    strDBCol = "T.SIGNINT_TFI";
                    break;
                case "islocked":
                // Both fields read LOCKTYPE_TFI. GetValues turns islocked into a comparison with
                // 0, while locktype compares the stored value directly.
                case "locktype":
                    strDBCol = "T.LOCKTYPE_TFI";
                    break;
                case "cntrstate":
                    strDBCol = "T.CNTR_TFI";
                    break;
                case "status":
                    strDBCol = "WMFILE.STATUS";
                    break;
                case "secprottype":
                    strDBCol = "T.ISA_TFI";
                    break;
            }

            // Any field without a case above leaves the string empty and throws an Exception
            // carrying the field name.
            if (string.IsNullOrEmpty(strDBCol))
            {
                throw new Exception(condition.field);
            }

            return strDBCol;
        }

        private readonly string[] opEqual = new string[] { "eq", "neq" };

        /// <summary>
        /// Returns the value text placed after the operator. Two or more values with eq or neq
        /// become a parenthesised list, and the operator becomes in or notin. Every other
        /// combination uses only values[0]. Several branches rewrite condition.op. A branch whose
        /// value it does not recognise returns an empty string.
        /// </summary>
        public override string GetValues(FilterCondition condition)
        {
            string str = string.Empty;

            // The list form needs both more than one value and eq or neq. With two values and
            // "gt", control falls through and only the first value is rendered.
            if (condition.values.Length > 1)
            {
                if (condition.op == "eq" || condition.op == "neq")
                {
                    if (condition.op == "eq")
                    {
                        condition.op = "in";
                    }
                    else if (condition.op == "neq")
                    {
                        condition.op = "notin";
                    }
                    switch (condition.field)
                    {
                        // Each protocol name becomes its enum value written as an unsigned number,
                        // joined as "(n1,n2)". A name that fails to parse throws an Exception
                        // carrying that name; secprottype below works the same way.
                        case "protocol":
                            {
                                str = "(";
                                bool first = true;
                                foreach (string strVal in condition.values)
                                {
                                    if (Enum.TryParse(strVal, true, out SignatureProtocol protocol))
                                    {
                                        if (first)
                                        {
                                            first = false;
                                            str += string.Format("{0}", (uint)protocol);
                                        }
                                        else
                                        {
                                            str += string.Format(",{0}", (uint)protocol);
                                        }
                                    }
                                    else
                                    {
                                        throw new Exception(strVal);
                                    }
                                }
                                str += ")";
                            }

                            break;

                        case "secprottype":
                            {
                                str = "(";
                                bool first = true;
                                foreach (string strVal in condition.values)
                                {
                                    if (Enum.TryParse(strVal, true, out SignatureSecurityProtocol protocol))
                                    {
                                        if (first)
                                        {
                                            first = false;
                                            str += string.Format("{0}", (uint)protocol);
                                        }
                                        else
                                        {
                                            str += string.Format(",{0}", (uint)protocol);
                                        }
                                    }
                                    else
                                    {
                                        throw new Exception(strVal);
                                    }
                                }
                                str += ")";
                            }

                            break;

                        // Status names go through FromStatus, so ["com2","sign11000"] renders as
                        // "(2,11000)". An unknown name throws from there.
                        case "status":
                            {
                                bool first = true;
                                str = "(";
                                foreach (string strVal in condition.values)
                                {
                                    int intState = FromStatus(strVal);
                                    if (first)
                                    {
                                        first = false;
                                        str += string.Format("{0}", intState);
                                    }
                                    else
                                    {
                                        str += string.Format(",{0}", intState);
                                    }
                                }

                                str += ")";
                            }

                            break;
                        default:
                            {
                                // Any other field gets each value quoted with inner single quotes
                                // doubled, so ["a","b'c"] renders as ('a','b''c').
                                string[] sval = new string[condition.values.Length];
                                int i = 0;
                                foreach (string strVal in condition.values)
                                {
                                    sval[i++] = strVal.Replace("'", "''");
                                }

                                str = string.Format("('{0}')", string.Join("','", sval));
                            }

                            break;
                    }

                    return str;
                }
            }

            // A single protocol or secprottype name that fails to parse leaves the result empty
            // instead of throwing.
            if (condition.field == "protocol")
            {
                if (Enum.TryParse(condition.values[0], true, out SignatureProtocol protocol))
                {
                    str = string.Format("{0}", (uint)protocol);
                }
            }
            else if (condition.field == "secprottype")
            {
                if (Enum.TryParse(condition.values[0], true, out SignatureSecurityProtocol protocol))
                {
                    str = string.Format("{0}", (uint)protocol);
                }
            }
            else if (condition.field == "vtotamount")
            {
                // The amount is parsed first with the culture named by m_language and then with
                // the invariant culture. It is written back in invariant form, so a comma decimal
                // separator comes out as a dot. A U+202F narrow no-break space is replaced by a
                // plain space before parsing. Blank input gives "0", and text neither culture
                // accepts throws "Invalid number".
                System.Globalization.NumberStyles styles = System.Globalization.NumberStyles.Number;
                System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo(m_language);
                string strAmount = condition.values[0].Trim().Replace('\u202f', ' ');
                if (strAmount == string.Empty)
                {
                    str = "0";
                }
                else if (decimal.TryParse(strAmount, styles, culture, out decimal res))
                {
                    str = res.ToString(System.Globalization.CultureInfo.InvariantCulture);
                }
                else
                {
                    if (decimal.TryParse(strAmount, styles, System.Globalization.CultureInfo.InvariantCulture, out res))
                    {
                        str = res.ToString(System.Globalization.CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        throw new Exception("Invalid number");
                    }
                }
            }
            else if (condition.field == "cntrstate")
            {
                // cntrstate compares against the antifraud state code, 64, and the value "false"
                // inverts the operator: eq false becomes neq 64, and neq false becomes eq 64.
                // Values other than true or false, or other operators, leave the result empty.
                string val = condition.values[0];
                if (condition.op == "eq")
                {
                    if (val.Equals("true", StringComparison.InvariantCultureIgnoreCase) || val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        str = string.Format("{0}", FromState("antifraud"));
                        if (val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                        {
                            condition.op = "neq";
                        }
                    }
                }
                else if (condition.op == "neq")
                {
                    if (val.Equals("true", StringComparison.InvariantCultureIgnoreCase) || val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        str = string.Format("{0}", FromState("antifraud"));
                        if (val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                        {
                            condition.op = "eq";
                        }
                    }
                }
            }
            else if (condition.field == "status")
            {
                str = string.Format("{0}", FromStatus(condition.values[0]));
            }
            else if (condition.field == "statusdate")
            {
                // statusdate with eq uses GetIncludedDateValue. Other operators parse values[0]
                // with ToDateTime and format it, and any failure there is rethrown as an Exception
                // carrying the field name.
                if (condition.op == "eq")
                {
                    str = GetIncludedDateValue(condition);
                }
                else
                {
                    try
                    {
                        str = ToSqlFormattedDate(condition.values[0].ToDateTime(), false);
                    }
                    catch
                    {
                        throw new Exception(condition.field);
                    }
                }
            }
            else if (condition.field == "vexecutiondate" || condition.field == "adddate" || condition.field == "prepadate")
            {
                // With eq, these date fields accept only the relative keywords below; any other
                // value, including an absolute date, throws. The operator becomes "jul" and the
                // value becomes a day number, which ToDBColumn later pairs with gte on the raw
                // column.
                DateTime dt = DateTime.Today;
                if (condition.op == "eq")
                {
                    condition.op = "jul";
                    switch (condition.values[0])
                    {
                        case "today":
                            str = dt.ToJulianDate().ToString();
                            break;
                        case "yesterday":
                            dt = dt.AddDays(-1);
                            str = dt.ToJulianDate().ToString();
                            break;
                        case "thisweek":
                            {
                                System.Globalization.DateTimeFormatInfo dfi = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                                dfi.Calendar.GetWeekOfYear(dt, dfi.CalendarWeekRule, dfi.FirstDayOfWeek);
                                // DayOfWeek counts Sunday as 0 through Saturday as 6, and this
                                // offset steps back to Monday. Wednesday (3) gives -((7+2)%7) =
                                // -2, Sunday gives -6, and Monday gives 0.
                                int diff = (-1 * ((7 + ((int)dt.DayOfWeek - 1)) % 7));
                                str = dt.AddDays(diff).ToJulianDate().ToString();
                            }

                            break;
                        case "thismonth":
                            // Subtracting Day-1 lands on the first of the month: day 15 goes back
                            // 14 days. thisyear does the same with DayOfYear, landing on the first
                            // day of the year.
                            str = dt.AddDays(1 - dt.Day).ToJulianDate().ToString();
                            break;
                        case "thisyear":
                            str = dt.AddDays(1 - dt.DayOfYear).ToJulianDate().ToString();
                            break;
                        default:
                            throw new Exception(condition.field);
                    }
                }
                else
                {
                    try
                    {
                        if (condition.values[0] != null)
                        {
                            // A 10-character value is parsed as a date only; anything else must
                            // carry a time as well. A null value means today, and any parse
                            // failure is rethrown as an Exception carrying the field name.
                            if (condition.values[0].Length == 10)
                            {
                                dt = DateTime.ParseExact(condition.values[0], "yyyy-MM-dd", null);
                            }
                            else
                            {
                                dt = DateTime.ParseExact(condition.values[0], "yyyy-MM-dd HH:mm:ss", null);
                            }

                            if (condition.field == "credate")
                            {
                                dt = dt.ToUniversalTime();
                            }
                        }
                        else
                        {
                            dt = DateTime.Today;
                        }

                        // vexecutiondate is rendered as a day number because ToDBColumn leaves its
                        // column raw. The other two fields get a SQL date text to compare with the
                        // ToSqlJulianColumn expression.
                        if (condition.field == "vexecutiondate")
                        {
                            str = dt.ToJulianDate().ToString();
                        }
                        else
                        {
                            str = ToSqlFormattedDate(dt, false);
                        }
                    }
                    catch
                    {
                        throw new Exception(condition.field);
                    }
                }
            }
            else if (condition.field == "holdercodelock")
            {
                // For holdercodelock, true and false become null tests: eq true and neq false give
                // IS NOT NULL, while eq false and neq true give IS NULL. The operator is set to
                // "null" so the text is used as the whole comparison.
                if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                {
                    str = condition.op == "eq" ? "IS NOT NULL" : "IS NULL";
                    condition.op = "null";
                }
                else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                {
                    str = condition.op == "eq" ? "IS NULL" : "IS NOT NULL";
                    condition.op = "null";
                }
                else if (condition.op == "eq" || condition.op == "neq")
                {
                    // Any other holder code is quoted for eq and neq, and left unquoted but still
                    // escaped for other operators.
                    str = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
                }
                else
                {
                    str = string.Format("{0}", condition.values[0].Replace("'", "''"));
                }
            }
            else if (condition.field == "islocked")
            {
                // islocked tests LOCKTYPE_TFI against 0, where true means nonzero. eq true becomes
                // neq 0, eq false stays eq 0, neq true becomes eq 0, and neq false stays neq 0.
                // Any other value leaves the result empty.
                if (condition.op == "eq")
                {
                    if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                    {
                        condition.op = "neq";
                        str = "0";
                    }
                    else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        str = "0";
                    }
                }
                else if (condition.op == "neq")
                {
                    if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                    {
                        condition.op = "eq";
                        str = "0";
                    }
                    else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        str = "0";
                    }
                }
            }
            else if (condition.field == "withrejects" || condition.field == "withrefusals" || condition.field == "isinternalsignature" || condition.field == "isantifraudrejected")
            {
                // These flags are rendered as 1 for true and 0 for false; any other text gives an
                // empty result.
                if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                {
                    str = "1";
                }
                else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                {
                    str = "0";
                }
            }
            else if (condition.op == "eq" || condition.op == "neq")
            {
                str = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
            }
            else
            {
                str = string.Format("{0}", condition.values[0].Replace("'", "''"));
            }

            return str;
        }
    }
}
