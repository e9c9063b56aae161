/*
 * Reads and stores one JSON preferences string per holder, kept in a UTILS_MISC row of TYPE 1000
 * joined to IUT by VUNAME. Both methods open an OLE DB connection from the request's
 * ConnectionString argument and call UserEntity.Check before touching the table, so an exception
 * there stops the query. Get returns "{}" when no row exists. Save replaces the row by deleting
 * and then inserting inside one transaction.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Web.Http.Controllers;

namespace CalneZo.Requests.Common
{
    public class Preferences
    {
        public Preferences()
        { }

        public string Get(HttpActionContext ActionContext, PdsHolderQuery oQuery)
        {
            // An empty JSON object is returned when the holder has no stored row, so the caller
            // gets JSON text rather than null.
            const string resetPreferences = "{}";
            var preferences = resetPreferences;

            // ActionArguments is a dictionary, so a missing ConnectionString key throws
            // KeyNotFoundException, and a non-string value becomes null through the as cast.
            string connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
            using (OleDbConnection conn = new OleDbConnection(connectionString))
            {
                conn.MyOpen();

                UserEntity UserEntity = new UserEntity();
                UserEntity.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // OLE DB binds ? placeholders by position, so the single parameter added below
                // fills VUNAME.
                var sql = "SELECT UTILS_MISC.VALEUR FROM UTILS_MISC, IUT " +
                          "WHERE IUT.VUNAME=? AND IUT.ID_UTIL=UTILS_MISC.ID_UTIL AND UTILS_MISC.TYPE=1000";
                OleDbCommand sqlcmd = new OleDbCommand()
                {
                    Connection = conn,
                    CommandText = sql
                };

                sqlcmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                OleDbDataReader rdr = sqlcmd.ExecuteReader();
                // Only the first row is read; any further matching rows are ignored.
                if (rdr.Read())
                {
                    // JSON to string
                    preferences = rdr["VALEUR"].ToString().Trim();
                }
                sqlcmd.Dispose();
            }
            return preferences;
        }

        public void Save(HttpActionContext ActionContext, SaveQuery oQuery)
        {
            OleDbTransaction tran = null;
            try
            {
                string connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
                using (OleDbConnection conn = new OleDbConnection(connectionString))
                {
                    conn.MyOpen();

                    UserEntity UserEntity = new UserEntity();
                    UserEntity.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                    // Every TYPE 1000 row for the holder is removed first, so after the insert
                    // there is one row per matching IUT entry.
                    var sql = $"DELETE FROM UTILS_MISC WHERE TYPE=1000 AND ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)";

                    OleDbCommand sqlcmd = new OleDbCommand()
                    {
                        Connection = conn
                    };
                    // Both statements run under this transaction, so a failure in the insert also
                    // undoes the delete and the previous preferences stay in place.
                    tran = conn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted);
                    sqlcmd.Transaction = tran;
                    sqlcmd.CommandText = sql;
                    sqlcmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                    sqlcmd.ExecuteNonQuery();

                    // INSERT ... SELECT inserts nothing, and raises no error, when no IUT row has
                    // this VUNAME.
                    sql = $"INSERT INTO UTILS_MISC (ID_UTIL,TYPE,VALEUR) " +
                          "SELECT ID_UTIL,1000,? FROM IUT WHERE VUNAME=?";
                    sqlcmd.CommandText = sql;
                    // Parameters are positional, so the delete's parameter must be cleared. If it
                    // stayed, holdercode would bind to the first ?, the VALEUR slot.
                    sqlcmd.Parameters.Clear();
                    // Parameters are added in the same order as the ? marks: first the trimmed
                    // preferences text, then holdercode.
                    sqlcmd.Parameters.Add("?", OleDbType.VarWChar, 4000).Value = oQuery.preferences.Trim();
                    sqlcmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                    sqlcmd.ExecuteNonQuery();

                    sqlcmd.Dispose();
                    tran.Commit();
                    tran.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The message is logged and the original exception is rethrown below with its
                // stack trace intact. If the failure happened before BeginTransaction, tran is
                // still null and no rollback is attempted.
                ApiEventSource.Log.Warning("Save preferences : " + ex.Message);
                try
                {
                    if (tran != null)
                    {
                        tran.Rollback();
                        tran.Dispose();
                    }
                }
                catch
                {
                }
                throw;
            }
        }

        public class SaveQuery : PdsHolderQuery
        {
            /// <summary>
            /// The 4000 limit matches the VarWChar size given to the VALEUR parameter in Save.
            /// </summary>
            [Required]
            [JSONString(4000)]
            public string preferences { get; set; }
        }
    }
}
