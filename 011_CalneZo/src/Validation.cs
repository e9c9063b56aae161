/*
 * Validation attributes for request models, plus static checks for filter conditions. Each
 * attribute overrides IsValid and checks one property value: a list of codes, GUIDs, hex strings
 * or SHA-256 digests, a language identifier, or JSON text within a length limit. The attributes
 * differ on null: some accept it and others reject it. OpValidation tells which comparison
 * operators each kind of field accepts. ValueValidation checks the values of a FilterCondition for
 * length, integer, boolean, regex or date form.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Text.RegularExpressions;

namespace CalneZo
{
    public class EnsureOneElementAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            // Anything that is not an IList fails, including null, and so does an empty list.
            IList list = value as IList;
            return list != null && list.Count > 0;
        }
    }

    public class ServiceListAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            bool bValid = true;
            // null is valid. Otherwise every item must be 1 to 8 ASCII letters, digits or
            // underscores, and an empty list passes.
            if (value != null)
            {
                List<string> arrvalue = value as List<string>;

                foreach (string s in arrvalue)
                {
                    if (Regex.IsMatch(s, @"^[a-zA-Z0-9_]{1,8}$"))
                    {
                        bValid = true;
                    }
                    else
                    {
                        bValid = false;
                        break;
                    }
                }
            }
            return bValid;
        }
    }

    public class EnsureOneGuidAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            bool bValid = false;
            // Starts false, so null and an empty list both fail; one bad item makes the result
            // false.
            if (value != null)
            {
                List<string> arrvalue = value as List<string>;

                foreach (string s in arrvalue)
                {
                    // 32 hex digits with optional braces and optional hyphens after the 8th, 12th,
                    // 16th and 20th digits, so both the plain and the 8-4-4-4-12 forms pass.
                    if (Regex.IsMatch(s, @"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$"))
                    {
                        bValid = true;
                    }
                    else
                    {
                        bValid = false;
                        break;
                    }
                }
            }
            return bValid;
        }
    }

    public class LcidAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            // Anything that is not an int is accepted, null included; an int must be 0, 1033, 1034
            // or 1036.
            int? ilang = value as int?;

            if (!ilang.HasValue)
                return true;
            else
                return ilang == 0 || ilang == 1033 || ilang == 1034 || ilang == 1036;
        }
    }

    public class HexDigitsListAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            bool bValid = true;
            // null and an empty list pass; each item needs one or more hex digits and nothing
            // else.
            if (value != null)
            {
                List<string> arr = value as List<string>;

                foreach (string v in arr)
                {
                    if (Regex.IsMatch(v, @"^[0-9A-Fa-f]+$"))
                    {
                        bValid = true;
                    }
                    else
                    {
                        bValid = false;
                        break;
                    }
                }
            }
            return bValid;
        }
    }

    public class SHA256ListAttribute : ValidationAttribute
    {
        public override bool IsValid(object value)
        {
            bool bValid = false;
            if (value != null)
            {
                // The value must be a string array, or the cast throws; null fails.
                string[] arrvalue = (string[])value;

                foreach (string s in arrvalue)
                {
                    if (!Regex.IsMatch(s, @"^[0-9A-Fa-f]{64}$"))
                    {
                        bValid = false;
                        break;
                    }
                    // Every item must be exactly 64 hex digits. An empty array fails.
                    bValid = s.Length == 64;
                }
            }
            return bValid;
        }
    }

    public class JSONStringAttribute : ValidationAttribute
    {
        /// <summary>
        /// Upper bound on the trimmed length, set by the constructor.
        /// </summary>
        int MaxLength = int.MaxValue;

        public JSONStringAttribute(int length) : base()
        {
            MaxLength = length;
        }

        public override bool IsValid(object value)
        {

            bool isValid = false;
            if (value != null)
            {
                var jsontxt = value as string;
                if (!String.IsNullOrWhiteSpace(jsontxt))
                {
                    // Length is measured after trimming, so surrounding whitespace does not count
                    // against MaxLength.
                    jsontxt = jsontxt.Trim();
                    if (jsontxt.Length <= MaxLength)
                    {
                        // Only objects and arrays pass this bracket check; a bare string or number
                        // fails before parsing.
                        if ((jsontxt.StartsWith("{") && jsontxt.EndsWith("}")) || (jsontxt.StartsWith("[") && jsontxt.EndsWith("]")))
                        {
                            {
                                try
                                {
                                    // Any parse exception leaves isValid false.
                                    Newtonsoft.Json.Linq.JToken.Parse(jsontxt);
                                    isValid = true;
                                }
                                catch
                                {
                                }
                            }
                        }
                    }
                }
            }
            return isValid;
        }
    }

    public class OpValidation
    {
        /// <summary>
        /// Every check in this class compares case-insensitively in the invariant culture and
        /// throws on a null op.
        /// </summary>
        public static bool IsValidEqOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase);
        }

        public static bool IsValidEqNeqOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("neq", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Date fields also accept eqdate, besides eq and the ordering operators.
        /// </summary>
        public static bool IsValidDateOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("eqdate", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("gt", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("gte", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("lt", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("lte", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// The same set as IsValidStringWithNullOp below, minus isnull and isnotnull.
        /// </summary>
        public static bool IsValidStringOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("neq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("contains", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("startswith", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("endswith", StringComparison.InvariantCultureIgnoreCase);
        }

        public static bool IsValidStringWithNullOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("neq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("contains", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("startswith", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("endswith", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("isnull", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("isnotnull", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Numeric fields accept ordering and null tests but not the pattern operators.
        /// </summary>
        public static bool IsValidNumericOp(string op)
        {
            return op.Equals("eq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("neq", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("gt", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("gte", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("lt", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("lte", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("isnull", StringComparison.InvariantCultureIgnoreCase)
                || op.Equals("isnotnull", StringComparison.InvariantCultureIgnoreCase);
        }
    }

    public class ValueValidation
    {
        /// <summary>
        /// An empty values array passes every check in this class, since each check starts true.
        /// </summary>
        public static bool IsValidStringLength(FilterCondition condition, int maxLength)
        {
            bool isValid = true;
            // isnull and isnotnull skip the value check. Operator names here are compared
            // case-sensitively, unlike in OpValidation.
            if (condition.op != "isnull" && condition.op != "isnotnull")
            {
                foreach (string value in condition.values)
                {
                    // With maxLength 8, "ABCDEFGH" passes and a nine-character value fails;
                    // checking stops at the first failure.
                    isValid = (value.Length <= maxLength);

                    if (!isValid)
                    {
                        break;
                    }
                }
            }
            return isValid;
        }

        public static bool IsValidInteger(FilterCondition condition)
        {
            bool isValid = true;
            if (condition.op != "isnull" && condition.op != "isnotnull")
            {
                foreach (string value in condition.values)
                {
                    int num;
                    // int.TryParse uses the current culture, allows surrounding whitespace and a
                    // sign, and rejects values outside the Int32 range.
                    isValid = int.TryParse(value, out num);

                    if (!isValid)
                    {
                        break;
                    }
                }
            }
            return isValid;
        }

        public static bool IsValidBoolean(FilterCondition condition)
        {
            bool isValid = true;
            // Unlike the length and integer checks, values are checked even for isnull and
            // isnotnull.
            foreach (string value in condition.values)
            {
                isValid = value.Equals("true", StringComparison.InvariantCultureIgnoreCase)
                    || value.Equals("false", StringComparison.InvariantCultureIgnoreCase);

                if (!isValid)
                {
                    break;
                }
            }
            return isValid;
        }

        public static bool IsValidRegex(FilterCondition condition, string pattern)
        {
            bool isValid = true;
            foreach (string value in condition.values)
            {
                // An unanchored pattern matches anywhere in the value.
                isValid = System.Text.RegularExpressions.Regex.IsMatch(value, pattern);

                if (!isValid)
                {
                    break;
                }
            }
            return isValid;
        }

        public static bool IsValidAmount(FilterCondition condition)
        {
            return true;
        }

        public static bool IsValidDate(FilterCondition condition)
        {
            bool isValid = true;
            // eq accepts only today, yesterday, thisweek, thismonth and thisyear, compared
            // case-sensitively; one other value makes the result false.
            if (condition.op == "eq")
            {
                foreach (string value in condition.values)
                {
                    if (value != "today" && value != "yesterday" && value != "thisweek" && value != "thismonth" && value != "thisyear")
                    {
                        isValid = false;
                    }
                }
            }
            else
            {
                foreach (string value in condition.values)
                {
                    try
                    {
                        if (value != null)
                        {
                            // Other operators take a ten-character yyyy-MM-dd date, or else a full
                            // yyyy-MM-dd HH:mm:ss timestamp. A null value is skipped.
                            if (value.Length == "yyyy-MM-dd".Length)
                            {
                                DateTime.ParseExact(value, "yyyy-MM-dd", null);
                            }
                            else
                            {
                                DateTime.ParseExact(value, "yyyy-MM-dd HH:mm:ss", null);
                            }
                        }
                    }
                    catch
                    {
                        // The first value that fails to parse ends the loop with false.
                        isValid = false;
                        break;
                    }
                }
            }
            return isValid;
        }
    }
}
