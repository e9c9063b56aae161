/*
 * Query filter items pair an operator with a value and turn it into part of an OleDb SQL command.
 * A caller passes a clause template written with " = " and a "?" placeholder, such as "col = ?".
 * dbTransformSimpleWhereClause rewrites the operator in that template, and dbAddWhereClause
 * appends the result to CommandText while adding the matching positional parameters in the same
 * order. dbAddData adds only a parameter and binds DBNull when there is no value. The string item
 * can also build a literal clause with escaped quotes for callers that don't bind parameters.
 */
using System;
using System.Data.OleDb;

namespace CalneZo
{
    /// <summary>
    /// String filter item. A null value means no filter, so the where-clause methods add nothing,
    /// even for the Null and NotNull operators.
    /// </summary>
    public class ItemGenericQuery
    {
        public Op op { get; set; }
        public string value { get; set; }

        // --------------------------------

        public virtual void ToLower()
        {
            if (!string.IsNullOrEmpty(value))
            {
                this.value = this.value.ToLower();
            }
        }

        // --------------------------------

        public virtual void ToUpper()
        {
            if (!string.IsNullOrEmpty(value))
            {
                this.value = this.value.ToUpper();
            }
        }

        // --------------------------------

        public virtual void validate(string sregexp, string param)
        {
        }

        /// <summary>
        /// Appends a space plus the rewritten clause, so any AND/OR joining it to earlier
        /// conditions must already be in the template or in CommandText. OleDb parameters are
        /// positional, so each "?" added here gets exactly one parameter, in the same order.
        /// </summary>
        public virtual void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            if (this.value != null)
            {
                command.CommandText += " ";

                // The template becomes "col in " with its "?" removed, and one placeholder per
                // element is appended in parentheses. Value "a,b" with "col = ?" gives " col in
                // (?,?)" and two parameters, "a" and "b".
                if (this.op == Op.In)  // split on comma
                {
                    command.CommandText += this.dbTransformSimpleWhereClause(clause);

                    bool bfirst = false;
                    string tmparams = "";
                    // An empty value is not null, so it still yields one empty element, giving
                    // "(?)" bound to an empty string.
                    string[] params_ = this.value.Replace(",,", ",").Split(',');
                    foreach (string value_ in params_)
                    {
                        // bfirst turns true after the first element, so commas go only between
                        // placeholders.
                        if (bfirst)
                            tmparams += ",?";
                        else
                        {
                            bfirst = true;
                            tmparams = tmparams + "?";
                        }
                        command.Parameters.Add("?", type, length).Value = value_;
                    }
                    command.CommandText = command.CommandText + "(" + tmparams + ")";
                }
                else
                {
                    command.CommandText += this.dbTransformSimpleWhereClause(clause);

                    // Null and NotNull clauses have no placeholder left, so nothing is bound for
                    // them. Every other operator binds the value with any like wildcards added.
                    if (this.op != Op.Null && this.op != Op.NotNull)
                        command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueSTRING();
                }
            }
        }

        /// <summary>
        /// Same shape as dbAddWhereClause, but each value is inlined as a single-quoted literal
        /// with embedded quotes doubled instead of being bound as a parameter. Returns "" when the
        /// value is null.
        /// </summary>
        public virtual string dbGetLitteralWhereClause(string clause, OleDbType type, int length = 0)
        {
            string str = "";

            if (this.value != null)
            {
                str += " ";

                if (this.op == Op.In)  // split on comma
                {
                    str += this.dbTransformSimpleWhereClause(clause);

                    bool bfirst = false;
                    string tmparams = "";
                    string[] params_ = this.value.Replace(",,", ",").Split(',');
                    foreach (string value_ in params_)
                    {
                        if (bfirst)
                            tmparams += "," + "'" + value_.Replace("'", "''") + "'";
                        else
                        {
                            bfirst = true;
                            tmparams = tmparams + "'" + value_.Replace("'", "''") + "'";
                        }
                    }
                    // Value "a,b" with "col = ?" yields " col in ('a','b')".
                    str = str + "(" + tmparams + ")";
                }
                else
                {
                    // Here the "?" is stripped and the quoted literal appended after the operator.
                    // Like on "ab" with "col = ?" gives " col like 'ab%'".
                    str += this.dbTransformSimpleWhereClause(clause).Replace("?", "");

                    if (this.op != Op.Null && this.op != Op.NotNull)
                        str += string.Format("'{0}'", this.dbTransformSimpleWhereClauseRValueSTRING().Replace("'", "''"));
                }
            }
            return str;
        }

        /// <summary>
        /// Binds one parameter without touching CommandText, for commands whose placeholders are
        /// already written. A null or empty value binds DBNull with OleDbType.Empty rather than an
        /// empty string.
        /// </summary>
        public virtual void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (!string.IsNullOrEmpty(this.value))
                command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueSTRING();
            else
                command.Parameters.Add("?", OleDbType.Empty).Value = DBNull.Value;
        }

        /// <summary>
        /// Every exact " = " (spaces included) is replaced, so a template written as "col=?" passes
        /// unchanged for all operators. Operators without their own case, such as Like, LikeEnd and
        /// Contains, become " like ". A null or empty template returns "".
        /// </summary>
        public virtual string dbTransformSimpleWhereClause(string whereclause)
        {
            string str = "";

            if (string.IsNullOrEmpty(whereclause))
                return str;

            if (this.op == Op.Equal)
                str = whereclause;
            else if (this.op == Op.NotEqual)
                str = whereclause.Replace(" = ", " <> ");
            else if (this.op == Op.In)    // same than =
                str = whereclause.Replace(" = ", " in ").Replace("?", "");
            else if (this.op == Op.Null)
                str = whereclause.Replace(" = ", " is null ").Replace("?", "");
            else if (this.op == Op.NotNull)
                str = whereclause.Replace(" = ", " is not null ").Replace("?", "");
            else
                str = whereclause.Replace(" = ", " like ");
            return str;
        }

        // See properties of OleDB driver, % or *
        public virtual string dbTransformSimpleWhereClauseRValueSTRING()
        {
            // Wildcards use "%": Like matches a prefix ("ab%"), LikeEnd a suffix ("%ab"), Contains
            // any position ("%ab%"). A null or empty value returns "".
            string str = "";

            if (string.IsNullOrEmpty(this.value))
                return str;

            if (this.op == Op.Like)
                str = this.value + "%";
            else if (this.op == Op.LikeEnd)
                str = "%" + this.value;
            else if (this.op == Op.Contains)
                str = "%" + this.value + "%";
            else if (this.op == Op.Null || this.op == Op.NotNull)
                str = "";
            else
                str = this.value;
            return str;
        }

        // See properties of OleDB driver, % or *
        public virtual UInt32 dbTransformSimpleWhereClauseRValueUINT()
        {
            // Always 0 for string items. Only the integer and boolean items return a number taken
            // from their value.
            return 0;
        }
    }

    /// <summary>
    /// Integer filter. The value is a non-nullable UInt32, so dbAddWhereClause always appends its
    /// clause and parameter, even when the value is 0.
    /// </summary>
    public class ItemIntegerQuery
    {
        public OpInt op { get; set; }
        public UInt32 value { get; set; }

        public virtual void validate(string sregexp, string param)
        {
        }

        public virtual void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            command.CommandText += " ";
            command.CommandText += this.dbTransformSimpleWhereClause(clause);
            command.Parameters.Add("?", type).Value = this.dbTransformSimpleWhereClauseRValueUINT();
        }

        public virtual void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueUINT();
        }

        /// <summary>
        /// The comparison operators map to &lt;&gt;, &lt;, &gt;, &lt;= and &gt;= around the one
        /// placeholder. Any other operator keeps the template's " = ".
        /// </summary>
        public virtual string dbTransformSimpleWhereClause(string whereclause)
        {
            string str = "";

            if (string.IsNullOrEmpty(whereclause))
                return str;

            if (this.op == OpInt.Equal)
                str = whereclause;
            else if (this.op == OpInt.NotEqual)
                str = whereclause.Replace(" = ", " <> ");
            else if (this.op == OpInt.LessThan)
                str = whereclause.Replace(" = ", " < ");
            else if (this.op == OpInt.GreaterThan)
                str = whereclause.Replace(" = ", " > ");
            else if (this.op == OpInt.LessOrEqualThan)
                str = whereclause.Replace(" = ", " <= ");
            else if (this.op == OpInt.GreaterOrEqualThan)
                str = whereclause.Replace(" = ", " >= ");
            else
                str = whereclause;
            return str;
        }

        public virtual UInt32 dbTransformSimpleWhereClauseRValueUINT()
        {
            return this.value;
        }
    }

    /// <summary>
    /// Boolean filter. A null value skips the where clause. True and false are bound as 1 and 0.
    /// </summary>
    public class ItemBooleanQuery
    {
        public OpBoolean op { get; set; }
        public Boolean? value { get; set; }

        public virtual void validate(string sregexp, string param)
        {
        }

        public void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            if (this.value != null)
            {
                command.CommandText += " ";
                command.CommandText += this.dbTransformSimpleWhereClause(clause);
                command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        public void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (this.value != null)
                command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueUINT();
            else
                command.Parameters.Add("?", OleDbType.Empty).Value = DBNull.Value;
        }

        public string dbTransformSimpleWhereClause(string whereclause)
        {
            string str = "";

            if (string.IsNullOrEmpty(whereclause))
                return str;

            if (this.op == OpBoolean.Equal)
                str = whereclause;
            else if (this.op == OpBoolean.NotEqual)
                str = whereclause.Replace(" = ", " <> ");
            else
                str = whereclause;

            return str;
        }

        public string dbTransformSimpleWhereClauseRValueSTRING()
        {
            // Null maps to "0", the same as false.
            if (this.value == true)
                return "1";
            return "0";
        }

        public UInt32 dbTransformSimpleWhereClauseRValueUINT()
        {
            if (this.value == true)
                return 1;
            return 0;
        }
    }

    /// <summary>
    /// Date filter. Null and NotNull still need a non-null value to emit their clause, because the
    /// value check comes first.
    /// </summary>
    public class ItemDateTimeQuery
    {
        public OpDt op { get; set; }
        public DateTime? value { get; set; }

        public virtual void validate(string sregexp, string param)
        {
        }

        public virtual void ToLocalTime()
        {
            // A null value becomes a default DateTime converted to local time. After this call the
            // value is never null, so a later where clause will always be added.
            this.value = (this.value ?? new DateTime()).ToLocalTime();
        }

        public virtual void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            if (this.value != null)
            {
                command.CommandText += " ";
                command.CommandText += this.dbTransformSimpleWhereClause(clause);

                // The DateTime is bound as it is. Null and NotNull bind nothing because their
                // placeholder was removed.
                if (this.op != OpDt.Null && this.op != OpDt.NotNull)
                    command.Parameters.Add("?", type).Value = this.value;
            }
        }

        public virtual void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (this.value != null)
                command.Parameters.Add("?", type, length).Value = this.dbTransformSimpleWhereClauseRValueDateTime();
            else
                command.Parameters.Add("?", OleDbType.Empty).Value = DBNull.Value;
        }

        public virtual string dbTransformSimpleWhereClause(string whereclause)
        {
            string str = "";

            if (string.IsNullOrEmpty(whereclause))
                return str;

            if (this.op == OpDt.Equal)
                str = whereclause;
            else if (this.op == OpDt.NotEqual)
                str = whereclause.Replace(" = ", " <> ");
            else if (this.op == OpDt.LessThan)
                str = whereclause.Replace(" = ", " < ");
            else if (this.op == OpDt.GreaterThan)
                str = whereclause.Replace(" = ", " > ");
            else if (this.op == OpDt.LessOrEqualThan)
                str = whereclause.Replace(" = ", " <= ");
            else if (this.op == OpDt.GreaterOrEqualThan)
                str = whereclause.Replace(" = ", " >= ");
            else if (this.op == OpDt.Null)
                str = whereclause.Replace(" = ", " is null ").Replace("?", "");
            else if (this.op == OpDt.NotNull)
                str = whereclause.Replace(" = ", " is not null ").Replace("?", "");
            else
                str = whereclause;
            return str;
        }

        public virtual DateTime dbTransformSimpleWhereClauseRValueDateTime()
        {
            // Throws when the value is null, which is why dbAddData checks for null before calling
            // this.
            return this.value.Value;
        }
    }
}
