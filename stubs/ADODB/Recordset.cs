// Stand-in for the ADO COM library (ADODB): Recordset, Fields and Field as a client-side cursor
// (all rows are read into memory, so Move, MoveLast, GetRows and RecordCount work).
// NULL is DBNull.Value, binary columns are Byte(), dates are DateTime.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using MySqlConnector;

namespace ADODB
{
    public class Recordset
    {
        private readonly List<object[]> m_lstRows = new List<object[]>();
        private int m_iPos;
        private bool m_blnOpen;

        public Fields Fields { get; }

        internal Recordset(Fields p_oFields) { Fields = p_oFields; }

        internal static Recordset Read(MySqlDataReader p_oReader)
        {
            // Result sets without columns are skipped up to the first one that has them, and any
            // later results are never read. ADO instead returns the first result as it comes, as a
            // closed recordset for a statement without rows, and leaves the rest to NextRecordset.
            while (p_oReader.FieldCount == 0 && p_oReader.NextResult()) { }
            var l_oFields = new Fields();
            var l_oRs = new Recordset(l_oFields) { m_blnOpen = p_oReader.FieldCount > 0 };
            for (int i = 0; i < p_oReader.FieldCount; i++)
                l_oFields.Add(new Field(l_oRs, i, p_oReader.GetName(i), Field.TypeOf(p_oReader.GetDataTypeName(i))));
            while (l_oRs.m_blnOpen && p_oReader.Read())
            {
                var l_aRow = new object[p_oReader.FieldCount];
                p_oReader.GetValues(l_aRow);
                // BIT comes as a number from MariaDB and as a Boolean from SQL Server.
                for (int i = 0; i < l_aRow.Length; i++)
                    if (l_oFields[i].Type == DataTypeEnum.adBoolean && !(l_aRow[i] is DBNull)) l_aRow[i] = Convert.ToBoolean(l_aRow[i]);
                l_oRs.m_lstRows.Add(l_aRow);
            }
            return l_oRs;
        }

        public int State => m_blnOpen ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;
        public bool EOF { get { Check(); return m_iPos >= m_lstRows.Count; } }
        /// <summary>
        /// This is always the full row count, even where ADO's default server-side forward-only
        /// cursor would give -1.
        /// </summary>
        public int RecordCount { get { Check(); return m_lstRows.Count; } }

        /// <summary>Default member: rs("NAME") is rs.Fields("NAME").</summary>
        public Field this[object Index] => Fields[Index];

        public object get_Collect(object Index) => Fields[Index].Value;

        public void MoveNext() { Current(); m_iPos++; }
        public void MoveFirst() { Check(); if (m_lstRows.Count == 0) throw Errors.BofEof(); m_iPos = 0; }
        public void MoveLast() { Check(); if (m_lstRows.Count == 0) throw Errors.BofEof(); m_iPos = m_lstRows.Count - 1; }

        /// <summary>Moves NumRecords from the current record; past the end gives EOF.</summary>
        public void Move(int NumRecords, [Optional] object Start)
        {
            Check();
            if (NumRecords == 0) return;
            int l_iPos = m_iPos + NumRecords;
            // Moving before the first record throws at once, and the Start bookmark is ignored.
            // ADO instead sets BOF there and throws only when already at BOF. Moving forward past
            // the end never throws here, even from EOF, where ADO does throw.
            if (l_iPos < 0) throw Errors.BofEof();
            m_iPos = Math.Min(l_iPos, m_lstRows.Count);
        }

        /// <summary>Reads up to Rows records (-1: all that are left) from the current one into an
        /// array indexed (field, row), and moves past them.</summary>
        public object GetRows(int Rows = -1, object Start = null, object Fields = null)
        {
            Current();
            int l_iCount = m_lstRows.Count - m_iPos;
            if (Rows >= 0 && Rows < l_iCount) l_iCount = Rows;
            var l_aRows = new object[this.Fields.Count, l_iCount];
            for (int r = 0; r < l_iCount; r++)
                for (int f = 0; f < this.Fields.Count; f++)
                    l_aRows[f, r] = m_lstRows[m_iPos + r][f];
            m_iPos += l_iCount;
            return l_aRows;
        }

        public void Close()
        {
            Check();
            m_blnOpen = false;
            m_lstRows.Clear();
        }

        internal object ValueAt(int p_iField) => Current()[p_iField];

        private object[] Current()
        {
            Check();
            if (m_iPos < 0 || m_iPos >= m_lstRows.Count) throw Errors.BofEof();
            return m_lstRows[m_iPos];
        }

        private void Check()
        {
            if (!m_blnOpen) throw Errors.Closed();
        }
    }

    public class Fields
    {
        private readonly List<Field> m_lstItems = new List<Field>();

        internal void Add(Field p_oField) => m_lstItems.Add(p_oField);

        public int Count => m_lstItems.Count;

        public Field this[object Index]
        {
            get
            {
                if (Index is string l_strName)
                {
                    Field l_oField = m_lstItems.Find(f => string.Equals(f.Name, l_strName, StringComparison.OrdinalIgnoreCase));
                    return l_oField ?? throw Errors.NotFound(Index);
                }
                int i = Convert.ToInt32(Index);
                if (i < 0 || i >= m_lstItems.Count) throw Errors.NotFound(Index);
                return m_lstItems[i];
            }
        }
    }

    public class Field
    {
        private readonly Recordset m_oRs;
        private readonly int m_iIndex;

        internal Field(Recordset p_oRs, int p_iIndex, string p_strName, DataTypeEnum p_eType)
        {
            m_oRs = p_oRs; m_iIndex = p_iIndex; Name = p_strName; Type = p_eType;
        }

        public string Name { get; }
        public DataTypeEnum Type { get; }
        public object Value => m_oRs.ValueAt(m_iIndex);

        /// <summary>The ADO type SQL Server's provider gives for a column of this server type.</summary>
        internal static DataTypeEnum TypeOf(string p_strServerType)
        {
            switch (p_strServerType.ToUpperInvariant())
            {
                case "CHAR": return DataTypeEnum.adChar;
                case "VARCHAR": return DataTypeEnum.adVarChar;
                case "TINYTEXT": case "TEXT": case "MEDIUMTEXT": case "LONGTEXT": case "JSON": return DataTypeEnum.adLongVarChar;
                case "DATETIME": case "TIMESTAMP": return DataTypeEnum.adDBTimeStamp;
                case "DATE": return DataTypeEnum.adDBDate;
                case "TIME": return DataTypeEnum.adDBTime;
                case "BOOL": case "BOOLEAN": case "BIT": return DataTypeEnum.adBoolean;
                case "TINYINT": return DataTypeEnum.adTinyInt;
                case "SMALLINT": return DataTypeEnum.adSmallInt;
                case "BIGINT": return DataTypeEnum.adBigInt;
                case "FLOAT": return DataTypeEnum.adSingle;
                case "DOUBLE": return DataTypeEnum.adDouble;
                case "DECIMAL": case "NEWDECIMAL": return DataTypeEnum.adNumeric;
                case "BINARY": return DataTypeEnum.adBinary;
                case "VARBINARY": return DataTypeEnum.adVarBinary;
                case "TINYBLOB": case "BLOB": case "MEDIUMBLOB": case "LONGBLOB": return DataTypeEnum.adLongVarBinary;
                default: return DataTypeEnum.adInteger;
            }
        }
    }
}
