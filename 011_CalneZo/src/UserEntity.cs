/*
 * Checks that a logged-on identity may act for a given user, entity and function code, and loads
 * that user's notification email and language. Check first looks in the process-wide MemoryCache
 * under a key built from the four codes. On a miss, GetDb queries the database, fills the fields,
 * caches them, and throws ForbiddenException when no row matches. CheckCSRF runs afterwards on
 * both paths. The first Check overload opens and disposes its own connection; the second uses the
 * caller's open connection.
 */
using System;
using System.Data.OleDb;
using System.Web.Http.Controllers;
using System.Runtime.Caching;

namespace CalneZo
{
    /// <summary>
    /// Manages apisystem, userid, entite and fn
    /// </summary>
    public class UserEntity
    {
        public string m_emailToNotify;
        /// <summary>
        /// Stays 1033 until Check fills it from the cache or the database.
        /// </summary>
        public int m_language = 1033;

        public string m_CSRFToken;

        /// <summary>
        /// Cache lifetime in minutes, 10 unless configured, read once per process.
        /// </summary>
        static int cacheexpires = MyConfig.AppSettings("Cache Session Expiration", 10);
        /// <summary>
        /// 0 turns the CSRF check off; any other value turns it on.
        /// </summary>
        static int csrfmode = MyConfig.AppSettings("CSRFMode", 0);

        class CheckUserEntityCache
        {
            public string email;
            public int lcid;
        }

        public void Check(HttpActionContext ActionContext, string entitycode, string usercode, string fncode)
        {
            // The logon code is taken from a different action argument depending on the licence
            // mode.
            string logoncode = (ActionContext.ActionArguments[Program.bSFBLicence ? "CodeID" : "UserName"] as string);
            if (GetCache(logoncode, entitycode, usercode, fncode))
            {
                // A cache hit passes no connection, so CheckCSRF opens its own if it needs the
                // database.
                CheckCSRF(ActionContext, null, usercode);
            }
            else
            {
                using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                {
                    connection.MyOpen();
                    GetDb(connection, logoncode, entitycode, usercode, fncode);
                    CheckCSRF(ActionContext, connection, usercode);
                }
            }
        }

        public void Check(HttpActionContext ActionContext, OleDbConnection connection, string entitycode, string usercode, string fncode)
        {
            string logoncode = (ActionContext.ActionArguments[Program.bSFBLicence ? "CodeID" : "UserName"] as string);
            if (GetCache(logoncode, entitycode, usercode, fncode))
            {
                CheckCSRF(ActionContext, null, usercode);
            }
            else
            {
                GetDb(connection, logoncode, entitycode, usercode, fncode);
                CheckCSRF(ActionContext, connection, usercode);
            }
        }

        private bool GetCache(string logoncode, string entitycode, string usercode, string fncode)
        {
            // Logon L1, entity E, user U and function F@G give the key PTR:L1:E:U:F@G. GetDb
            // stores entries with the same format.
            string key = string.Format("PTR:{0}:{1}:{2}:{3}", logoncode, entitycode, usercode, fncode);
            CheckUserEntityCache entry = MemoryCache.Default.Get(key) as CheckUserEntityCache;
            if (entry != null)
            {
                m_emailToNotify = entry.email;
                m_language = entry.lcid;
                return true;
            }
            else
                return false;
        }

        private void GetDb(OleDbConnection connection, string logoncode, string entitycode, string usercode, string fncode)
        {
            bool isValidUser = false;
            using (OleDbCommand cmdCheckUser = new OleDbCommand())
            {
                cmdCheckUser.Connection = connection;
                // The part of fncode before @ is matched against PRF_FN.VXNAME, and a non-empty
                // part after it also against PRF_FN.FNNAME. Without an @, prof[1] does not exist
                // and indexing it throws.
                string[] prof = fncode.Split(new String[] { "@" }, System.StringSplitOptions.None);
                if (String.IsNullOrEmpty(prof[1]))
                {
                    cmdCheckUser.CommandText = "SELECT DISTINCT EMAIL_UTIL,LCID FROM IUT,UTILS,PRU,PRF_FN \r\n" +
                                            "WHERE IUT.ID_UTIL=? AND IUT.VUNAME=? AND UTILS.VPNAME=? AND UTILS.VUNAME=IUT.VUNAME \r\n" +
                                            "AND PRU.VUNAME=IUT.VUNAME AND PRU.ACTIF=1 \r\n" +
                                            "AND PRF_FN.IDPRF=PRU.IDPRF AND PRF_FN.VXNAME=?";
                    // OLE DB parameters are positional, so they are added in the order of the ?
                    // marks.
                    cmdCheckUser.Parameters.Add("?", OleDbType.VarWChar, 128).Value = logoncode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = usercode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = entitycode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = prof[0];
                }
                else
                {
                    cmdCheckUser.CommandText = "SELECT DISTINCT EMAIL_UTIL, LCID FROM IUT,UTILS,PRU,PRF_FN \r\n" +
                                                     "WHERE IUT.ID_UTIL=? AND IUT.VUNAME=? AND UTILS.VPNAME=? AND UTILS.VUNAME=IUT.VUNAME \r\n" +
                                                     "AND PRU.VUNAME=IUT.VUNAME AND PRU.ACTIF=1 \r\n" +
                                                     "AND PRF_FN.IDPRF=PRU.IDPRF AND PRF_FN.VXNAME=? AND PRF_FN.FNNAME=?";
                    cmdCheckUser.Parameters.Add("?", OleDbType.VarWChar, 128).Value = logoncode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = usercode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = entitycode;
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = prof[0];
                    cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = prof[1];
                }

                OleDbDataReader drCheckUser = cmdCheckUser.ExecuteReader();

                // Only the first matching row is read; its email and LCID become the result.
                isValidUser = drCheckUser.Read();
                if (isValidUser)
                {
                    m_emailToNotify = drCheckUser["EMAIL_UTIL"].ToString().Trim();

                    System.Type t = drCheckUser.GetFieldType(1);
                    var o = drCheckUser["LCID"];
                    // LCID may come back as another numeric type, so it is converted unless it is
                    // already an int.
                    m_language = t == typeof(int) ? (int)o : System.Convert.ToInt32(o);

                    string key = string.Format("PTR:{0}:{1}:{2}:{3}", logoncode, entitycode, usercode, fncode);
                    CheckUserEntityCache entry = new CheckUserEntityCache { email = m_emailToNotify, lcid = m_language };
                    // AddOrGetExisting keeps an entry that another request stored first. New
                    // entries expire at a fixed time, cacheexpires minutes from now.
                    MemoryCache.Default.AddOrGetExisting(key, entry, System.DateTimeOffset.Now.AddMinutes(cacheexpires));
                }
                drCheckUser.Close();
            }

            if (!isValidUser)
            {
                // No row matched the logon code, user, entity, active profile and function
                // together.
                throw new ForbiddenException("User information mismatch");
            }
        }

        private void CheckCSRF(HttpActionContext ActionContext, OleDbConnection connection, string usercode)
        {
            // No CSRF check is made under this licence mode.
            if (Program.bSFBLicence)
            {
                return;
            }

            if (csrfmode != 0)
            {
                string csrftoken = ActionContext.ActionArguments["CSRFToken"] as string;

                if (String.IsNullOrEmpty(csrftoken))
                {
                    throw new System.Exception("Cross-site request forgery token not found");
                }

                OleDbConnection connection2 = null;
                OleDbCommand cmdCheckUser = new OleDbCommand();
                // A temporary connection is opened only when the caller passed none, and it is
                // disposed after the read.
                if (connection == null)
                {
                    connection2 = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string);
                    connection2.MyOpen();
                    cmdCheckUser.Connection = connection2;
                }
                else
                {
                    cmdCheckUser.Connection = connection;
                }

                cmdCheckUser.CommandText = "SELECT CSRFTOKEN FROM IUT WHERE VUNAME=?";
                cmdCheckUser.Parameters.Add("?", OleDbType.Char, 8).Value = usercode;

                OleDbDataReader drCheckUser = cmdCheckUser.ExecuteReader();
                if (drCheckUser.Read())
                {
                    m_CSRFToken = drCheckUser["CSRFTOKEN"].ToString().Trim();
                }
                else
                {
                    m_CSRFToken = null;
                }
                drCheckUser.Close();
                cmdCheckUser.Dispose();

                if (connection2 != null)
                {
                    connection2.Dispose();
                }

                // A user without an IUT row leaves m_CSRFToken null, which never equals the
                // non-empty request token, so the check fails.
                if (csrftoken != m_CSRFToken)
                {
                    throw new System.Exception("Likely attack by cross-site request forgery");
                }
            }
        }
    }
}
