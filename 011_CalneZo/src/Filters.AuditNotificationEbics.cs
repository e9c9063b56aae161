/*
 * For four lists (audit log, notification history, EBICS banks and EBICS-T identities), pairs a
 * validation attribute that checks each request condition by field name with an IRapiFilter that
 * maps the same fields to database columns and formats their values. DbFilterClause.ToString
 * drives each filter: Validate, then GetValues, which may rewrite the operator (eq with several
 * values to in, eq on a date to between), then ToDBColumn. The Validate overrides do nothing, so
 * field, operator and value checks rest on the attributes, while ToDBColumn and GetValues throw on
 * a field or value they cannot map. Fields stored as numbers turn their enum names into those
 * numbers through EnumNumber.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;

namespace CalneZo
{
    /// <summary>Checks the audit log filter (EVENT).</summary>
    public class EVENT_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Returns true for a null list; otherwise the value is read as a
        /// List&lt;FilterCondition&gt; and checked condition by condition. ErrorMessage is set only
        /// for an unknown field; any other failure keeps the attribute's existing message.
        /// </summary>
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "id":
                            // An id needs integer values and a numeric operator.
                            result = ValueValidation.IsValidInteger(filter) && OpValidation.IsValidNumericOp(filter.op);
                            break;
                        case "date":
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            break;
                        case "type":
                            // Only eq/neq, and every value must parse as an HstType name,
                            // case-insensitively; Enum.TryParse also accepts a numeric string,
                            // which EnumNumber later passes through as that number.
                            result = OpValidation.IsValidEqNeqOp(filter.op) && Array.TrueForAll(filter.values, v => Enum.TryParse(v, true, out HstType _));
                            break;
                        case "domain":
                        case "module":
                        case "user":
                            result = ValueValidation.IsValidStringLength(filter, 255) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "detail":
                            result = ValueValidation.IsValidStringLength(filter, 1024) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        default:
                            result = false;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    // Stops at the first failure, so a later valid condition cannot overwrite the
                    // false result.
                    if (!result) break;
                }
            }
            return result;
        }
    }

    public class EVENT_Filter : IRapiFilter
    {
        /// <summary>
        /// Nothing to do here: the EVENT attribute has already checked fields, operators and
        /// values.
        /// </summary>
        public override void Validate(FilterCondition condition)
        {
        }

        /// <summary>
        /// Any field the attribute accepts maps to one audit column; any other field throws with
        /// the field name as the message.
        /// </summary>
        public override string ToDBColumn(FilterCondition condition)
        {
            switch (condition.field)
            {
                case "id": return "AUDITID";
                case "date": return "DATETIME_EVT";
                case "type": return "TYPE_EVT";
                case "domain": return "NOMDOM";
                case "module": return "NOMMODULE";
                case "user": return "NOMUTILISATEUR";
                case "detail": return "LIBELLE1";
            }
            throw new Exception(condition.field);
        }

        public override string GetValues(FilterCondition condition)
        {
            // Under eq the value is a named period (today, thisweek, and so on) and the operator
            // becomes between; under other operators it must convert to a date or the field name
            // is thrown.
            if (condition.field == "date")
                return FormatDate(condition);
            // Type names become stored numbers, unquoted: eq with ["a","b"] gives TYPE_EVT IN
            // (n1,n2).
            if (condition.field == "type")
                return FormatValues(condition, EnumNumber<HstType>);
            // Under operators other than eq/neq, FormatValues returns the bare value, unquoted, so
            // it must parse as an int here: gt with "10" gives AUDITID > 10, while "10x" throws;
            // eq/neq values are quoted instead.
            if (condition.field == "id" && condition.op != "eq" && condition.op != "neq" && !int.TryParse(condition.values[0], out int _))
                throw new Exception(condition.field);
            return FormatValues(condition);
        }

        /// <summary>The text of an event, held in pieces in LIBELLE1 to LIBELLE4.</summary>
        public static string GetFormattedLabel(IDataRecord record)
        {
            // Joins the non-null pieces of LIBELLE1 to LIBELLE4 in order and trims only the ends,
            // so "Abc " followed by DBNull and then "def" gives "Abc def". The record must expose
            // all four columns by name.
            string label = string.Empty;
            for (int i = 1; i <= 4; i++)
            {
                object o = record["LIBELLE" + i];
                if (o != null && o != DBNull.Value)
                    label += o.ToString();
            }
            return label.Trim();
        }
    }

    /// <summary>Checks the notification history filter (HST_NTF).</summary>
    public class HST_NTF_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Same walk as the audit attribute: true on null, stop at the first failing condition,
        /// message set only for an unknown field.
        /// </summary>
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "id":
                            result = ValueValidation.IsValidInteger(filter) && OpValidation.IsValidNumericOp(filter.op);
                            break;
                        case "date":
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            break;
                        case "type":
                            result = OpValidation.IsValidEqNeqOp(filter.op) && Array.TrueForAll(filter.values, v => Enum.TryParse(v, true, out HstType _));
                            break;
                        case "protocolname":
                            // The protocol must be an NtfProtocol name, which GetValues turns into
                            // its stored number.
                            result = OpValidation.IsValidEqNeqOp(filter.op) && Array.TrueForAll(filter.values, v => Enum.TryParse(v, true, out NtfProtocol _));
                            break;
                        case "tabentitycode":
                            // Either the literal $AA$ or one to eight letters, digits or
                            // underscores.
                            result = ValueValidation.IsValidRegex(filter, "^(\\$AA\\$|[a-zA-Z0-9_]{1,8})$") && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "alias":
                            // An alias is at most 8 characters long.
                            result = ValueValidation.IsValidStringLength(filter, 8) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "objet":
                        case "tracefile":
                        case "domain":
                        case "internalref":
                        case "externalref":
                            result = ValueValidation.IsValidStringLength(filter, 255) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        default:
                            result = false;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    if (!result) break;
                }
            }
            return result;
        }
    }

    public class HST_NTF_Filter : IRapiFilter
    {
        public override void Validate(FilterCondition condition)
        {
        }

        public override string ToDBColumn(FilterCondition condition)
        {
            switch (condition.field)
            {
                // Every column carries the TR alias, so the query this filter is appended to must
                // name its table TR.
                case "id": return "TR.IDHSTNTF";
                case "date": return "TR.DATENTF";
                case "type": return "TR.TYPE";
                case "protocolname": return "TR.TYPENTF";
                case "tabentitycode": return "TR.VPNAME";
                case "alias": return "TR.ALIASNTF";
                case "objet": return "TR.OBJECT";
                case "tracefile": return "TR.NOMFICTRACE";
                case "domain": return "TR.NOMDOM";
                case "internalref": return "TR.NUMREQINT";
                case "externalref": return "TR.NUMREQEX";
            }
            throw new Exception(condition.field);
        }

        public override string GetValues(FilterCondition condition)
        {
            if (condition.field == "date")
                return FormatDate(condition);
            if (condition.field == "type")
                return FormatValues(condition, EnumNumber<HstType>);
            // Protocol names become stored NtfProtocol numbers, just as type names become HstType
            // numbers.
            if (condition.field == "protocolname")
                return FormatValues(condition, EnumNumber<NtfProtocol>);
            // Same integer guard as the audit id: only eq/neq quote the value, so any other
            // operator needs a parsable int.
            if (condition.field == "id" && condition.op != "eq" && condition.op != "neq" && !int.TryParse(condition.values[0], out int _))
                throw new Exception(condition.field);
            return FormatValues(condition);
        }
    }

    /// <summary>Checks the EBICS bank list filter.</summary>
    public class EbicsBankList_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Same walk and stop rule as the other attributes, for the bank list fields.
        /// </summary>
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "code":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9_]{1,8}$") && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "label":
                        case "url":
                            result = ValueValidation.IsValidStringLength(filter, 255) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "biccode":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9]{1,11}$") && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "hostid":
                            result = ValueValidation.IsValidStringLength(filter, 35) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "suspended":
                            // suspended takes boolean values and only eq/neq, matching the 1/0
                            // that GetValues writes.
                            result = ValueValidation.IsValidBoolean(filter) && OpValidation.IsValidEqNeqOp(filter.op);
                            break;
                        case "version":
                            // Only versions that ToProtocolVersion maps pass, so the throw in
                            // GetValues is reached only by a condition that skipped this check.
                            result = OpValidation.IsValidEqNeqOp(filter.op) && Array.TrueForAll(filter.values, v => EbicsBankList_Filter.ToProtocolVersion(v) != null);
                            break;
                        default:
                            result = false;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    if (!result) break;
                }
            }
            return result;
        }
    }

    public class EbicsBankList_Filter : IRapiFilter
    {
        public override void Validate(FilterCondition condition)
        {
        }

        /// <summary>The PROTOV stored for a version, by name (v24) or by its JSON value (2.4).</summary>
        public static string ToProtocolVersion(string version)
        {
            // Case-insensitive and null-tolerant through ?.: "V25" and "2.5" both give "H004"; any
            // other value, or null, gives null.
            switch (version?.ToLowerInvariant())
            {
                case "v24": case "2.4": return "H003";
                case "v25": case "2.5": return "H004";
                case "v30": case "3.0": return "H005";
            }
            return null;
        }

        public override string ToDBColumn(FilterCondition condition)
        {
            switch (condition.field)
            {
                // Columns come from the aliases E, S, D and M, so the bank query must join tables
                // under those names.
                case "code": return "E.VPNAME";
                case "label": return "E.NOM";
                case "suspended": return "E.VALIDITE_CONTRAT";
                case "biccode": return "S.IDBIC";
                case "hostid": return "D.HOSTID";
                case "url": return "M.URL";
                case "version": return "D.PROTOV";
            }
            throw new Exception(condition.field);
        }

        public override string GetValues(FilterCondition condition)
        {
            // "true" in any case becomes 1 and every other value 0, unquoted: eq with
            // ["true","false"] gives E.VALIDITE_CONTRAT IN (1,0).
            if (condition.field == "suspended")
                return FormatValues(condition, v => v.Equals("true", StringComparison.InvariantCultureIgnoreCase) ? "1" : "0");
            // The version becomes its quoted PROTOV code: eq "3.0" gives D.PROTOV = 'H005'; an
            // unmapped value throws with that value as the message.
            if (condition.field == "version")
                return FormatValues(condition, v => string.Format("'{0}'", ToProtocolVersion(v) ?? throw new Exception(v)));
            // Text fields are quoted under eq/neq; under contains, startswith or endswith the bare
            // value, with its quotes doubled, goes inside the LIKE pattern.
            return FormatValues(condition);
        }
    }

    /// <summary>Checks the EBICS-T identity list filter.</summary>
    public class EbicsTIdentityList_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Same walk and stop rule, for the EBICS-T identity list fields.
        /// </summary>
        public override bool IsValid(object value)
        {
            var result = true;
            if (value != null)
            {
                foreach (var filter in value as List<FilterCondition>)
                {
                    switch (filter.field)
                    {
                        case "hostid":
                        case "userid":
                        case "partnerid":
                            result = ValueValidation.IsValidStringLength(filter, 35) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "identitycode":
                        case "bankcode":
                        case "servicecode":
                        case "clientcode":
                            result = ValueValidation.IsValidRegex(filter, "^[a-zA-Z0-9_]{1,8}$") && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "bankname":
                        case "servicename":
                        case "clientname":
                            result = ValueValidation.IsValidStringLength(filter, 255) && OpValidation.IsValidStringOp(filter.op);
                            break;
                        case "state":
                            // state takes EbicsState names under eq/neq, stored as numbers.
                            result = OpValidation.IsValidEqNeqOp(filter.op) && Array.TrueForAll(filter.values, v => Enum.TryParse(v, true, out EbicsState _));
                            break;
                        case "initialized":
                            // initialized is a date and takes the date operators, including the
                            // named periods under eq.
                            result = ValueValidation.IsValidDate(filter) && OpValidation.IsValidDateOp(filter.op);
                            break;
                        default:
                            result = false;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }
                    if (!result) break;
                }
            }
            return result;
        }
    }

    public class EbicsTIdentityList_Filter : IRapiFilter
    {
        public override void Validate(FilterCondition condition)
        {
        }

        public override string ToDBColumn(FilterCondition condition)
        {
            switch (condition.field)
            {
                // Columns come from the aliases T1, B and T2, which the identity query must
                // define.
                case "hostid": return "T1.HOSTID";
                case "userid": return "T1.USERID";
                case "partnerid": return "T1.PARTNERID";
                case "identitycode": return "T1.ALIAS";
                case "state": return "T1.STATE";
                case "initialized": return "T1.INITDATE";
                case "bankcode": return "T1.VPNAME";
                case "bankname": return "B.NOM";
                case "servicecode": return "T2.VXNAME";
                case "servicename": return "T2.LIBELLE";
                case "clientcode": return "T2.VCNAME";
                case "clientname": return "T2.NOM";
            }
            throw new Exception(condition.field);
        }

        public override string GetValues(FilterCondition condition)
        {
            // Under eq, "today" becomes T1.INITDATE BETWEEN midnight AND 23:59:59 of the same day.
            if (condition.field == "initialized")
                return FormatDate(condition);
            // State names become the EbicsState numbers stored in T1.STATE.
            if (condition.field == "state")
                return FormatValues(condition, EnumNumber<EbicsState>);
            return FormatValues(condition);
        }
    }
}
