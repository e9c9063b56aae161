// Stand-in for System.Data.OleDb (Mono's throws "OleDb is not implemented"), compiled into 011:
// the connection hands on to MySqlConnector and the project's MariaDB. The OLE DB connection
// string is mapped by stubs/SqlDialect (host 127.0.0.1, port and database from it or db/db.env).
using System.Data.Common;
using MySqlConnector;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection : DbConnection
    {
        internal MySqlConnection Inner;
        internal OleDbTransaction Current;
        private string m_strConnectionString = "";

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString { get => m_strConnectionString; set => m_strConnectionString = value ?? ""; }
        public override string Database => Inner?.Database ?? "";
        public override string DataSource => Inner?.DataSource ?? "";
        public override string ServerVersion => Inner?.ServerVersion ?? "";
        public override ConnectionState State => Inner?.State ?? ConnectionState.Closed;

        /// <summary>
        /// Each call makes a new inner connection without checking State, unlike the real
        /// OleDbConnection, which throws InvalidOperationException when it is already open.
        /// </summary>
        public override void Open()
        {
            Inner = new MySqlConnection(SqlDialect.SqlServerDialect.ConnectionString(m_strConnectionString));
            Inner.Open();
        }

        public override void Close()
        {
            Current = null;
            Inner?.Close();
        }

        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);

        public new OleDbCommand CreateCommand() => new OleDbCommand { Connection = this };
        protected override DbCommand CreateDbCommand() => CreateCommand();

        public new OleDbTransaction BeginTransaction() => BeginTransaction(IsolationLevel.ReadCommitted);
        public new OleDbTransaction BeginTransaction(IsolationLevel isolationLevel)
            => Current = new OleDbTransaction(this, Inner.BeginTransaction(isolationLevel == IsolationLevel.Unspecified ? IsolationLevel.ReadCommitted : isolationLevel));
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => BeginTransaction(isolationLevel);

        protected override void Dispose(bool disposing)
        {
            if (disposing) { Inner?.Dispose(); Inner = null; Current = null; }
            base.Dispose(disposing);
        }
    }

    public sealed class OleDbTransaction : DbTransaction
    {
        internal readonly MySqlTransaction Inner;
        private readonly OleDbConnection m_oConnection;

        internal OleDbTransaction(OleDbConnection connection, MySqlTransaction inner) { m_oConnection = connection; Inner = inner; }

        public new OleDbConnection Connection => m_oConnection;
        protected override DbConnection DbConnection => m_oConnection;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;

        public override void Commit() { Inner.Commit(); Done(); }
        public override void Rollback() { Inner.Rollback(); Done(); }

        private void Done() { if (m_oConnection.Current == this) m_oConnection.Current = null; }

        protected override void Dispose(bool disposing)
        {
            if (disposing) { Inner.Dispose(); Done(); }
            base.Dispose(disposing);
        }
    }
}
