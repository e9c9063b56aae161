/*
 * Checks a list of filter conditions against a rule table keyed by field name. Each field selects
 * a check on its values and a check on its operator, using the ValueValidation and OpValidation
 * helpers, enum parsing for the protocol fields, or S_TFI_Filter.FromState for states. Conditions
 * are checked in list order, and the first failing one ends the scan, so the result returned is
 * that condition's result. A null value or an empty list returns true. Only an unknown field name
 * sets ErrorMessage; other failures keep whatever message the attribute already carries.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace CalneZo
{
    public class S_TFI_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// bret holds the running result returned at the end, and bError tells the outer loop to
        /// stop. Every case assigns both from the same outcome, so a later valid condition can't
        /// hide an earlier failure: the loop has already ended by then.
        /// </summary>
        public override bool IsValid(object value)
        {
            bool bret = true;
            if (value != null)
            {
                bool bError = false;
                // The switch on the field name decides both the value rule and the operator family
                // allowed for that field. Adding a filterable field means adding a case here, or
                // the default case rejects it.
                foreach (FilterCondition condition in (value as List<FilterCondition>))
                {
                    switch (condition.field)
                    {
                        case "entitycode":
                            // entitycode accepts either the literal token $AA$ or 1 to 8 letters,
                            // digits or underscores, with string operators. The check runs once
                            // per entry in values. An empty values array leaves both flags as they
                            // were.
                            foreach (string entity in condition.values)
                            {
                                bret = ValueValidation.IsValidRegex(condition, "^(\\$AA\\$|[a-zA-Z0-9_]{1,8})$") && OpValidation.IsValidStringOp(condition.op);
                                bError = !bret;
                            }
                            break;
                        case "servicecode":
                            bret = ValueValidation.IsValidRegex(condition, "^[a-zA-Z0-9_]{1,8}$") && OpValidation.IsValidStringOp(condition.op);
                            bError = !bret;
                            break;
                        case "clientcode":
                            // clientcode accepts any 1 to 8 characters, not only word characters.
                            bret = ValueValidation.IsValidRegex(condition, "^.{1,8}$") && OpValidation.IsValidStringOp(condition.op);
                            bError = !bret;
                            break;
                        case "id":
                        case "previousreference":
                            // Both reference fields take integer values and the numeric operator
                            // set.
                            bret = ValueValidation.IsValidInteger(condition) && OpValidation.IsValidNumericOp(condition.op);
                            bError = !bret;
                            break;
                        case "protocol":
                            // For protocol, a bad operator takes the break just below, which
                            // leaves the switch at once and skips value parsing. Otherwise every
                            // value must name a SignatureProtocol member, matched ignoring case.
                            // The first name that fails to parse ends the inner loop with bret
                            // false.
                            bret = OpValidation.IsValidEqNeqOp(condition.op);
                            bError = !bret;
                            if (!bret)
                            {
                                break;
                            }

                            {
                                foreach (string statusName in condition.values)
                                {
                                    // Only the success of the parse matters here; the parsed value
                                    // is discarded.
                                    bret = System.Enum.TryParse(statusName, true, out SignatureProtocol protocol);
                                    bError = !bret;
                                    if (bError)
                                    {
                                        break;
                                    }
                                }
                            }

                            break;
                        case "secprottype":
                            // secprottype follows the same operator-then-names pattern as
                            // protocol, using SignatureSecurityProtocol.
                            bret = OpValidation.IsValidEqNeqOp(condition.op);
                            bError = !bret;
                            if (!bret)
                            {
                                break;
                            }

                            {
                                foreach (string statusName in condition.values)
                                {
                                    bret = System.Enum.TryParse(statusName, true, out SignatureSecurityProtocol protocol);
                                    bError = !bret;
                                    if (bError)
                                    {
                                        break;
                                    }
                                }
                            }

                            break;
                        case "locktype":
                            // locktype takes integer values, but only eq and neq, unlike the
                            // numeric reference fields above.
                            bret = ValueValidation.IsValidInteger(condition) && OpValidation.IsValidEqNeqOp(condition.op);
                            bError = !bret;
                            break;
                        case "vtotamount":
                        case "sigamount":
                        case "rftamount":
                        case "rjtamount":
                            bret = ValueValidation.IsValidAmount(condition) && OpValidation.IsValidNumericOp(condition.op);
                            bError = !bret;
                            break;
                        case "appid":
                            // appid allows up to 250 characters and the string operator set that
                            // includes null tests.
                            bret = ValueValidation.IsValidStringLength(condition, 250) && OpValidation.IsValidStringWithNullOp(condition.op);
                            bError = !bret;
                            break;
                        case "vexecutiondate":
                        case "credate":
                        case "adddate":
                        case "lockdate":
                        case "prepadate":
                            // The five date fields share one value check and the date operator
                            // set.
                            bret = ValueValidation.IsValidDate(condition) && OpValidation.IsValidDateOp(condition.op);
                            bError = !bret;
                            break;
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
                            // The main external reference and the ten numbered ones share a
                            // 128-character limit and the string-with-null operators.
                            bret = ValueValidation.IsValidStringLength(condition, 128) && OpValidation.IsValidStringWithNullOp(condition.op);
                            bError = !bret;
                            break;
                        case "filename":
                            bret = ValueValidation.IsValidStringLength(condition, 250) && OpValidation.IsValidStringOp(condition.op);
                            bError = !bret;
                            break;
                        case "holdercodelock":
                            // holdercodelock also allows dollar signs. The words true and false
                            // pass this pattern as well.
                            bret = ValueValidation.IsValidRegex(condition, "^[a-zA-Z0-9$]{1,8}$") && OpValidation.IsValidStringOp(condition.op);
                            bError = !bret;
                            break;
                        case "lockdescription":
                            // lockdescription has the longest limit here, 512 characters, and
                            // plain string operators.
                            bret = ValueValidation.IsValidStringLength(condition, 512) && OpValidation.IsValidStringOp(condition.op);
                            bError = !bret;
                            break;
                        case "islocked":
                        case "vurgent":
                        case "withrejects":
                        case "withrefusals":
                        case "isinternalsignature":
                        case "isantifraudrejected":
                        case "cntrstate":
                            // Boolean-valued flags allow only eq and neq.
                            bret = ValueValidation.IsValidBoolean(condition) && OpValidation.IsValidEqNeqOp(condition.op);
                            bError = !bret;
                            break;
                        case "state":
                            // The operator result is set first, and only an exception from
                            // FromState can lower it. Example: op "gt" with values ["signed"]
                            // leaves bret false, then bError becomes true on the first value and
                            // the loop stops.
                            bret = OpValidation.IsValidEqNeqOp(condition.op);
                            foreach (string state in condition.values)
                            {
                                try
                                {
                                    S_TFI_Filter.FromState(state);
                                }
                                catch
                                {
                                    // Any exception from FromState, whatever its type, counts as
                                    // an unknown state name.
                                    bret = false;
                                }

                                bError = !bret;
                                if (bError)
                                {
                                    break;
                                }
                            }

                            break;
                        default:
                            // An unrecognised field fails the whole list and is the only case that
                            // sets a specific ErrorMessage.
                            bret = false;
                            bError = true;
                            ErrorMessage = "Unknown filter name";
                            break;
                    }

                    // Stopping here keeps bret false for the return below once any condition
                    // fails.
                    if (bError)
                    {
                        break;
                    }
                }
            }

            return bret;
        }
    }
}
