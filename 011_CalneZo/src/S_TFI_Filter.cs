/*
 * Translates API filter conditions on S_TFI rows into pieces of SQL text. Validate checks raw
 * values, GetValues turns the values into SQL literals, and ToDBColumn picks the column
 * expression. GetValues and ToDBColumn can both rewrite condition.op, so the operator that is
 * finally applied depends on the order they run. For a date keyword, GetValues sets op to "jul"
 * and ToDBColumn turns "jul" into "gte" on the raw day-number column. Static helpers convert
 * between order-state names and counter values, and between API and database lock-type codes.
 * AddCloison builds a rights-restriction fragment and binds its one OleDb parameter.
 */
using System;
using System.Linq;
using OleDbType = System.Data.OleDb.OleDbType;
using DataRow = System.Data.DataRow;

namespace CalneZo
{
    /// <summary>
    /// Filter for S_TFI rows. Each method works on one FilterCondition at a time and may change its
    /// op in place.
    /// </summary>
    public class S_TFI_Filter : IRapiFilter
    {
        /// <summary>
        /// Substrings accepted in the operator of a "vurgent" condition.
        /// </summary>
        readonly string[] opEqual = { "eq", "neq" };

        /// <summary>
        /// Throws on the first bad value of a known field. Fields with no case here, and ops on
        /// fields other than "vurgent", pass without checks.
        /// </summary>
        public override void Validate(FilterCondition condition)
        {
            switch (condition.field)
            {
                // ValidationAttribute.Validate throws a ValidationException that names the field
                // for any value that fails the pattern.
                case "entitycode":
                case "servicecode":
                    System.ComponentModel.DataAnnotations.RegularExpressionAttribute re;
                    // The pattern accepts 1 to 8 letters, digits or underscores, or the literal
                    // token $AA$.
                    re = new System.ComponentModel.DataAnnotations.RegularExpressionAttribute(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$");
                    foreach (var val in condition.values)
                        re.Validate(val, condition.field);
                    break;

                // Client codes may hold any characters, 1 to 8 of them. The "application" case
                // below also accepts an empty string, because its lower bound is 0.
                case "clientcode":
                    re = new System.ComponentModel.DataAnnotations.RegularExpressionAttribute(@"^.{1,8}$");
                    foreach (var val in condition.values)
                        re.Validate(val, condition.field);
                    break;

                case "application":
                    re = new System.ComponentModel.DataAnnotations.RegularExpressionAttribute(@"^.{0,8}$");
                    foreach (var val in condition.values)
                        re.Validate(val, condition.field);
                    break;

                // This is a substring test on the operator, not an equality test. Any op
                // containing "eq" passes, so "eq" and "neq" pass and "gte" throws.
                case "vurgent":
                    if (!opEqual.Any(condition.op.Contains))
                        throw new Exception(condition.field);
                    break;

                // External references are capped at 128 characters each. A longer value throws
                // with the field name as the message.
                case "externalreference":
                case "extreference0":
                case "extreference1":
                case "extreference2":
                case "extreference3":
                case "extreference4":
                case "extreference5":
                case "extreference6":
                case "extreference7":
                case "extreference8":
                case "extreference9":
                    foreach (var val in condition.values)
                        if (val.Length > 128)
                            throw new Exception(condition.field);
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Maps a stored counter value to its order state. Only 1, 2, 4, 8, 16, 32 and 64 are
        /// known, and any other value, 0 included, throws. FromState is the exact inverse, so for
        /// example 16 -&gt; archived -&gt; 16.
        /// </summary>
        public static StatusOrderState ToState(int cntr)
        {
            StatusOrderState state;
            switch (cntr)
            {
                case 1:
                    state = StatusOrderState.added;
                    break;
                case 2:
                    state = StatusOrderState.prepared;
                    break;
                case 16:
                    state = StatusOrderState.archived;
                    break;
                case 32:
                    state = StatusOrderState.signed;
                    break;
                case 64:
                    state = StatusOrderState.antifraud;
                    break;
                case 4:
                    state = StatusOrderState.allrefused;
                    break;
                case 8:
                    state = StatusOrderState.allrejected;
                    break;
                default:
                    throw new Exception("unknown state");
            }
            return state;
        }

        /// <summary>
        /// Gives the counter value for a state name, for use as a SQL literal. For example "Signed"
        /// gives 32.
        /// </summary>
        public static int FromState(string str)
        {
            StatusOrderState state;
            int cntr = 0;
            // The parse ignores case. Text that does not parse throws with the text itself as the
            // message. Text that parses to a state with no case below throws "unknown state".
            if (Enum.TryParse(str, true, out state))
            {
                switch (state)
                {
                    case StatusOrderState.added:
                        cntr = 1;
                        break;
                    case StatusOrderState.prepared:
                        cntr = 2;
                        break;
                    case StatusOrderState.archived:
                        cntr = 16;
                        break;
                    case StatusOrderState.signed:
                        cntr = 32;
                        break;
                    case StatusOrderState.antifraud:
                        cntr = 64;
                        break;
                    case StatusOrderState.allrefused:
                        cntr = 4;
                        break;
                    case StatusOrderState.allrejected:
                        cntr = 8;
                        break;
                    default:
                        throw new Exception("unknown state");
                }
            }
            else
                throw new Exception(str);

            return cntr;
        }

        /// <summary>
        /// Converts a numeric API lock-type string into the database lock code, returned as an int
        /// so it can go straight into SQL text. Non-numeric input throws "locktype".
        /// </summary>
        public static int GetDbLockType(string sLockType)
        {
            int iLockType = 0;

            if (!int.TryParse(sLockType, out iLockType))
                throw new Exception("locktype");

            DBLockType iDBLockType;
            // The parsed integer is cast without a range check. A number matching no listed
            // LockType falls through to default.
            switch ((LockType)iLockType)
            {
                case LockType.ASSIGN_ADDING:
                    iDBLockType = DBLockType.ASSIGN_ADDING;
                    break;
                case LockType.ASSIGN_WORKING:
                    iDBLockType = DBLockType.ASSIGN_WORKING;
                    break;
                case LockType.DELETE_ADDING:
                    iDBLockType = DBLockType.DELETE_ADDING;
                    break;
                case LockType.DELETE_WORKING:
                    iDBLockType = DBLockType.DELETE_WORKING;
                    break;
                case LockType.EDITION_ADDING:
                    iDBLockType = DBLockType.EDITION_ADDING;
                    break;
                case LockType.EDITION_WORKING:
                    iDBLockType = DBLockType.EDITION_WORKING;
                    break;
                case LockType.EXTRACT_ADDING:
                    iDBLockType = DBLockType.EXTRACT_ADDING;
                    break;
                case LockType.EXTRACT_WORKING:
                    iDBLockType = DBLockType.EXTRACT_WORKING;
                    break;
                case LockType.PREP_ADDING:
                    iDBLockType = DBLockType.PREP_ADDING;
                    break;
                case LockType.PREP_WORKING:
                    iDBLockType = DBLockType.PREP_WORKING;
                    break;
                case LockType.SEND_COMM_ADDING:
                    iDBLockType = DBLockType.SEND_COMM_ADDING;
                    break;
                case LockType.SEND_COMM_WORKING:
                    iDBLockType = DBLockType.SEND_COMM_WORKING;
                    break;
                case LockType.SEND_MAIL_ADDING:
                    iDBLockType = DBLockType.SEND_MAIL_ADDING;
                    break;
                case LockType.SEND_MAIL_WORKING:
                    iDBLockType = DBLockType.SEND_MAIL_WORKING;
                    break;
                case LockType.SIGN_ADDING:
                    iDBLockType = DBLockType.SIGN_ADDING;
                    break;
                case LockType.SIGN_WORKING:
                    iDBLockType = DBLockType.SIGN_WORKING;
                    break;
                // UNLOCK and ERROR both store as the database ERROR code. GetLockTypeFromDB turns
                // that code back into ERROR, so UNLOCK does not survive a round trip.
                case LockType.ERROR:
                case LockType.UNLOCK:
#pragma warning disable RCS1084 // Use coalesce expression instead of conditional expression.
                default:
#pragma warning restore RCS1084 // Use coalesce expression instead of conditional expression.
                    iDBLockType = DBLockType.ERROR;
                    break;
            }


            return (int)iDBLockType;
        }

        /// <summary>
        /// The inverse of GetDbLockType for values read from the database. ERROR and any unlisted
        /// code map to LockType.ERROR.
        /// </summary>
        public static LockType GetLockTypeFromDB(DBLockType iDBLockType)
        {
            LockType iLockType;

            switch (iDBLockType)
            {
                case DBLockType.ASSIGN_ADDING:
                    iLockType = LockType.ASSIGN_ADDING;
                    break;
                case DBLockType.ASSIGN_WORKING:
                    iLockType = LockType.ASSIGN_WORKING;
                    break;
                case DBLockType.DELETE_ADDING:
                    iLockType = LockType.DELETE_ADDING;
                    break;
                case DBLockType.DELETE_WORKING:
                    iLockType = LockType.DELETE_WORKING;
                    break;
                case DBLockType.EDITION_ADDING:
                    iLockType = LockType.EDITION_ADDING;
                    break;
                case DBLockType.EDITION_WORKING:
                    iLockType = LockType.EDITION_WORKING;
                    break;
                case DBLockType.EXTRACT_ADDING:
                    iLockType = LockType.EXTRACT_ADDING;
                    break;
                case DBLockType.EXTRACT_WORKING:
                    iLockType = LockType.EXTRACT_WORKING;
                    break;
                case DBLockType.PREP_ADDING:
                    iLockType = LockType.PREP_ADDING;
                    break;
                case DBLockType.PREP_WORKING:
                    iLockType = LockType.PREP_WORKING;
                    break;
                case DBLockType.SEND_COMM_ADDING:
                    iLockType = LockType.SEND_COMM_ADDING;
                    break;
                case DBLockType.SEND_COMM_WORKING:
                    iLockType = LockType.SEND_COMM_WORKING;
                    break;
                case DBLockType.SEND_MAIL_ADDING:
                    iLockType = LockType.SEND_MAIL_ADDING;
                    break;
                case DBLockType.SEND_MAIL_WORKING:
                    iLockType = LockType.SEND_MAIL_WORKING;
                    break;
                case DBLockType.SIGN_ADDING:
                    iLockType = LockType.SIGN_ADDING;
                    break;
                case DBLockType.SIGN_WORKING:
                    iLockType = LockType.SIGN_WORKING;
                    break;
                case DBLockType.ERROR:
#pragma warning disable RCS1084 // Use coalesce expression instead of conditional expression.
                default:
#pragma warning restore RCS1084 // Use coalesce expression instead of conditional expression.
                    iLockType = LockType.ERROR;
                    break;
            }
            return iLockType;
        }

        /// <summary>
        /// Turns a stored day-number column, plus an optional seconds-of-day column, into a date
        /// expression for the active database type. 2440588 is the Julian day number of 1970-01-01,
        /// so a datecol value of 2440589 gives 1970-01-02.
        /// </summary>
        public string ToSqlJulianColumn(string datecol, string timecol = null)
        {
            string sRes = string.Empty;
            if (dsnType == DsnType.Oracle)
            {
                // Oracle date arithmetic counts in days, so the seconds are added as fractions of
                // 86400. For example, timecol 43200 adds half a day, giving noon.
                string add = (timecol != null) ? string.Format("+(1/86400*{0})", timecol) : string.Empty;
                sRes = string.Format("(TO_DATE('19700101','YYYYMMDD')+({0}-2440588){1})", datecol, add);
            }
            else
            {
                // The seconds become a datetime offset from base date 0 and are added to the day.
                // The result starts with a "datecol<>0 AND" guard, so rows whose day column is 0
                // are dropped. SQL precedence applies any appended comparison to the parenthesised
                // date expression only.
                string add = (timecol != null) ? string.Format("+DATEADD(SECOND,{0},0)", timecol) : string.Empty;
                sRes = string.Format("{0}<>0 AND(DATEADD(DAY,{0}-2440588,'19700101'){1})", datecol, add);
            }
            return sRes;
        }

        /// <summary>
        /// Returns the column expression for a filter field and throws with the field name when the
        /// field is not mapped. For date fields it also uses the op that GetValues may already have
        /// set. An op of "jul" makes the method compare the raw day column with "gte". Any other op
        /// wraps the day and time columns into a full datetime.
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            string sRes = string.Empty;
            switch (condition.field)
            {
                case "id":
                    sRes = "S_TFI.REF_TFI"; 
                    break;
                case "previousreference":
                    sRes = "S_TFI.REFANT_TFI"; 
                    break;
                // Code columns are right-trimmed so that padded stored values still match the
                // trimmed codes accepted by Validate.
                case "entitycode":
                    sRes = "RTRIM(S_TFI.VPS_TFI)"; 
                    break;
                case "protocol":
                    sRes = "S_TFI.PROL_TFI"; 
                    break;
                case "servicecode":
                    sRes = "RTRIM(S_TFI.VFS_TFI)"; 
                    break;
                case "clientcode":
                    sRes = "RTRIM(S_TFI.VC_TFI)"; 
                    break;
                case "vtotamount":
                    sRes = "S_TFI.TOT_TFI"; 
                    break;
                // This amount has no column of its own. It is computed as the total minus the RFT
                // and WTT amounts.
                case "sigamount":
                    sRes = "S_TFI.TOT_TFI-S_TFI.RFT_TFI-S_TFI.WTT_TFI"; 
                    break;
                case "rftamount":
                    sRes = "S_TFI.RFT_TFI"; 
                    break;
                case "rjtamount":
                    sRes = "S_TFI.RJT_TFI"; 
                    break;
                case "appid":
                    sRes = "RTRIM(S_TFI.APP_TFI)"; 
                    break;
                case "externalreference":
                    sRes = "S_TFI.REFEXT_TFI"; 
                    break;
                // The execution date is compared as a raw day number in every case, because
                // GetValues always gives a Julian number for this field.
                case "vexecutiondate":
                    if (condition.op == "jul") condition.op = "gte";
                    sRes = "S_TFI.DATEEXEC_TFI"; 
                    break;
                // Example: the keyword "today" makes GetValues send op "jul" and today's day
                // number. The SQL then becomes CRED_TFI >= that number, with no time column
                // involved.
                case "credate":
                    if(condition.op=="jul")
                    {
                        sRes = "S_TFI.CRED_TFI";
                        condition.op = "gte";
                    }
                    else
                       sRes = ToSqlJulianColumn("S_TFI.CRED_TFI", "S_TFI.CRET_TFI");
                    break;
                case "adddate":
                    if (condition.op == "jul")
                    {
                        sRes = "S_TFI.PRED_TFI";
                        condition.op = "gte";
                    }
                    else
                        sRes = ToSqlJulianColumn("S_TFI.PRED_TFI", "S_TFI.PRET_TFI");
                    break;
                // Both field names point to the PRD/PRT column pair.
                case "lockdate":
                case "prepadate":
                    if (condition.op == "jul")
                    {
                        sRes = "S_TFI.PRD_TFI";
                        condition.op = "gte";
                    }
                    else
                        sRes = ToSqlJulianColumn("S_TFI.PRD_TFI", "S_TFI.PRT_TFI");
                    break;
                case "vurgent":
                    sRes = "S_TFI.URGENT_TFI"; 
                    break;
                case "extreference0":
                    sRes = "S_TFI.REF0_TFI"; 
                    break;
                case "extreference1":
                    sRes = "S_TFI.REF1_TFI"; 
                    break;
                case "extreference2":
                    sRes = "S_TFI.REF2_TFI"; 
                    break;
                case "extreference3":
                    sRes = "S_TFI.REF3_TFI"; 
                    break;
                case "extreference4":
                    sRes = "S_TFI.REF4_TFI"; 
                    break;
                case "extreference5":
                    sRes = "S_TFI.REF5_TFI"; 
                    break;
                case "extreference6":
                    sRes = "S_TFI.REF6_TFI"; 
                    break;
                case "extreference7":
                    sRes = "S_TFI.REF7_TFI"; 
                    break;
                case "extreference8":
                    sRes = "S_TFI.REF8_TFI"; 
                    break;
                case "extreference9":
                    sRes = "S_TFI.REF9_TFI"; 
                    break;
                case "filename":
                    sRes = "S_TFI.FILN_TFI"; 
                    break;
                case "holdercodelock":
                    sRes = "S_TFI.USRLCK_TFI"; 
                    break;
                case "lockdescription":
                    sRes = "S_TFI.LOCKDESC_TFI"; 
                    break;
                case "withrejects":
                    sRes = "S_TFI.REJET_TFI"; 
                    break;
                case "withrefusals":
                    sRes = "S_TFI.REFUS_TFI"; 
                    break;
                case "isinternalsignature":
                    sRes = "S_TFI.SIGNINT_TFI"; 
                    break;
                // Both fields read the lock-type column. GetValues supplies a database lock code
                // for "locktype" and a 0 test for "islocked".
                case "islocked":
                case "locktype":
                    sRes = "S_TFI.LOCKTYPE_TFI"; 
                    break;
                case "isantifraudrejected":
                    sRes = "S_TFI.AF_REJECT_TFI"; 
                    break;
                // The boolean "cntrstate" and the named "state" share the counter column.
                // GetValues gives the matching counter values for each.
                case "cntrstate":
                case "state":
                    sRes = "S_TFI.CNTR_TFI";
                    break;

                case "secprottype":
                    sRes = "S_TFI.ISA_TFI"; 
                    break;
            }

            // Any field with no case above, or whose case left the result empty, is reported by
            // throwing with the field name.
            if (string.IsNullOrEmpty(sRes))
                throw new Exception(condition.field);

            return sRes;
        }

        /// <summary>
        /// Builds the SQL literal or list for a condition's values and may rewrite condition.op as
        /// it goes. The op becomes "in"/"notin" for lists, "null" for IS NULL texts, "jul" for date
        /// keywords, and "eq"/"neq" is flipped for boolean tests. A field whose value is not
        /// recognised gets an empty string.
        /// </summary>
        public override string GetValues(FilterCondition condition)
        {
            string sRes = string.Empty;
            // Several values with eq/neq become a parenthesised list, and the op is changed to
            // in/notin. For example, eq with ["a","b'c"] gives ('a','b''c') with op "in".
            if (condition.values.Length > 1 && (condition.op == "eq" || condition.op == "neq"))
            {
                {
                    if (condition.op == "eq")
                        condition.op = "in";
                    else if (condition.op == "neq")
                        condition.op = "notin";

                    // Protocol names are parsed ignoring case and written as their numeric enum
                    // values. One unparseable name throws with that value as the message.
                    if (condition.field == "protocol")
                    {
                        sRes = "(";
                        SignatureProtocol sp;
                        bool bFirst = true;
                        foreach (string value in condition.values)
                        {
                            if (Enum.TryParse(value, true, out sp))
                            {
                                if (bFirst)
                                {
                                    bFirst = false;
                                    sRes += string.Format("{0}", (uint)sp);
                                }
                                else
                                    sRes += string.Format(",{0}", (uint)sp);
                            }
                            else
                                throw new Exception(value);
                        }
                        sRes += ")";
                    }
                    else if (condition.field == "secprottype")
                    {
                        sRes = "(";
                        SignatureSecurityProtocol tp;
                        bool bFirst = true;
                        foreach (string value in condition.values)
                        {
                            if (Enum.TryParse(value, true, out tp))
                            {
                                if (bFirst)
                                {
                                    bFirst = false;
                                    sRes += string.Format("{0}", (uint)tp);
                                }
                                else
                                    sRes += string.Format(",{0}", (uint)tp);
                            }
                            else
                                throw new Exception(value);
                        }
                        sRes += ")";
                    }
                    else if (condition.field == "state")
                    {
                        // Each state name is passed to FromState, so ["added","signed"] gives
                        // (1,32). An unknown name throws.
                        bool bFirst = true;
                        sRes = "(";
                        foreach (string value in condition.values)
                        {
                            int n = FromState(value);
                            if (bFirst)
                            {
                                bFirst = false;
                                sRes += string.Format("{0}", n);
                            }
                            else
                                sRes += string.Format(",{0}", n);
                        }
                        sRes += ")";
                    }
                    else
                    {
                        // Single quotes are doubled before each value is wrapped in quotes, so
                        // embedded quotes stay inside the literal.
                        var parts = new string[condition.values.Length];
                        int i = 0;
                        foreach (string value in condition.values)
                            parts[i++] = value.Replace("'", "''");
                        sRes = $"('{string.Join("','", parts)}')";
                    }
                }
            }
            else
            {
                // One value, or an op other than eq/neq: only values[0] is used.
                if (condition.field == "protocol")
                {
                    SignatureProtocol sp;
                    // A name that does not parse leaves the result empty instead of throwing.
                    if (Enum.TryParse(condition.values[0], true, out sp))
                        sRes = string.Format("{0}", (uint)sp);
                }
                else if (condition.field == "secprottype")
                {
                    SignatureSecurityProtocol st;
                    if (Enum.TryParse(condition.values[0], true, out st))
                        sRes = string.Format("{0}", (uint)st);
                }
                else if (condition.field == "locktype")
                {
                    // The lock type is written as the integer database code from GetDbLockType.
                    sRes = string.Format("{0}", GetDbLockType(condition.values[0]));
                }
                else if (condition.field == "vtotamount" || condition.field == "sigamount" || condition.field == "rftamount" || condition.field == "rjtamount")
                {
                    // Amounts are parsed first with the culture named by m_language, then with the
                    // invariant culture. The result is always written in invariant form, for
                    // example 1234.5 with a dot and no grouping. An empty value gives 0, and input
                    // that neither culture accepts throws "Invalid number".
                    decimal number;
                    var style = System.Globalization.NumberStyles.Number;
                    System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo(m_language);
                    // A narrow no-break space is replaced by a plain space before parsing.
                    string val = condition.values[0].Trim().Replace('\u202F', ' ');

                    if (val == "")
                        sRes = "0";
                    else if (decimal.TryParse(val, style, culture, out number))
                        sRes = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                    else if (decimal.TryParse(val, style, System.Globalization.CultureInfo.InvariantCulture, out number))
                        sRes = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                    else
                        throw new Exception("Invalid number");
                }
                else if (condition.field == "cntrstate")
                {
                    // "true"/"false" is turned into a test against the antifraud counter, 64. With
                    // eq, "false" flips the op, so the result is CNTR_TFI <> 64. With neq, "false"
                    // flips the op back to eq. Any other value leaves the result empty.
                    string val = condition.values[0];
                    if (condition.op == "eq")
                    {
                        if (val.Equals("true", StringComparison.InvariantCultureIgnoreCase) || val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                        {
                            sRes = string.Format("{0}", FromState("antifraud"));
                            if (val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                                condition.op = "neq";
                        }
                    }
                    else if (condition.op == "neq")
                        if (val.Equals("true", StringComparison.InvariantCultureIgnoreCase) || val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                        {
                            sRes = string.Format("{0}", FromState("antifraud"));
                            if (val.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                                condition.op = "eq";
                        }
                }
                else if (condition.field == "state")
                {
                    sRes = string.Format("{0}", FromState(condition.values[0]));
                }
                else if (condition.field == "vurgent")
                {
                    // The value turns into an IS NULL or IS NOT NULL text, and the op "null" tells
                    // the caller not to add an operator. Any op other than eq is handled like neq.
                    if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                    {
                        sRes = (condition.op == "eq") ? "IS NOT NULL" : "IS NULL";
                        condition.op = "null";
                    }
                    else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        sRes = (condition.op == "eq") ? "IS NULL" : "IS NOT NULL";
                        condition.op = "null";
                    }
                }
                else if (condition.field == "vexecutiondate" || condition.field == "credate" ||
                    condition.field == "adddate" || condition.field == "lockdate" || condition.field == "prepadate")
                {
                    // Date fields: eq with a keyword gives a Julian day number and op "jul". Any
                    // other op expects an explicit date.
                    var currentDate = DateTime.Today;
                    if (condition.op == "eq")
                    {
                        condition.op = "jul";
                        switch (condition.values[0])
                        {
                            case "today":
                                sRes = currentDate.ToJulianDate().ToString();
                                break;
                            case "yesterday":
                                currentDate = currentDate.AddDays(-1);
                                sRes = currentDate.ToJulianDate().ToString();
                                break;
                            case "thisweek":
                                {
                                    var dfi = System.Globalization.DateTimeFormatInfo.CurrentInfo;
                                    var cal = dfi.Calendar;
                                    int week = cal.GetWeekOfYear(currentDate, dfi.CalendarWeekRule, dfi.FirstDayOfWeek);
                                    // Goes back to Monday of the current week. * and % run left to
                                    // right, so the offset is -(6 + dayOfWeek) % 7. Wednesday (3)
                                    // gives -2, Monday (1) gives 0, and Sunday (0) gives -6, the
                                    // Monday before.
                                    int daystonextweek = -1 * (7 + ((int)currentDate.DayOfWeek - 1)) % 7;
                                    sRes = currentDate.AddDays(daystonextweek).ToJulianDate().ToString();
                                }
                                break;
                            case "thismonth":
                                // Subtracting Day - 1 days gives the 1st of the month. For
                                // example, the 17th moves back 16 days.
                                sRes = currentDate.AddDays(1 - currentDate.Day).ToJulianDate().ToString();
                                break;
                            case "thisyear":
                                // Subtracting DayOfYear - 1 days gives 1 January.
                                sRes = currentDate.AddDays(1 - currentDate.DayOfYear).ToJulianDate().ToString();
                                break;
                            default:
                                throw new Exception(condition.field);
                        }
                    }
                    else
                    {
                        // Any failure while parsing or formatting is rethrown as an Exception
                        // whose message is the field name.
                        try
                        {
                            if (condition.values[0] == null)
                                currentDate = DateTime.Today;
                            else
                            {
                                // A 10-character value is read as a date only. Anything else must
                                // match the full date and time pattern exactly.
                                if (condition.values[0].Length == 10)
                                    currentDate = DateTime.ParseExact(condition.values[0], @"yyyy-MM-dd", null);
                                else
                                    currentDate = DateTime.ParseExact(condition.values[0], @"yyyy-MM-dd HH:mm:ss", null);
                                // Only creation dates are shifted from local time to UTC before
                                // formatting.
                                if (condition.field == "credate")
                                    currentDate = currentDate.ToUniversalTime();
                            }

                            // The execution date column holds day numbers. The other date fields
                            // are compared with the datetime expression from ToSqlJulianColumn, so
                            // they get a formatted date literal.
                            if (condition.field == "vexecutiondate")
                                sRes = currentDate.ToJulianDate().ToString();
                            else
                                sRes = ToSqlFormattedDate(currentDate, false);
                        }
                        catch
                        {
                            throw new Exception(condition.field);
                        }
                    }
                }
                else if (condition.field == "holdercodelock")
                {
                    // true/false become null tests, as for "vurgent". Any other value is compared
                    // as a holder code, quoted for eq/neq and unquoted otherwise, with single
                    // quotes doubled in both cases.
                    if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                    {
                        sRes = (condition.op == "eq") ? "IS NOT NULL" : "IS NULL";
                        condition.op = "null";
                    }
                    else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                    {
                        sRes = (condition.op == "eq") ? "IS NULL" : "IS NOT NULL";
                        condition.op = "null";
                    }
                    else if (condition.op == "eq" || condition.op == "neq")
                        sRes = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
                    else
                        sRes = string.Format("{0}", condition.values[0].Replace("'", "''"));
                }
                else if (condition.field == "islocked")
                {
                    // A lock is stored as a non-zero lock type. So "true" flips the op to test
                    // against 0, and "false" keeps the op and tests against 0. For example, eq
                    // true gives LOCKTYPE_TFI <> 0.
                    if (condition.op == "eq")
                    {
                        if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                        {
                            condition.op = "neq";
                            sRes = "0";
                        }
                        else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                            sRes = "0";
                    }
                    else if (condition.op == "neq")
                    {
                        if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                        {
                            condition.op = "eq";
                            sRes = "0";
                        }
                        else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                            sRes = "0";
                    }
                }

                else if (condition.field == "withrejects" ||
                    condition.field == "withrefusals" ||
                    condition.field == "isinternalsignature" ||
                    condition.field == "isantifraudrejected")
                {
                    // These flag columns are compared with 1 or 0. Any other value leaves the
                    // result empty.
                    if (condition.values[0].Equals("true", StringComparison.InvariantCultureIgnoreCase))
                        sRes = "1";
                    else if (condition.values[0].Equals("false", StringComparison.InvariantCultureIgnoreCase))
                        sRes = "0";
                }
                else if (condition.op == "eq" || condition.op == "neq")
                    sRes = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
                else
                    sRes = string.Format("{0}", condition.values[0].Replace("'", "''"));
            }
            return sRes;
        }


        /// <summary>
        /// Returns a SQL condition that keeps only S_TFI rows whose entity, service, client and
        /// protocol match a WMRIGHTENTITY entry with contract mode 0. The entry must be granted to
        /// a user sharing the ID_UTIL of holdercode. The text holds one positional "?" and the
        /// matching parameter is added here.
        /// </summary>
        public string AddCloison(ref System.Data.OleDb.OleDbCommand command, string holdercode)
        {
            DsnType dsnType = DsnType.SqlServer;
            // Reads the database type from configuration on every call, separately from the
            // dsnType that ToSqlJulianColumn uses.
            Enum.TryParse(MyConfig.AppSettings("DsnType"), out dsnType);

            // The Oracle variant right-trims both sides of each code comparison and calls
            // TOSBEPROT without a schema. The SQL Server variant compares the codes directly and
            // uses dbo.TOSBEPROT.
            string sFinalWM = (dsnType == DsnType.Oracle) ?
                "RTRIM(WMRIGHTENTITY.VPNAME) = RTRIM(S_TFI.VPS_TFI)\r\n" +
                "AND RTRIM(WMRIGHTENTITY.VXNAME) = RTRIM(S_TFI.VFS_TFI)\r\n" +
                "AND RTRIM(WMRIGHTENTITY.VCNAME) = RTRIM(S_TFI.VC_TFI)\r\n" +
                "AND WMRIGHTENTITY.PROTOCOLE = TOSBEPROT(S_TFI.PROL_TFI)\r\n" +
                "AND WMRIGHTENTITY.CONTRACTMODE = 0\r\n" +
                "AND WMRIGHTENTITY.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME= UTILS.VUNAME\r\n" +
                "AND IUT.ID_UTIL= (SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))"
            : "WMRIGHTENTITY.VPNAME = S_TFI.VPS_TFI\r\n" +
                "AND WMRIGHTENTITY.VXNAME = S_TFI.VFS_TFI\r\n" +
                "AND WMRIGHTENTITY.VCNAME = S_TFI.VC_TFI\r\n" +
                "AND WMRIGHTENTITY.PROTOCOLE = dbo.TOSBEPROT(S_TFI.PROL_TFI)\r\n" +
                "AND WMRIGHTENTITY.CONTRACTMODE = 0\r\n" +
                "AND WMRIGHTENTITY.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME= UTILS.VUNAME\r\n" +
                "AND IUT.ID_UTIL= (SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";

            // OleDb binds "?" placeholders by position, so this parameter must sit in the
            // command's parameter list at the same position as this fragment's "?" in the final
            // statement.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = holdercode;

            return sFinalWM;
        }
    }
}
