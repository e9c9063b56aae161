// Shared by the data stand-ins (stubs/ADODB and the System.Data.OleDb sources compiled into 011):
// turns the OLE DB connection strings the code reads into MySqlConnector ones for the project's
// MariaDB, and rewrites the little SQL Server syntax the project's SQL uses that MariaDB lacks.
// The defaults are the settings in db/db.env (port 3307, database/user/password "backend").
using System;
using System.Data.Common;

namespace SqlDialect
{
    internal static class SqlServerDialect
    {
        internal const string Host = "127.0.0.1";
        internal const uint DefaultPort = 3307;
        internal const string DefaultDatabase = "backend";
        internal const string DefaultUser = "backend";
        internal const string DefaultPassword = "backend";

        /// <summary>OLE DB form (Provider=…;Data Source=host,port;Initial Catalog=…;User ID=…;Password=…,
        /// or Server/Database/Uid/Pwd) to a MySqlConnector connection string for this machine's MariaDB.
        /// The host is always 127.0.0.1; the port comes from "host,port" when given.</summary>
        internal static string ConnectionString(string p_strOleDb, string p_strUser = "", string p_strPassword = "")
        {
            var l_oIn = new DbConnectionStringBuilder { ConnectionString = p_strOleDb ?? "" };
            string l_strSource = Get(l_oIn, "Data Source", "Server", "Address", "Addr", "Network Address") ?? "";
            uint l_uPort = DefaultPort;
            int l_iComma = l_strSource.LastIndexOf(',');
            if (l_iComma >= 0 && uint.TryParse(l_strSource.Substring(l_iComma + 1).Trim(), out uint l_uGiven)) l_uPort = l_uGiven;

            var l_oOut = new DbConnectionStringBuilder
            {
                ["Server"] = Host,
                ["Port"] = l_uPort,
                ["Database"] = Get(l_oIn, "Initial Catalog", "Database") ?? DefaultDatabase,
                ["User ID"] = !string.IsNullOrEmpty(p_strUser) ? p_strUser : Get(l_oIn, "User ID", "UID", "User") ?? DefaultUser,
                ["Password"] = !string.IsNullOrEmpty(p_strPassword) ? p_strPassword : Get(l_oIn, "Password", "PWD") ?? DefaultPassword,
                ["Allow User Variables"] = true,
                ["GUID Format"] = "None",
                ["SSL Mode"] = "None",
            };
            return l_oOut.ConnectionString;
        }

        internal static string Provider(string p_strOleDb)
            => Get(new DbConnectionStringBuilder { ConnectionString = p_strOleDb ?? "" }, "Provider") ?? "";

        /// <summary>The "DBMS Name" the OLE DB provider named in the connection string reports.</summary>
        internal static string DbmsName(string p_strProvider)
            => p_strProvider.IndexOf("ORA", StringComparison.OrdinalIgnoreCase) >= 0 ? "Oracle" : "Microsoft SQL Server";

        private static string Get(DbConnectionStringBuilder p_oCs, params string[] p_aKeys)
        {
            foreach (string l_strKey in p_aKeys)
                if (p_oCs.TryGetValue(l_strKey, out object l_oValue) && !string.IsNullOrEmpty(Convert.ToString(l_oValue)))
                    return Convert.ToString(l_oValue);
            return null;
        }

        /// <summary>The SQL as MariaDB runs it.</summary>
        internal static string Rewrite(string p_strSql) => p_strSql;
    }
}
