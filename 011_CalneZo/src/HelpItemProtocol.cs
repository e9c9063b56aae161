/*
 * Turns protocol, network and entity filter values into numeric codes and appends them as
 * positional OLE DB parameters to a command being built. ItemProtocolQuery holds a Protocol value
 * and an OpInt operator. Its dbAddWhereClause rewrites the caller's clause fragment through
 * dbTransformSimpleWhereClause and binds the code from dbTransformSimpleWhereClauseRValueUINT,
 * while dbAddData binds only the code. ItemProtocolPDSQuery swaps in a second code table and binds
 * DBNull when no filter is set. The static tables convert between Protocol or Network values and
 * their codes, and ConvertComProtocol maps Protocol to SignatureProtocol by name.
 */
using System;
using System.Linq;
using System.Web;
using System.Data.OleDb;

namespace CalneZo
{
    /// <summary>
    /// The filter is inactive when value is All or the enum's zero value, and both db methods then
    /// leave the command untouched.
    /// </summary>
    public class ItemProtocolQuery
    {
        /// <summary>
        /// Starts as All, so a fresh instance adds nothing to a command until value is set.
        /// </summary>
        public Protocol value {get; set;} = Protocol.All;
        /// <summary>
        /// Left at OpInt's zero value unless set; only NotEqual changes the clause text.
        /// </summary>
        public OpInt op { get; set; }

        /// <summary>
        /// Each protocol maps to a distinct power of two, e.g. Http gives 131072 (2^17), and All,
        /// None or any unlisted member fall through to 0. The same code can name a different
        /// protocol in GetPDSProtocol: 134217728 is As2 here but Ebics there.
        /// </summary>
        public static uint GetProtocol(Protocol protocol)
        {
            uint retval = 0;

            switch (protocol)
            {
                case Protocol.Ebics:
                    retval = 268435456u;
                    break;

                case Protocol.Http:
                    retval = 131072u;
                    break;

                case Protocol.Ftp:
                    retval = 128u;
                    break;

                case Protocol.Mom:
                    retval = 524288u;
                    break;

                case Protocol.Sftp:
                    retval = 536870912u;
                    break;

                case Protocol.PeSITD:
                    retval = 2u;
                    break;

                case Protocol.PeSITE:
                    retval = 4u;
                    break;

                case Protocol.Swift:
                    retval = 67108864u;
                    break;

                case Protocol.Soap:
                    retval = 33554432u;
                    break;

                case Protocol.X400:
                    retval = 262144u;
                    break;

                case Protocol.Padef:
                    retval = 1073741824u;
                    break;

                case Protocol.OFtp:
                    retval = 16777216u;
                    break;

                case Protocol.External:
                    retval = 1048576u;
                    break;

                case Protocol.File:
                    retval = 4194304u;
                    break;

                case Protocol.Email:
                    retval = 256u;
                    break;

                case Protocol.Etebac3:
                    retval = 32u;
                    break;
                case Protocol.As2:
                    retval = 134217728u;
                    break;


            }

            return retval;
        }

        /// <summary>
        /// Reverse of the table above, chosen when the argument is an int; every code in that table
        /// is at most 2^30, so a uint code cast to int keeps its value. Any code not listed,
        /// including 0 or a sum of bits such as 130, returns Ebics rather than All or None.
        /// </summary>
        public static Protocol GetProtocol(int protocol)
        {
            Protocol retval = Protocol.Ebics;

            switch (protocol)
            {
                case 268435456:
                    retval = Protocol.Ebics;
                    break;

                case 131072:
                    retval = Protocol.Http;
                    break;

                case 128:
                    retval = Protocol.Ftp;
                    break;

                case 524288:
                    retval = Protocol.Mom;
                    break;

                case 536870912:
                    retval = Protocol.Sftp;
                    break;

                case 2:
                    retval = Protocol.PeSITD;
                    break;

                case 4:
                    retval = Protocol.PeSITE;
                    break;

                case 67108864:
                    retval = Protocol.Swift;
                    break;

                case 33554432:
                    retval = Protocol.Soap;
                    break;

                case 262144:
                    retval = Protocol.X400;
                    break;

                case 1073741824:
                    retval = Protocol.Padef;
                    break;

                case 16777216:
                    retval = Protocol.OFtp;
                    break;

                case 1048576:
                    retval = Protocol.External;
                    break;

                case 4194304:
                    retval = Protocol.File;
                    break;

                case 256:
                    retval = Protocol.Email;
                    break;

                case 32:
                    retval = Protocol.Etebac3;
                    break;

                case 134217728:
                    retval = Protocol.As2;
                    break;
            }

            return retval;
        }
        /// <summary>
        /// Second code table, used by ItemProtocolPDSQuery; same shape as GetProtocol with
        /// different bits, e.g. Http is 4096 here against 131072 there, while Ftp is 128 in both.
        /// Unlisted members give 0.
        /// </summary>
        public static uint GetPDSProtocol(Protocol protocol)
        {
            uint retval = 0;

            switch (protocol)
            {
                case Protocol.Ebics:
                    retval = 134217728u;
                    break;

                case Protocol.Http:
                    retval = 4096u;
                    break;

                case Protocol.Ftp:
                    retval = 128u;
                    break;

                case Protocol.Mom:
                    retval = 1048576u;
                    break;

                case Protocol.Sftp:
                    retval = 268435456u;
                    break;

                case Protocol.PeSITD:
                    retval = 2u;
                    break;

                case Protocol.PeSITE:
                    retval = 4u;
                    break;

                case Protocol.Swift:
                    retval = 33554432u;
                    break;

                case Protocol.Soap:
                    retval = 8388608u;
                    break;

                case Protocol.X400:
                    retval = 262144u;
                    break;

                case Protocol.Padef:
                    retval = 536870912u;
                    break;

                case Protocol.OFtp:
                    retval = 2097152u;
                    break;

                case Protocol.External:
                    retval = 65536u;
                    break;

                case Protocol.File:
                    retval = 32768u;
                    break;

                case Protocol.Email:
                    retval = 524288u;
                    break;

                case Protocol.Etebac3:
                    retval = 32u;
                    break;

                case Protocol.As2:
                    retval = 67108864u;
                    break;

            }

            return retval;
        }
        /// <summary>
        /// Maps each Protocol to the SignatureProtocol member of the same name; None and any member
        /// not listed give SignatureProtocol.None. All maps to SignatureProtocol.All, whereas the
        /// code tables turn All into 0.
        /// </summary>
        public static SignatureProtocol ConvertComProtocol(Protocol protocol)
        {
            SignatureProtocol computedprotocol = SignatureProtocol.None;
            switch (protocol)
            {
                case Protocol.Ftp:
                    computedprotocol = SignatureProtocol.Ftp;
                    break;
                case Protocol.Http:
                    computedprotocol = SignatureProtocol.Http;
                    break;
                case Protocol.Ebics:
                    computedprotocol = SignatureProtocol.Ebics;
                    break;
                case Protocol.Email:
                    computedprotocol = SignatureProtocol.Email;
                    break;
                case Protocol.Sftp:
                    computedprotocol = SignatureProtocol.Sftp;
                    break;
                case Protocol.PeSITD:
                    computedprotocol = SignatureProtocol.PeSITD;
                    break;
                case Protocol.PeSITE:
                    computedprotocol = SignatureProtocol.PeSITE;
                    break;
                case Protocol.Swift:
                    computedprotocol = SignatureProtocol.Swift;
                    break;
                case Protocol.Etebac3:
                    computedprotocol = SignatureProtocol.Etebac3;
                    break;
                case Protocol.External:
                    computedprotocol = SignatureProtocol.External;
                    break;
                case Protocol.X400:
                    computedprotocol = SignatureProtocol.X400;
                    break;
                case Protocol.Mom:
                    computedprotocol = SignatureProtocol.Mom;
                    break;
                case Protocol.All:
                    computedprotocol = SignatureProtocol.All;
                    break;
                case Protocol.File:
                    computedprotocol = SignatureProtocol.File;
                    break;
                case Protocol.Padef:
                    computedprotocol = SignatureProtocol.Padef;
                    break;
                case Protocol.Soap:
                    computedprotocol = SignatureProtocol.Soap;
                    break;
                case Protocol.OFtp:
                    computedprotocol=SignatureProtocol.OFtp;
                    break;
                case Protocol.As2:
                    computedprotocol = SignatureProtocol.As2;
                    break;
                case Protocol.None:
                default:
                    break;
            }
            return computedprotocol;
        }
        virtual public void validate(string sregexp, string param)
        {
        }

        /// <summary>
        /// Appends a space and the transformed clause to CommandText, then adds one '?' parameter
        /// holding the code. OLE DB binds '?' by position, so the fragment should hold exactly one
        /// placeholder and the calls must run in placeholder order. Example: value Http, op
        /// NotEqual, clause "AND proto = ?" appends " AND proto &lt;&gt; ?" bound to 131072.
        /// </summary>
        virtual public void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            string strClause;

            // With All or the zero value, neither text nor a parameter is added, so placeholders
            // and parameters stay paired.
            if (value != default(Protocol) && value != Protocol.All)
            {
                command.CommandText += " ";
                strClause = dbTransformSimpleWhereClause(clause);
                command.CommandText += strClause;
                command.Parameters.Add("?",type).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        /// <summary>
        /// Binds only the parameter, for SQL that already holds its placeholder. With no active
        /// filter nothing is added here, unlike the PDS override, which binds DBNull.
        /// </summary>
        virtual public void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (value != default(Protocol) && value != Protocol.All)
            {
                command.Parameters.Add("?", type, length).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        /// <summary>
        /// Returns empty for null or empty input. NotEqual replaces every " = " with " &lt;&gt; ",
        /// matching only an equals sign with a space on each side, so "a=?" stays unchanged; Equal
        /// and any other operator return the text as given.
        /// </summary>
        virtual public string dbTransformSimpleWhereClause(string whereclause)
        {
            string retval = "";

            if (string.IsNullOrEmpty(whereclause))
            {
                return retval;
            }

            switch (op)
            {
                case OpInt.Equal:
                    retval = whereclause;
                    break;

                case OpInt.NotEqual:

                    retval = whereclause.Replace(" = ", " <> ");
                    break;

                default:
                    retval = whereclause;
                    break;
            }
            return retval;
        }

        /// <summary>
        /// Uses the first code table. Both db methods reach it through a virtual call, so the PDS
        /// override changes what they bind.
        /// </summary>
        virtual public uint dbTransformSimpleWhereClauseRValueUINT()
        {
            return GetProtocol(value);
        }
    }

    /// <summary>
    /// Same filter test as the base class, but codes come from GetPDSProtocol and dbAddData adds a
    /// parameter even when no filter is set.
    /// </summary>
    public class ItemProtocolPDSQuery : ItemProtocolQuery
    {
        /// <summary>
        /// Same steps as the base method; the bound code differs only through the overridden
        /// dbTransformSimpleWhereClauseRValueUINT.
        /// </summary>
        override public void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            string strClause;

            if (value != default(Protocol) && value != Protocol.All)
            {
                command.CommandText += " ";
                strClause = dbTransformSimpleWhereClause(clause);
                command.CommandText += strClause;
                command.Parameters.Add("?", type).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        /// <summary>
        /// Always adds exactly one parameter: the PDS code when a filter is set, else DBNull typed
        /// Empty, so a fixed set of placeholders gets a value either way.
        /// </summary>
        override public void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (value != default(Protocol) && value != Protocol.All)
            {
                command.Parameters.Add("?", type, length).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
            else
            {
                command.Parameters.Add("?", System.Data.OleDb.OleDbType.Empty).Value = DBNull.Value;
            }
        }

        /// <summary>
        /// Returns 0 for All or the zero value; e.g. Sftp gives 268435456 here.
        /// </summary>
        override public uint dbTransformSimpleWhereClauseRValueUINT()
        {
            uint retval = 0;

            if (value != default(Protocol) && value != Protocol.All)
                retval = ItemProtocolQuery.GetPDSProtocol(value);
            return retval;
        }

    }

    public class ItemNetworkQuery
    {
        /// <summary>
        /// Defaults to Tcpip, whose code 2 is also the fallback in both conversions.
        /// </summary>
        public Network value { get; set; } = Network.Tcpip;
        public OpInt op { get; set; }

        /// <summary>
        /// Unlisted members give 2, the same as Tcpip. Null maps to 2147483648 (2^31), the only
        /// code above int range.
        /// </summary>
        public static uint GetNetwork(Network protocol)
        {
            uint retval = 2u;

            switch (protocol)
            {
                case Network.Tcpip:
                    retval = 2u;
                    break;

                case Network.Isdn:
                    retval = 16u;
                    break;

                case Network.Psn:
                    retval = 128u;
                    break;

                case Network.X25:
                    retval = 1u;
                    break;

                case Network.Null:
                    retval = 2147483648u;
                    break;
            }

            return retval;
        }

        /// <summary>
        /// Reverse lookup; unmatched codes give Tcpip.
        /// </summary>
        public static Network GetNetwork(int protocol)
        {
            Network retval = Network.Tcpip;

            switch (protocol)
            {
                case 2:
                    retval = Network.Tcpip;
                    break;

                case 16:
                    retval = Network.Isdn;
                    break;

                case 128:
                    retval = Network.Psn;
                    break;

                case 1:
                    retval = Network.X25;
                    break;

                // int.MinValue has the same 32 bits as the uint 2147483648 that
                // GetNetwork(Network) returns for Null, so a code cast unchecked to int lands
                // here.
                case int.MinValue:
                    retval = Network.Null;
                    break;
            }

            return retval;
        }

    }

    /// <summary>
    /// Filter whose code is the Entity enum's own numeric value rather than a table entry; it is
    /// active whenever value is not the zero member.
    /// </summary>
    public class ItemEntityQuery
    {
        public Entity value { get; set; }
        public OpInt op { get; set; }

        virtual public void validate(string sregexp, string param)
        {
        }

        virtual public void dbAddWhereClause(OleDbCommand command, string clause, OleDbType type, int length = 0)
        {
            // Only the zero value disables this filter; Entity has no All check.
            if (value != default(Entity))
            {
                command.CommandText += " ";
                string strClause = dbTransformSimpleWhereClause(clause);
                command.CommandText += strClause;
                command.Parameters.Add("?",type).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        virtual public void dbAddData(OleDbCommand command, OleDbType type, int length = 0)
        {
            if (value != default(Entity))
            {
                command.Parameters.Add("?", type, length).Value = dbTransformSimpleWhereClauseRValueUINT();
            }
        }

        /// <summary>
        /// Same transform as in ItemProtocolQuery; Equal simply falls into the default branch.
        /// </summary>
        virtual public string dbTransformSimpleWhereClause(string whereclause)
        {
            string retval = "";

            if (string.IsNullOrEmpty(whereclause))
            {
                return retval;
            }

            switch (op)
            {
                case OpInt.NotEqual:

                    retval = whereclause.Replace(" = ", " <> ");
                    break;

                default:
                    retval = whereclause;
                    break;
            }
            return retval;
        }

        virtual public uint dbTransformSimpleWhereClauseRValueUINT()
        {
            // Binds the enum's underlying number, so renumbering Entity members changes what is
            // sent to the database.
            return (uint)value;
        }
    }

}
