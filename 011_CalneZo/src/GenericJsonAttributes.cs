/*
 * Two validation attributes that run the standard regex and max-length checks on the value string
 * inside an ItemGenericQuery instead of on the item itself. A null item passes both checks. For
 * the In operator, the regex variant checks each comma-separated element on its own, so one bad
 * element fails the whole item.
 */
using System.ComponentModel.DataAnnotations;

namespace CalneZo
{
    public class RegularExpressionItemGenericQuery : RegularExpressionAttribute
    {
        public RegularExpressionItemGenericQuery(string pattern) : base(pattern) { }

        public override bool IsValid(object value)
        {
            if (value == null)
            {
                return true;
            }

            ItemGenericQuery param = (ItemGenericQuery)value;
            if (param.op == Op.In)
            {
                // Collapsing ",," to "," splits "a,,b" into "a" and "b", so each list element gets
                // the same pattern as a single value.
                string[] params_ = param.value.Replace(",,", ",").Split(',');
                foreach (string value_ in params_)
                {
                    if (!base.IsValid(value_))
                        return false;
                }

                return true;
            }
            else
                return base.IsValid(param.value);
        }
    }

    public class MaxLengthItemGenericQuery : MaxLengthAttribute
    {
        public MaxLengthItemGenericQuery(int length) : base(length) { }

        public override bool IsValid(object value)
        {
            if (value == null)
            {
                return true;
            }

            ItemGenericQuery param = (ItemGenericQuery)value;
            // Only the inner string's length is measured, not the item object.
            return base.IsValid(param.value);
        }
    }
}
