// Stand-in for System.Data.OleDb, compiled into 011: the command runs on MySqlConnector. "?"
// placeholders are bound in the order the parameters were added; the SQL goes through
// stubs/SqlDialect first. Results are read into memory, so another command can run on the same
// connection while a reader is open, as SQL Server's OLE DB provider allows.
using System.Data.Common;
using MySqlConnector;

namespace System.Data.OleDb
{
    public sealed class OleDbCommand : DbCommand
    {
        private OleDbConnection m_oConnection;
        private OleDbTransaction m_oTransaction;

        public OleDbCommand() { }
        public OleDbCommand(string cmdText) { CommandText = cmdText; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; Connection = connection; }
        public OleDbCommand(string cmdText, OleDbConnection connection, OleDbTransaction transaction)
        {
            CommandText = cmdText; Connection = connection; Transaction = transaction;
        }

        public override string CommandText { get; set; } = "";
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        public new OleDbConnection Connection { get => m_oConnection; set => m_oConnection = value; }
        protected override DbConnection DbConnection { get => m_oConnection; set => m_oConnection = (OleDbConnection)value; }

        public new OleDbTransaction Transaction { get => m_oTransaction; set => m_oTransaction = value; }
        protected override DbTransaction DbTransaction { get => m_oTransaction; set => m_oTransaction = (OleDbTransaction)value; }

        public new OleDbParameterCollection Parameters { get; } = new OleDbParameterCollection();
        protected override DbParameterCollection DbParameterCollection => Parameters;

        protected override DbParameter CreateDbParameter() => new OleDbParameter();
        /// <summary>
        /// Prepare and Cancel have empty bodies here, while the real OleDbCommand prepares the
        /// statement on the provider and tries to cancel a running command.
        /// </summary>
        public override void Prepare() { }
        public override void Cancel() { }

        public override int ExecuteNonQuery()
        {
            using (MySqlCommand l_oCmd = Inner()) return l_oCmd.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            using (MySqlCommand l_oCmd = Inner()) return l_oCmd.ExecuteScalar();
        }

        public new OleDbDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);

        public new OleDbDataReader ExecuteReader(CommandBehavior behavior)
        {
            using (MySqlCommand l_oCmd = Inner())
            using (MySqlDataReader l_oReader = l_oCmd.ExecuteReader())
                return new OleDbDataReader(l_oReader, behavior == CommandBehavior.CloseConnection ? m_oConnection : null);
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => ExecuteReader(behavior);

        private MySqlCommand Inner()
        {
            if (m_oConnection == null || m_oConnection.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection.");
            // An unset Transaction falls back to the connection's open transaction, where the real
            // OleDbCommand throws InvalidOperationException. CommandType and each parameter's
            // Direction are ignored, so the text always runs as plain SQL and output parameters
            // are never filled.
            var l_oCmd = new MySqlCommand(SqlDialect.SqlServerDialect.Rewrite(CommandText), m_oConnection.Inner,
                (m_oTransaction ?? m_oConnection.Current)?.Inner) { CommandTimeout = CommandTimeout };
            foreach (OleDbParameter l_oParam in Parameters)
                l_oCmd.Parameters.Add(new MySqlParameter { Value = l_oParam.BoundValue() });
            return l_oCmd;
        }
    }
}
