// Stand-in for System.Data.OleDb, compiled into 011: a reader over the rows MySqlConnector
// returned, all read into memory when the command ran (NULL is DBNull.Value).
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using MySqlConnector;

namespace System.Data.OleDb
{
    /// <summary>
    /// GetSchemaTable is not overridden, so the DbDataReader base throws NotSupportedException
    /// where the real reader returns column metadata.
    /// </summary>
    public sealed class OleDbDataReader : DbDataReader
    {
        private sealed class Result
        {
            internal string[] Names;
            internal Type[] Types;
            internal string[] TypeNames;
            internal readonly List<object[]> Rows = new List<object[]>();
        }

        private readonly List<Result> m_lstResults = new List<Result>();
        private readonly int m_iRecordsAffected;
        private readonly OleDbConnection m_oCloseConnection;
        private int m_iResult, m_iRow = -1;
        private bool m_blnClosed;

        internal OleDbDataReader(MySqlDataReader p_oReader, OleDbConnection p_oCloseConnection)
        {
            m_oCloseConnection = p_oCloseConnection;
            do
            {
                if (p_oReader.FieldCount == 0) continue;
                var l_oResult = new Result
                {
                    Names = new string[p_oReader.FieldCount], Types = new Type[p_oReader.FieldCount], TypeNames = new string[p_oReader.FieldCount]
                };
                for (int i = 0; i < p_oReader.FieldCount; i++)
                {
                    l_oResult.Names[i] = p_oReader.GetName(i);
                    l_oResult.TypeNames[i] = p_oReader.GetDataTypeName(i);
                    // BIT comes as a number from MariaDB and as a Boolean from SQL Server.
                    l_oResult.Types[i] = l_oResult.TypeNames[i] == "BIT" ? typeof(bool) : p_oReader.GetFieldType(i);
                }
                while (p_oReader.Read())
                {
                    var l_aRow = new object[p_oReader.FieldCount];
                    p_oReader.GetValues(l_aRow);
                    for (int i = 0; i < l_aRow.Length; i++)
                        if (l_oResult.Types[i] == typeof(bool) && !(l_aRow[i] is DBNull)) l_aRow[i] = Convert.ToBoolean(l_aRow[i]);
                    l_oResult.Rows.Add(l_aRow);
                }
                m_lstResults.Add(l_oResult);
            } while (p_oReader.NextResult());
            m_iRecordsAffected = p_oReader.RecordsAffected;
        }

        private Result Current => m_iResult < m_lstResults.Count ? m_lstResults[m_iResult] : null;

        private object[] Row
        {
            get
            {
                if (m_blnClosed) throw new InvalidOperationException("Invalid attempt to read when the reader is closed.");
                if (Current == null || m_iRow < 0 || m_iRow >= Current.Rows.Count) throw new InvalidOperationException("No data exists for the row/column.");
                return Current.Rows[m_iRow];
            }
        }

        /// <summary>
        /// Read and NextResult do not check whether the reader is closed, while the real reader
        /// throws InvalidOperationException once it has been closed.
        /// </summary>
        public override bool Read() => Current != null && ++m_iRow < Current.Rows.Count;

        public override bool NextResult()
        {
            m_iRow = -1;
            return ++m_iResult < m_lstResults.Count;
        }

        public override void Close()
        {
            m_blnClosed = true;
            m_oCloseConnection?.Close();
        }

        public override int Depth => 0;
        public override int FieldCount => Current?.Names.Length ?? 0;
        public override bool HasRows => Current != null && Current.Rows.Count > 0;
        public override bool IsClosed => m_blnClosed;
        public override int RecordsAffected => m_iRecordsAffected;

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));

        public override string GetName(int ordinal) => Current.Names[ordinal];
        public override string GetDataTypeName(int ordinal) => Current.TypeNames[ordinal];
        public override Type GetFieldType(int ordinal) => Current.Types[ordinal];

        public override int GetOrdinal(string name)
        {
            int i = Array.FindIndex(Current.Names, n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
            if (i < 0) throw new IndexOutOfRangeException(name);
            return i;
        }

        public override object GetValue(int ordinal) => Row[ordinal];
        public override int GetValues(object[] values)
        {
            int l_iCount = Math.Min(values.Length, FieldCount);
            Array.Copy(Row, values, l_iCount);
            return l_iCount;
        }

        public override bool IsDBNull(int ordinal) => Row[ordinal] is DBNull;
        /// <summary>
        /// The typed getters go through Convert, so a long, a decimal or a numeric string in the
        /// cell is accepted; the real reader throws InvalidCastException unless the column holds
        /// that exact type.
        /// </summary>
        public override bool GetBoolean(int ordinal) => Convert.ToBoolean(Row[ordinal]);
        public override byte GetByte(int ordinal) => Convert.ToByte(Row[ordinal]);
        public override char GetChar(int ordinal) => Convert.ToChar(Row[ordinal]);
        public override DateTime GetDateTime(int ordinal) => (DateTime)Row[ordinal];
        public override decimal GetDecimal(int ordinal) => Convert.ToDecimal(Row[ordinal]);
        public override double GetDouble(int ordinal) => Convert.ToDouble(Row[ordinal]);
        public override float GetFloat(int ordinal) => Convert.ToSingle(Row[ordinal]);
        /// <summary>
        /// A string cell is parsed into a Guid here, where the real reader only returns a value
        /// stored as a Guid.
        /// </summary>
        public override Guid GetGuid(int ordinal) => Row[ordinal] is Guid g ? g : new Guid(Convert.ToString(Row[ordinal]));
        public override short GetInt16(int ordinal) => Convert.ToInt16(Row[ordinal]);
        public override int GetInt32(int ordinal) => Convert.ToInt32(Row[ordinal]);
        public override long GetInt64(int ordinal) => Convert.ToInt64(Row[ordinal]);
        public override string GetString(int ordinal) => (string)Row[ordinal];

        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
        {
            var l_aData = (byte[])Row[ordinal];
            if (buffer == null) return l_aData.Length;
            int l_iCount = (int)Math.Max(0, Math.Min(length, l_aData.Length - dataOffset));
            Array.Copy(l_aData, dataOffset, buffer, bufferOffset, l_iCount);
            return l_iCount;
        }

        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
        {
            string l_strData = (string)Row[ordinal];
            if (buffer == null) return l_strData.Length;
            int l_iCount = (int)Math.Max(0, Math.Min(length, l_strData.Length - dataOffset));
            l_strData.CopyTo((int)dataOffset, buffer, bufferOffset, l_iCount);
            return l_iCount;
        }

        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
    }
}
