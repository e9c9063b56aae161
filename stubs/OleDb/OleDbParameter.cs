// Stand-in for System.Data.OleDb, compiled into 011: parameters and their types, handed on to
// MySqlConnector by position.
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;

namespace System.Data.OleDb
{
    /// <summary>
    /// Holds only a subset of the real OleDbType members.
    /// </summary>
    public enum OleDbType
    {
        Empty = 0, Integer = 3, Boolean = 11, Char = 129, Numeric = 131, VarChar = 200, VarWChar = 202, LongVarBinary = 205
    }

    public sealed class OleDbParameter : DbParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, OleDbType dataType) { ParameterName = name; OleDbType = dataType; }
        public OleDbParameter(string name, OleDbType dataType, int size) : this(name, dataType) { Size = size; }
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }

        /// <summary>
        /// OleDbType and DbType are separate properties that are never kept in step, and no type is
        /// inferred from Value. In the real parameter, setting one updates the other, and a value
        /// given without a type sets both.
        /// </summary>
        public OleDbType OleDbType { get; set; } = OleDbType.VarWChar;
        public override DbType DbType { get; set; } = DbType.String;
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = "";
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        public override void ResetDbType() { DbType = DbType.String; }

        /// <summary>The value as the provider sends it: null is NULL, and a string is cut to the
        /// Size of a character parameter.</summary>
        internal object BoundValue()
        {
            if (Value == null) return DBNull.Value;
            if (Value is string l_strValue && Size > 0 && l_strValue.Length > Size
                && (OleDbType == OleDbType.Char || OleDbType == OleDbType.VarChar || OleDbType == OleDbType.VarWChar))
                return l_strValue.Substring(0, Size);
            return Value;
        }
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<OleDbParameter> m_lstItems = new List<OleDbParameter>();

        /// <summary>
        /// No check is made for null or for a parameter already held by another collection; the
        /// real collection throws on both.
        /// </summary>
        public OleDbParameter Add(OleDbParameter value) { m_lstItems.Add(value); return value; }
        public OleDbParameter Add(string parameterName, OleDbType oleDbType) => Add(new OleDbParameter(parameterName, oleDbType));
        public OleDbParameter Add(string parameterName, OleDbType oleDbType, int size) => Add(new OleDbParameter(parameterName, oleDbType, size));
        public OleDbParameter AddWithValue(string parameterName, object value) => Add(new OleDbParameter(parameterName, value));
        public new OleDbParameter this[int index] { get => m_lstItems[index]; set => m_lstItems[index] = value; }

        public override int Add(object value) { m_lstItems.Add((OleDbParameter)value); return m_lstItems.Count - 1; }
        public override void AddRange(Array values) { foreach (object l_oValue in values) Add(l_oValue); }
        public override void Clear() => m_lstItems.Clear();
        public override bool Contains(object value) => m_lstItems.Contains(value as OleDbParameter);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)m_lstItems).CopyTo(array, index);
        public override int Count => m_lstItems.Count;
        public override IEnumerator GetEnumerator() => m_lstItems.GetEnumerator();
        public override int IndexOf(object value) => m_lstItems.IndexOf(value as OleDbParameter);
        public override int IndexOf(string parameterName) => m_lstItems.FindIndex(p => p.ParameterName == parameterName);
        public override void Insert(int index, object value) => m_lstItems.Insert(index, (OleDbParameter)value);
        public override void Remove(object value) => m_lstItems.Remove(value as OleDbParameter);
        public override void RemoveAt(int index) => m_lstItems.RemoveAt(index);
        public override void RemoveAt(string parameterName) => m_lstItems.RemoveAt(IndexOf(parameterName));
        public override object SyncRoot => ((ICollection)m_lstItems).SyncRoot;
        protected override DbParameter GetParameter(int index) => m_lstItems[index];
        protected override DbParameter GetParameter(string parameterName) => m_lstItems[IndexOf(parameterName)];
        protected override void SetParameter(int index, DbParameter value) => m_lstItems[index] = (OleDbParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => m_lstItems[IndexOf(parameterName)] = (OleDbParameter)value;
    }
}
