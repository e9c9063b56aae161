/*
 * Validates a list of filter conditions as a data-annotation attribute. Each condition's field
 * picks a value check and an operator check from ValueValidation and OpValidation. Checking stops
 * at the first condition that fails. A null value or an empty list counts as valid. An unknown
 * field name fails and sets ErrorMessage.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace CalneZo
{
    /// <summary>
    /// Validation attribute applied to a list of filter conditions.
    /// </summary>
    public class TRF_FIC_FilterConditionListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Returns the result for the last condition checked. Because checking stops at the first
        /// failure, any failing condition makes the result false.
        /// </summary>
        public override bool IsValid(object value)
        {
            bool bRes = true;

            // A null value is accepted, so an absent filter list passes.
            if (value != null)
            {
                bool bError = false;
                List<FilterCondition> conditions = value as List<FilterCondition>;
                foreach (FilterCondition item in conditions)
                {
                    switch (item.field)
                    {
                        case "id":
                            // Numeric fields must hold integer values and use a numeric operator.
                            bRes = ValueValidation.IsValidInteger(item) && OpValidation.IsValidNumericOp(item.op);
                            bError = !bRes;
                            break;

                        // Enum-valued fields accept only eq/neq, and every value must name a
                        // member, ignoring case. The assignments inside the conditions set bRes
                        // and bError together, and the loop stops at the first bad value.
                        case "mode":
                            bRes = OpValidation.IsValidEqNeqOp(item.op);
                            if (!(bError = !bRes))
                            {
                                HstMode mode;
                                foreach (string val in item.values)
                                    if (bError = !(bRes = Enum.TryParse(val, true, out mode)))
                                        break;
                            }
                            break;

                        case "dir":
                            bRes = OpValidation.IsValidEqNeqOp(item.op);
                            if (!(bError = !bRes))
                            {
                                HstDirection dir;
                                foreach (string val in item.values)
                                    if (bError = !(bRes = Enum.TryParse(val, true, out dir)))
                                        break;
                            }
                            break;

                        case "entitycode":
                            // The whole value must be either $AA$ or 1 to 8 letters, digits or
                            // underscores.
                            bRes = ValueValidation.IsValidRegex(item, @"^(\$AA\$|[a-zA-Z0-9_]{1,8})$") && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "protocol":
                            bRes = OpValidation.IsValidEqNeqOp(item.op);
                            if (!(bError = !bRes))
                            {
                                Protocol protocol;
                                foreach (string val in item.values)
                                    if (bError = !(bRes = Enum.TryParse(val, true, out protocol)))
                                        break;
                            }
                            break;

                        case "servicecode":
                            bRes = ValueValidation.IsValidRegex(item, @"^[a-zA-Z0-9_]{1,8}$") && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "clientcode":
                            bRes = ValueValidation.IsValidRegex(item, @"^.{1,8}$") && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "credate":
                        case "lastaccess":
                            bRes = ValueValidation.IsValidDate(item) && OpValidation.IsValidDateOp(item.op);
                            bError = !bRes;
                            break;

                        case "session":
                            // Accepts a GUID in braces with optional hyphens, optionally preceded
                            // by T or S. For example, T{01234567-89ab-cdef-0123-456789abcdef} and
                            // {0123456789abcdef0123456789abcdef} both match.
                            bRes = ValueValidation.IsValidRegex(item, @"^([TS]?){[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}}$") && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "req":
                            // Length-limited string fields differ only in their maximum length.
                            // Some also allow a null-test operator.
                            bRes = ValueValidation.IsValidStringLength(item, 50) && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "externalreference":
                            bRes = ValueValidation.IsValidStringLength(item, 255) && OpValidation.IsValidStringWithNullOp(item.op);
                            bError = !bRes;
                            break;

                        case "ackcount":
                        case "nackcount":
                            bRes = ValueValidation.IsValidInteger(item) && OpValidation.IsValidNumericOp(item.op);
                            bError = !bRes;
                            break;

                        case "filename":
                        case "repo":
                            bRes = ValueValidation.IsValidStringLength(item, 255) && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "aliasfic":
                            bRes = ValueValidation.IsValidStringLength(item, 128) && OpValidation.IsValidStringWithNullOp(item.op);
                            bError = !bRes;
                            break;

                        case "origin":
                            bRes = ValueValidation.IsValidStringLength(item, 8) && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        case "fid":
                            bRes = ValueValidation.IsValidStringLength(item, 10) && OpValidation.IsValidStringOp(item.op);
                            bError = !bRes;
                            break;

                        // Any field not listed fails the whole list, and the error message is set
                        // for the caller.
                        default:
                            bRes = false;
                            bError = true;
                            ErrorMessage = "Unknown filter name";
                            break;

                    }

                    // Stops at the first failing condition so that bRes keeps the false result.
                    if (bError)
                        break;
                }
            }
            return bRes;
        }
    }
}
