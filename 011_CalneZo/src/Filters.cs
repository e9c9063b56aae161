/*
 * Checks request filter conditions and turns them into SQL fragments for three separate field
 * sets. Each ValidationAttribute walks a list of FilterCondition items and switches on the field
 * name. It applies a value rule and an operator rule per field and stops at the first condition
 * that fails. Each filter class maps a field name to a column expression and renders the values as
 * SQL literal text: escaped and quoted strings, numeric enum values, or parenthesised lists.
 * GetValues rewrites condition.op from eq/neq to in/notin when there are several values, so
 * condition.op only holds the final operator after GetValues has run.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Web.Http.Filters;

namespace CalneZo
{
    /// <summary>
    /// Validation attribute for the field set whose names map, in HST_TRS_Filter, to the
    /// TR.HSTTRSID…TR.TYPE_PTC columns; a field name outside its switch makes the whole list
    /// invalid.
    /// </summary>
    public class HST_TRS_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// The result is the outcome of the last check that ran, which is why the loop must stop as
        /// soon as a condition fails.
        /// </summary>
        public override bool IsValid(object value)
        {
            // Starts true, so a null value or an empty list counts as valid.
            var result = true;
            if (value != null)
            {
                var hasError = false;
                // Expects a List<FilterCondition>; any other non-null type gives null from the
                // as-cast, and the foreach then throws NullReferenceException.
                foreach (var filter in value as List<FilterCondition>)
                {
                    // Field names are matched exactly and case-sensitively, so "ID" falls through
                    // to the default branch and fails.
                    switch (filter.field)
                    {
                        case "id":
                            // Both the value check and the operator check must pass; with && the
                            // operator is not checked once the integer check fails.
                            result = ValueValidation.IsValidInteger(filter) && OpValidation.IsValidNumericOp(filter.op);
                            hasError = !result;
                            break;
                        case "evt_type":
                            // The operator is checked first; if it is not accepted as eq/neq, the
                            // following break leaves the switch before any value is parsed.
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var evt_types = filter.values;
                            for (int i = 0; i < evt_types.Length; i++)
                            {
                                // Parsing ignores case, so "abc" and "ABC" match the same HstType
                                // member; Enum.TryParse also accepts numeric strings, so a digit
                                // string passes even when no member has that number.
                                result = Enum.TryParse(evt_types[i], true, out HstType r);
                                hasError = !result;
                                // This break only leaves the for loop; the outer check after the
                                // switch then stops the foreach.
                                if (hasError) break;
                            }
                            break;
                        case "date":
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            hasError = !result;
                            break;
                        case "tabentitycode":
                            // Each value must be the literal $AA$ or one to eight letters, digits
                            // or underscores, for example "ABC_12" passes and the nine-character
                            // "ABCDEFGHI" fails.
                            result = ValueValidation.IsValidRegex(filter, "^(\\$AA\\$|[a-zA-Z0-9_]{1,8})$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "user":
                            // Unlike the entity code rule, this one allows $ anywhere and does not
                            // allow the underscore, still one to eight characters.
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9$]{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        // Both field names share one rule and fall through to the same code.
                        case "trnname":
                        case "fncname":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9_]{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "description":
                            // The value length limit here is 1024, larger than the 255 used for
                            // the return-code fields below.
                            result = ValueValidation.IsValidStringLength(filter, 1024) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "usrreturncode":
                        case "admreturncode":
                            result = ValueValidation.IsValidStringLength(filter, 255) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        // Accepts one to fifteen characters from letters, digits, underscore and
                        // the listed punctuation, including the hyphen and the dot.
                        case "domain":
                            result = ValueValidation.IsValidRegex(filter, "^[A-Za-z\\d_!@#$%^()\\-'{}\\.~]{1,15}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "internalref":
                        case "sessionref":
                            // Accepts an optional T or S, then a 32-hex-digit value in braces with
                            // optional hyphens after the 8th, 12th, 16th and 20th digits, for
                            // example "S{0123abcd-0123-0123-0123-0123456789ab}".
                            result = ValueValidation.IsValidRegex(filter, "^([TS]?){[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "protocolname":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var protocols = filter.values;
                            for (int i = 0; i < protocols.Length; i++)
                            {
                                result = Enum.TryParse(protocols[i], true, out Protocol _);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        default:
                            // Unknown field names fail and set the attribute's ErrorMessage; other
                            // failures leave ErrorMessage as it was.
                            result = false;
                            hasError = true;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    // Needed because result is reassigned for each condition: without this break a
                    // later valid condition would overwrite an earlier false with true.
                    if (hasError) break;
                }
            }
            return result;
        }
    }

    /// <summary>
    /// Turns one condition from the transaction field set into the column expression and the
    /// literal text used to build a SQL comparison.
    /// </summary>
    public class HST_TRS_Filter : IRapiFilter
    {
        private readonly string[] opEqual = new string[] { "eq", "neq" };

        /// <summary>
        /// Accepts every condition without further checks; for this field set the checks live in
        /// the attribute above.
        /// </summary>
        public override void Validate(FilterCondition condition)
        {
        }

        /// <summary>
        /// Maps a field name to a TR-aliased column, for example "user" gives "TR.VUNAME" and
        /// "sessionref" gives "TR.NUMSESS".
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            string column = string.Empty;
            switch (condition.field)
            {
                case "id":
                    column = "TR.HSTTRSID";
                    break;
                case "evt_type":
                    column = "TR.TYPE";
                    break;
                case "date":
                    column = "TR.DATETIME";
                    break;
                case "tabentitycode":
                    column = "TR.VPNAME";
                    break;
                case "user":
                    column = "TR.VUNAME";
                    break;
                case "trnname":
                    column = "TR.VTNAME";
                    break;
                case "fncname":
                    column = "TR.FUNCNAME";
                    break;
                case "description":
                    column = "TR.DESCTRN";
                    break;
                case "usrreturncode":
                    column = "TR.PTCLIBRC";
                    break;
                case "admreturncode":
                    column = "TR.SECLIBRC";
                    break;
                case "domain":
                    column = "TR.NOMDOM";
                    break;
                case "internalref":
                    column = "TR.NUMREQINT";
                    break;
                case "sessionref":
                    column = "TR.NUMSESS";
                    break;
                case "protocolname":
                    column = "TR.TYPE_PTC";
                    break;
            }

            // Any field not listed leaves the column empty and ends in an Exception whose message
            // is the field name itself.
            if (string.IsNullOrEmpty(column))
            {
                throw new Exception(condition.field);
            }

            return column;
        }

        /// <summary>
        /// Returns the right-hand side text for the condition and may change condition.op as a side
        /// effect.
        /// </summary>
        public override string GetValues(FilterCondition condition)
        {
            string values = string.Empty;
            // Several values are only combined into a list for eq and neq; other operators with
            // several values take the single-value branch below and use only the first value.
            if (condition.values.Length > 1 && (condition.op == "eq" || condition.op == "neq"))
            {
                // Changes the caller's condition in place: eq becomes "in" and neq becomes
                // "notin", so a second call sees the new operator and takes the single-value
                // branch.
                if (condition.op == "eq")
                {
                    condition.op = "in";
                }
                else if (condition.op == "neq")
                {
                    condition.op = "notin";
                }

                // Protocol names are rendered as their numeric enum values rather than as quoted
                // text.
                if (condition.field == "protocolname")
                {
                    values = "(";
                    bool firstItem = true;
                    foreach (var protocolName in condition.values)
                    {
                        if (Enum.TryParse(protocolName, true, out Protocol proto))
                        {
                            if (firstItem)
                            {
                                firstItem = false;
                                // The comma is added only before items after the first, so
                                // ["a","b"] becomes "(n1,n2)" with no trailing comma.
                                values += string.Format("{0}", (uint)proto);
                            }
                            else
                            {
                                values += string.Format(",{0}", (uint)proto);
                            }
                        }
                        else
                        {
                            // A name that is not a Protocol member stops the whole rendering, with
                            // the bad name as the exception message.
                            throw new Exception(protocolName);
                        }
                    }
                    values += ")";
                }
                else
                {
                    // Every single quote is doubled so the value stays inside its SQL string
                    // literal.
                    string[] scrubbedValues = new string[condition.values.Length];
                    var i = 0;
                    foreach (var value in condition.values)
                    {
                        scrubbedValues[i++] = value.Replace("'", "''");
                    }
                    // For example ["ab","c'd"] becomes "('ab','c''d')".
                    values = string.Format("('{0}')", string.Join("','", scrubbedValues));
                }
            }
            else
            {
                // Taken for one value, or for any number of values with operators other than
                // eq/neq; an empty values array makes values[0] throw IndexOutOfRangeException.
                if (condition.field == "protocolname")
                {
                    // An unparseable protocol name does not throw here; the method then returns
                    // the empty string.
                    if (Enum.TryParse(condition.values[0], true, out Protocol proto))
                        values = string.Format("{0}", (uint)proto);
                }
                else if (condition.field == "date")
                {
                    if (condition.op == "eq")
                    {
                        // An equality test on a date is delegated to the GetIncludedDateValue
                        // helper instead of being formatted as one point in time.
                        values = GetIncludedDateValue(condition);
                    }
                    else
                    {
                        try
                        {
                            // Other date operators use the first value converted by ToDateTime and
                            // formatted by ToSqlFormattedDate with false as its second argument.
                            values = ToSqlFormattedDate(condition.values[0].ToDateTime(),
                                false);
                        }
                        catch
                        {
                            // Any failure in conversion or formatting is replaced by an Exception
                            // carrying only the field name, so the original error is not kept.
                            throw new Exception(condition.field);
                        }
                    }
                }
                else if (condition.op == "eq" || condition.op == "neq")
                {
                    // eq and neq get a quoted, quote-escaped literal, for example O'Neil becomes
                    // 'O''Neil'.
                    values = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
                }
                else
                {
                    // Other operators get the escaped value without surrounding quotes.
                    values = string.Format("{0}", condition.values[0].Replace("'", "''"));
                }
            }

            return values;
        }
    }

    /// <summary>
    /// Validation attribute for the transfer field set mapped by HST_TRF_Filter; it follows the
    /// same first-failure rules as the attribute above.
    /// </summary>
    public class HST_TRF_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// As above, null passes, a list stops at its first failing condition, and result holds the
        /// last check made.
        /// </summary>
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                var hasError = false;
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "id":
                        // Both numeric identifier fields share the integer value rule and the
                        // numeric operator rule.
                        case "fileid":
                            result = ValueValidation.IsValidInteger(filter) && OpValidation.IsValidNumericOp(filter.op);
                            hasError = !result;
                            break;
                        // Every value must parse, ignoring case, as an HstMode member, after the
                        // operator has been accepted as eq/neq.
                        case "mode":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var modes = filter.values;
                            for (int i = 0; i < modes.Length; i++)
                            {
                                result = Enum.TryParse(modes[i], true, out HstMode r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        // Direction values are checked against HstDirection in the same way.
                        case "dir":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var dirs = filter.values;
                            for (int i = 0; i < dirs.Length; i++)
                            {
                                result = Enum.TryParse(dirs[i], true, out HstDirection r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "entitycode":
                            result = ValueValidation.IsValidRegex(filter, "^(\\$AA\\$|[a-zA-Z0-9_]{1,8})$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        // Protocols here are Protocol enum names, matching the numeric rendering
                        // in HST_TRF_Filter.GetValues.
                        case "protocol":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var protocols = filter.values;
                            for (int i = 0; i < protocols.Length; i++)
                            {
                                result = Enum.TryParse(protocols[i], true, out Protocol r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "servicecode":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9_]{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "clientcode":
                            // Any one to eight characters are accepted, since the dot matches
                            // everything except a newline.
                            result = ValueValidation.IsValidRegex(filter, "^.{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "date":
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            hasError = !result;
                            break;
                        // This field reuses HstType, the enum the other attribute uses for
                        // evt_type.
                        case "hst_type":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var types = filter.values;
                            for (int i = 0; i < types.Length; i++)
                            {
                                result = Enum.TryParse(types[i], true, out HstType r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "externalreference":
                            result = ValueValidation.IsValidStringLength(filter, 255) &&
                                     OpValidation.IsValidStringWithNullOp(filter.op);
                            hasError = !result;
                            break;
                        case "error":
                            result = ValueValidation.IsValidStringLength(filter, 255) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "filename":
                            result = ValueValidation.IsValidStringLength(filter, 255) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "campaign":
                            // Campaign values are limited to 35 characters, msgid and snl to 40,
                            // and error and filename to 255.
                            result = ValueValidation.IsValidStringLength(filter, 35) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "msgid":
                            result = ValueValidation.IsValidStringLength(filter, 40) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "snl":
                            result = ValueValidation.IsValidStringLength(filter, 40) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        default:
                            result = false;
                            hasError = true;
                            // Field names outside this set fail here with the "Unknown filter
                            // name" message.
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    // Stops at the first failing condition so a later valid one cannot reset
                    // result to true.
                    if (hasError) break;
                }
            }
            return result;
        }
    }

    /// <summary>
    /// Turns a transfer-set condition into a column expression and SQL literal text, and extracts
    /// the error text from a result row.
    /// </summary>
    public class HST_TRF_Filter : IRapiFilter
    {
        private readonly string[] opEqual = new string[] { "eq", "neq" };

        /// <summary>
        /// Adds checks that throw instead of returning false: RegularExpressionAttribute.Validate
        /// raises a ValidationException on a mismatch, and the length check raises an Exception
        /// named after the field.
        /// </summary>
        public override void Validate(FilterCondition condition)
        {
            switch (condition.field)
            {
                case "entitycode":
                case "servicecode":
                    // entitycode and servicecode share this pattern, which accepts $AA$ as one
                    // alternative or one to eight letters, digits or underscores as the other.
                    var validation = new RegularExpressionAttribute("\\$AA\\$|^[a-zA-Z0-9_]{1,8}$");
                    foreach (var value in condition.values)
                    {
                        validation.Validate(value, condition.field);
                    }
                    break;
                case "clientcode":
                    // A client code may be any one to eight characters.
                    var validation2 = new RegularExpressionAttribute("^.{1,8}$");
                    foreach (var value in condition.values)
                    {
                        validation2.Validate(value, condition.field);
                    }
                    break;
                case "externalreference":
                    foreach (var value in condition.values)
                    {
                        // The limit here is 128 characters, while the attribute for this set
                        // allows up to 255 for the same field.
                        if (value.Length > 128)
                        {
                            throw new Exception(condition.field);
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Maps a field name to its column expression; unlisted names throw with the field name as
        /// the message.
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            string column = string.Empty;
            switch (condition.field)
            {
                case "id":
                    column = "TR.HSTID";
                    break;
                case "fileid":
                    column = "TR.IDFICVFS";
                    break;
                case "mode":
                    column = "TR.MODETRF";
                    break;
                case "dir":
                    column = "TR.ACCES";
                    break;
                case "entitycode":
                    column = "TR.VPNAME";
                    break;
                case "protocol":
                    column = "TR.TYPE_PTC";
                    break;
                case "servicecode":
                    column = "TR.VFNAME";
                    break;
                case "clientcode":
                    // The client code column is wrapped in RTRIM, so comparisons see the stored
                    // value without trailing spaces.
                    column = "RTRIM(TR.VCNAME)";
                    break;
                case "date":
                    column = "TR.DATETIME";
                    break;
                case "hst_type":
                    column = "TR.TYPE";
                    break;
                case "externalreference":
                    column = "TR.NUMREQEX";
                    break;
                case "error":
                    // Unlike the other entries, this holds two column names joined by a pipe
                    // rather than a single column.
                    column = "TR.PTCLIBRC|TR.SECLIBRC";
                    break;
                case "filename":
                    // These entries carry no TR. alias prefix, unlike most of the columns above.
                    column = "NOMFICORG";
                    break;
                case "campaign":
                    column = "CAMPAIGNNAME";
                    break;
                case "msgid":
                    column = "TR.ORDERID";
                    break;
                case "snl":
                    column = "REQEXTMSG";
                    break;
            }

            if (string.IsNullOrEmpty(column))
            {
                throw new Exception(condition.field);
            }

            return column;
        }

        /// <summary>
        /// Builds one error string from a row's PTCLIBRC and SECLIBRC columns, each converted with
        /// ToString and trimmed.
        /// </summary>
        public static string GetFormattedError(System.Data.OleDb.OleDbDataReader reader)
        {
            var p = reader["PTCLIBRC"].ToString()
                .Trim();
            var s = reader["SECLIBRC"].ToString()
                .Trim();
            // Joins both parts with a newline only when both are non-empty, for example "E1 " and
            // "S2" give "E1\nS2", "E1" and "" give "E1", and "" and "S2" give "S2".
            if (p.Length > 0)
            {
                if (s.Length > 0) p += "\n" + s;
            }
            else
            {
                p = s;
            }
            return p;
        }

        /// <summary>
        /// Works like the transaction version, but mode and dir are also rendered as numbers and a
        /// bare "null" value is allowed.
        /// </summary>
        public override string GetValues(FilterCondition condition)
        {
            string values = string.Empty;
            // As before, several values with eq/neq turn the operator into in/notin on the
            // caller's condition.
            if (condition.values.Length > 1 && (condition.op == "eq" || condition.op == "neq"))
            {
                if (condition.op == "eq")
                {
                    condition.op = "in";
                }
                else if (condition.op == "neq")
                {
                    condition.op = "notin";
                }

                // Protocol, mode and direction lists each become a parenthesised list of numeric
                // enum values, for example two valid names give "(n1,n2)".
                if (condition.field == "protocol")
                {
                    values = "(";
                    bool firstItem = true;
                    foreach (var protocolName in condition.values)
                    {
                        if (Enum.TryParse(protocolName, true, out Protocol proto))
                        {
                            if (firstItem)
                            {
                                firstItem = false;
                                values += string.Format("{0}", (uint)proto);
                            }
                            else
                            {
                                values += string.Format(",{0}", (uint)proto);
                            }
                        }
                        else
                        {
                            // An unknown name in any of these lists throws with that name as the
                            // message instead of being skipped.
                            throw new Exception(protocolName);
                        }
                    }
                    values += ")";
                }
                else if (condition.field == "mode")
                {
                    values = "(";
                    bool firstItem = true;
                    foreach (var modeName in condition.values)
                    {
                        if (Enum.TryParse(modeName, true, out HstMode mode))
                        {
                            if (firstItem)
                            {
                                firstItem = false;
                                values += string.Format("{0}", (uint)mode);
                            }
                            else
                            {
                                values += string.Format(",{0}", (uint)mode);
                            }
                        }
                        else
                        {
                            throw new Exception(modeName);
                        }
                    }
                    values += ")";
                }
                else if (condition.field == "dir")
                {
                    values = "(";
                    bool firstItem = true;
                    foreach (var directionName in condition.values)
                    {
                        if (Enum.TryParse(directionName, true, out HstDirection direction))
                        {
                            if (firstItem)
                            {
                                firstItem = false;
                                values += string.Format("{0}", (uint)direction);
                            }
                            else
                            {
                                values += string.Format(",{0}", (uint)direction);
                            }
                        }
                        else
                        {
                            throw new Exception(directionName);
                        }
                    }
                    values += ")";
                }
                else
                {
                    // Free-text lists are quote-escaped and wrapped as "('a','b')".
                    string[] scrubbedValues = new string[condition.values.Length];
                    var i = 0;
                    foreach (var value in condition.values)
                    {
                        scrubbedValues[i++] = value.Replace("'", "''");
                    }
                    values = string.Format("('{0}')", string.Join("','", scrubbedValues));
                }
            }
            else
            {
                // A single protocol, dir or mode value that fails to parse leaves the result as
                // the empty string.
                if (condition.field == "protocol")
                {
                    if (Enum.TryParse(condition.values[0], true, out Protocol proto))
                        values = string.Format("{0}", (uint)proto);
                }
                else if (condition.field == "dir")
                {
                    if (Enum.TryParse(condition.values[0], true, out HstDirection direction))
                        values = string.Format("{0}", (uint)direction);
                }
                else if (condition.field == "mode")
                {
                    if (Enum.TryParse(condition.values[0], true, out HstMode mode))
                        values = string.Format("{0}", (uint)mode);
                }
                else if (condition.field == "date")
                {
                    if (condition.op == "eq")
                    {
                        // Date equality is delegated to GetIncludedDateValue, while other date
                        // operators format the first value as one point in time.
                        values = GetIncludedDateValue(condition);
                    }
                    else
                    {
                        try
                        {
                            values = ToSqlFormattedDate(condition.values[0].ToDateTime(),
                                false);
                        }
                        catch (Exception)
                        {
                            // Conversion and formatting failures are replaced by an Exception
                            // carrying only the field name.
                            throw new Exception(condition.field);
                        }
                    }
                }
                else if (condition.op == "eq" || condition.op == "neq")
                {
                    // Only the exact lower-case string "null" is emitted bare as the keyword;
                    // "NULL" or "Null" would be quoted like any other text.
                    if (condition.values[0] != "null")
                    {
                        values = string.Format("'{0}'", condition.values[0].Replace("'", "''"));
                    }
                    else
                    {
                        values = string.Format("{0}", condition.values[0]);
                    }
                }
                else
                {
                    // Non-equality operators get the escaped value without surrounding quotes.
                    values = string.Format("{0}", condition.values[0].Replace("'", "''"));
                }
            }
            return values;
        }
    }

    /// <summary>
    /// Validation attribute for a third field set covering signature protocols, statuses, boolean
    /// flags, amounts and several dates; unknown names fail as in the other attributes.
    /// </summary>
    public class WMFILE_TFI_FilterConditionListAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                var hasError = false;
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "entitycode":
                            var entityCodes = filter.values;
                            for (int i = 0; i < entityCodes.Length; i++)
                            {
                                // Applies the $AA$ or one-to-eight word-character rule together
                                // with the string operator rule.
                                result = ValueValidation.IsValidRegex(filter, "^(\\$AA\\$|[a-zA-Z0-9_]{1,8})$") &&
                                         OpValidation.IsValidStringOp(filter.op);
                                hasError = !result;
                            }

                            break;
                        case "servicecode":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9_]{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "clientcode":
                            result = ValueValidation.IsValidRegex(filter, "^.{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "id":
                        case "previousreference":
                            result = ValueValidation.IsValidInteger(filter) && OpValidation.IsValidNumericOp(filter.op);
                            hasError = !result;
                            break;
                        case "protocol":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var protocols = filter.values;
                            for (int i = 0; i < protocols.Length; i++)
                            {
                                // Protocols here are checked against SignatureProtocol, not the
                                // Protocol enum used by the other two attributes.
                                result = Enum.TryParse(protocols[i], true, out SignatureProtocol r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "secprottype":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            if (!result) break;
                            var secprottype = filter.values;
                            for (int i = 0; i < secprottype.Length; i++)
                            {
                                // Each value must name a SignatureSecurityProtocol member,
                                // ignoring case.
                                result = Enum.TryParse(secprottype[i], true, out SignatureSecurityProtocol r);
                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "status":
                            result = OpValidation.IsValidEqNeqOp(filter.op);
                            var status = filter.values;
                            for (int i = 0; i < status.Length; i++)
                            {
                                var stat = status[i];
                                try
                                {
                                    // A status counts as valid when WMFILE_TFI_Filter.FromStatus
                                    // returns without throwing; any exception marks it invalid.
                                    WMFILE_TFI_Filter.FromStatus(stat);
                                }
                                catch
                                {
                                    result = false;
                                }

                                hasError = !result;
                                if (hasError) break;
                            }
                            break;
                        case "islocked":
                        case "locktype":
                        case "withrejects":
                        case "withrefusals":
                        case "isinternalsignature":
                        case "isantifraudrejected":
                        case "cntrstate":
                            // All seven flag fields share one rule: a boolean value and an eq/neq
                            // operator.
                            result = ValueValidation.IsValidBoolean(filter) && OpValidation.IsValidEqNeqOp(filter.op);
                            hasError = !result;
                            break;
                        case "vtotamount":
                            // The amount uses IsValidAmount with the numeric operators, not the
                            // integer rule used for id and previousreference.
                            result = ValueValidation.IsValidAmount(filter) && OpValidation.IsValidNumericOp(filter.op);
                            hasError = !result;
                            break;
                        case "statusdate":
                        case "vexecutiondate":
                        case "adddate":
                        case "prepadate":
                            // All four date fields share the date value rule and the date operator
                            // rule.
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            hasError = !result;
                            break;
                        case "externalreference":
                            result = ValueValidation.IsValidStringLength(filter, 128) &&
                                     OpValidation.IsValidStringWithNullOp(filter.op);
                            hasError = !result;
                            break;
                        case "filename":
                            result = ValueValidation.IsValidStringLength(filter, 250) &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        case "holdercodelock":
                            // Same value pattern as the user field in the transaction set: one to
                            // eight letters, digits or $.
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9$]{1,8}$") &&
                                     OpValidation.IsValidStringOp(filter.op);
                            hasError = !result;
                            break;
                        default:
                            result = false;
                            hasError = true;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    // Ends the walk at the first failure so result stays false.
                    if (hasError) break;
                }
            }
            return result;
        }
    }
}
