// Stand-in for the ADO COM library (ADODB): Command and its Parameters, run by MySqlConnector
// ("?" placeholders are bound in the order the parameters were appended).
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using MySqlConnector;

namespace ADODB
{
    public class Command
    {
        public Connection ActiveConnection { get; set; }
        public string CommandText { get; set; } = "";
        public int CommandTimeout { get; set; } = 30;
        /// <summary>
        /// Prepared is only stored here. ADO would have the provider compile the command before its
        /// first run, but here every Execute sends the text again on a new command.
        /// </summary>
        public bool Prepared { get; set; }
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adEmpty,
            ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
        {
            return new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };
        }

        /// <summary>Runs <see cref="CommandText"/>. With adExecuteNoRecords (128) in Options no recordset
        /// is returned (Nothing); otherwise the rows of the first result are read into a client-side
        /// recordset.</summary>
        public Recordset Execute([Optional] out object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            if (ActiveConnection == null || ActiveConnection.State == 0) throw Errors.Closed();
            using (var l_oCmd = new MySqlCommand(SqlDialect.SqlServerDialect.Rewrite(CommandText), ActiveConnection.Conn, ActiveConnection.Tx))
            {
                l_oCmd.CommandTimeout = CommandTimeout;
                object[] l_aValues = Parameters as object[];
                if (l_aValues == null)
                {
                    l_aValues = new object[this.Parameters.Count];
                    for (int i = 0; i < l_aValues.Length; i++) l_aValues[i] = this.Parameters[i].Value;
                }
                // Values are bound as inputs by position alone, and Name, Type, Direction and Size
                // are ignored. Output and return-value parameters therefore never get a value back
                // here, whereas ADO fills them in after the call.
                foreach (object l_oValue in l_aValues)
                    l_oCmd.Parameters.Add(new MySqlParameter { Value = l_oValue == null || l_oValue is Missing ? DBNull.Value : l_oValue });

                if (Options != -1 && (Options & (int)ExecuteOptionEnum.adExecuteNoRecords) != 0)
                {
                    RecordsAffected = l_oCmd.ExecuteNonQuery();
                    return null;
                }
                using (var l_oReader = l_oCmd.ExecuteReader())
                {
                    var l_oRs = Recordset.Read(l_oReader);
                    RecordsAffected = l_oReader.RecordsAffected;
                    return l_oRs;
                }
            }
        }
    }

    public class CommandClass : Command { }

    public class Parameter
    {
        public string Name { get; set; } = "";
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; } = ParameterDirectionEnum.adParamInput;
        public int Size { get; set; }
        public object Value { get; set; }
    }

    public class Parameters
    {
        private readonly List<Parameter> m_lstItems = new List<Parameter>();

        public int Count => m_lstItems.Count;

        public Parameter this[object Index] => m_lstItems[IndexOf(Index)];

        public void Append(object Object) => m_lstItems.Add((Parameter)Object);

        public void Delete(object Index) => m_lstItems.RemoveAt(IndexOf(Index));

        private int IndexOf(object p_oIndex)
        {
            if (p_oIndex is string l_strName)
            {
                int i = m_lstItems.FindIndex(p => string.Equals(p.Name, l_strName, StringComparison.OrdinalIgnoreCase));
                if (i < 0) throw Errors.NotFound(p_oIndex);
                return i;
            }
            int l_iIndex = Convert.ToInt32(p_oIndex);
            if (l_iIndex < 0 || l_iIndex >= m_lstItems.Count) throw Errors.NotFound(p_oIndex);
            return l_iIndex;
        }
    }
}
