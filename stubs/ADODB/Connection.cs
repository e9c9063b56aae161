// Stand-in for the ADO COM library (ADODB): Connection, over MySqlConnector to the project's MariaDB.
using System;
using System.Runtime.InteropServices;
using MySqlConnector;

namespace ADODB
{
    public class Connection
    {
        internal MySqlConnection Conn;
        internal MySqlTransaction Tx;
        private string m_strProvider = "";

        /// <summary>
        /// CursorLocation is only stored. Recordsets are always read whole into memory, as ADO does
        /// with adUseClient, whatever is set here.
        /// </summary>
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;
        public IsolationLevelEnum IsolationLevel { get; set; } = IsolationLevelEnum.adXactReadCommitted;
        public int CommandTimeout { get; set; } = 30;
        public string ConnectionString { get; set; } = "";

        public int State => Conn != null && Conn.State == System.Data.ConnectionState.Open
            ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        /// <summary>Provider properties; only "DBMS Name" is read by the project.</summary>
        public Properties Properties => new Properties(SqlDialect.SqlServerDialect.DbmsName(m_strProvider));

        /// <summary>
        /// Opening a connection that is already open builds and opens a new MySqlConnection in
        /// place of the old one, where ADO throws that the operation is not allowed while the
        /// object is open. Options is ignored, so there is no asynchronous open.
        /// </summary>
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (!string.IsNullOrEmpty(ConnectionString)) this.ConnectionString = ConnectionString;
            m_strProvider = SqlDialect.SqlServerDialect.Provider(this.ConnectionString);
            Conn = new MySqlConnection(SqlDialect.SqlServerDialect.ConnectionString(this.ConnectionString, UserID, Password));
            Conn.Open();
        }

        public void Close()
        {
            if (Conn == null || State == 0) throw Errors.Closed();
            Tx?.Dispose();
            Tx = null;
            Conn.Close();
        }

        public Recordset Execute(string CommandText, [Optional] out object RecordsAffected, int Options = -1)
        {
            var l_oCmd = new Command { ActiveConnection = this, CommandText = CommandText, CommandTimeout = CommandTimeout };
            object l_oParams = Type.Missing;
            return l_oCmd.Execute(out RecordsAffected, ref l_oParams, Options);
        }

        /// <summary>Starts a transaction at <see cref="IsolationLevel"/>; returns its nesting level (1).</summary>
        public int BeginTrans()
        {
            if (State == 0) throw Errors.Closed();
            if (Tx != null) throw new COMException("Only one transaction can be active on this session.", unchecked((int)0x80004005));
            Tx = Conn.BeginTransaction(ToDataIsolation(IsolationLevel));
            return 1;
        }

        public void CommitTrans()
        {
            if (Tx == null) throw Errors.NoTransaction();
            Tx.Commit();
            Tx.Dispose();
            Tx = null;
        }

        public void RollbackTrans()
        {
            if (Tx == null) throw Errors.NoTransaction();
            Tx.Rollback();
            Tx.Dispose();
            Tx = null;
        }

        private static System.Data.IsolationLevel ToDataIsolation(IsolationLevelEnum p_eLevel)
        {
            switch (p_eLevel)
            {
                case IsolationLevelEnum.adXactReadUncommitted: return System.Data.IsolationLevel.ReadUncommitted;
                case IsolationLevelEnum.adXactRepeatableRead: return System.Data.IsolationLevel.RepeatableRead;
                case IsolationLevelEnum.adXactSerializable: return System.Data.IsolationLevel.Serializable;
                default: return System.Data.IsolationLevel.ReadCommitted;
            }
        }
    }

    public class ConnectionClass : Connection { }

    public class Properties
    {
        private readonly string m_strDbmsName;
        internal Properties(string p_strDbmsName) { m_strDbmsName = p_strDbmsName; }

        public Property this[object Index]
        {
            get
            {
                if (string.Equals(Convert.ToString(Index), "DBMS Name", StringComparison.OrdinalIgnoreCase))
                    return new Property(m_strDbmsName);
                // Any other name throws not-found here, while ADO's collection holds many provider
                // properties.
                throw Errors.NotFound(Index);
            }
        }
    }

    public class Property
    {
        internal Property(object p_oValue) { Value = p_oValue; }
        public object Value { get; }
    }

    internal static class Errors
    {
        // ADO's own error numbers (as HRESULTs of facility ADO).
        internal static COMException Closed() => new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
        internal static COMException NoTransaction() => new COMException("No transaction is active.", unchecked((int)0x800A0CAE));
        internal static COMException BofEof() => new COMException("Either BOF or EOF is True, or the current record has been deleted.", unchecked((int)0x800A0BCD));
        internal static COMException NotFound(object p_oIndex) => new COMException("Item cannot be found in the collection corresponding to the requested name or ordinal: " + p_oIndex, unchecked((int)0x800A0CC1));
    }
}
