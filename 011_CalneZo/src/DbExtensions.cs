/*
 * Helpers around OLE DB connections, commands and readers. MyOpen opens a connection and runs each
 * configured session statement on it before returning it. AddParameterUpdate and
 * AddParameterInsert each add one positional parameter to a command and return the growing SET
 * list or VALUES placeholder list, so parameters and SQL text stay in the same order. The reader
 * helpers fetch byte arrays and integers by column name or position.
 */
using System;
using System.Data.OleDb;

namespace CalneZo
{
    public static class OleDbConnectionExtensions
    {
        /// <summary>
        /// Read once when the class is first used. Each entry is executed as a SQL statement on
        /// every connection that MyOpen opens.
        /// </summary>
        static String[] dbmssession = MyConfig.AppGeneralSettings("DbmsSystemSession");

        public static OleDbConnection MyOpen(this OleDbConnection connection)
        {
            connection.Open();
            if (dbmssession != null && dbmssession.Length != 0)
            {
                foreach (String sessionparameter in dbmssession)
                {
                    using (OleDbCommand cmd = connection.CreateCommand())
                    {
                        cmd.CommandText = sessionparameter;
                        cmd.ExecuteNonQuery();
                    }
                }
            }
            return connection;
        }
    }

    public static class CommandExtensions
    {
        public static string AddParameterUpdate(this OleDbCommand cmd, OleDbType otype, int size, string column, object value, string sValues)
        {
            // A null value adds neither a parameter nor a column, so that column is left out of
            // the UPDATE.
            if (value == null)
                return sValues;

            if (size == 0)
            {
                // An empty byte array for a long binary column is written as NULL. Size 0 adds the
                // parameter without a length.
                if (otype == OleDbType.LongVarBinary && (value as byte[]).Length == 0)
                {
                    cmd.Parameters.Add("?", otype).Value = DBNull.Value;
                    if (sValues.Length > 0)
                        return sValues + "," + column + "=?";
                    else
                        return column + "=?";
                }
                else
                    cmd.Parameters.Add("?", otype).Value = value == null ? DBNull.Value : value;
            }
            else
                cmd.Parameters.Add("?", otype, size).Value = value == null ? DBNull.Value : value;

            // Example: sValues "A=?" and column B give "A=?,B=?".
            if (sValues.Length > 0)
                return sValues + "," + column + "=?";
            else
                return column + "=?";
        }

        public static string AddParameterInsert(this OleDbCommand cmd, OleDbType otype, int size, object value, string sValues)
        {
            if (size == 0)
            {
                // Unlike the update variant, null is not skipped here, because an INSERT needs a
                // placeholder for every column. Null or an empty byte array becomes DBNull.
                if (otype == OleDbType.LongVarBinary && (value == null || (value as byte[]).Length == 0))
                {
                    cmd.Parameters.Add("?", otype).Value = DBNull.Value;
                    if (sValues.Length > 0)
                        return sValues + ",?";
                    else
                        return "?";
                }
                else
                    cmd.Parameters.Add("?", otype).Value = value == null ? DBNull.Value : value;
            }
            else
                cmd.Parameters.Add("?", otype, size).Value = value == null ? DBNull.Value : value;

            if (sValues.Length > 0)
                return sValues + ",?";
            else
                return "?";
        }
    }
    
    public static class ReaderExtensions
    {
        public static byte[] GetBytesArray(this OleDbDataReader reader, string name)
        {
            int col = reader.GetOrdinal(name);
            // A NULL column yields an empty array, not null.
            if (!reader.IsDBNull(col))
                return (byte[])reader[name];
            else
                return new byte[0];
        }

        public static Int32 GetInteger(this OleDbDataReader reader, int ordinal)
        {
            System.Type t = reader.GetFieldType(ordinal);
            var o = reader[ordinal];
            // A column already typed as int is unboxed directly; other numeric types go through
            // Convert.ToInt32.
            return t == typeof(int) ? (int)o : System.Convert.ToInt32(o);
        }

        public static Int32 GetInteger(this OleDbDataReader reader, string name)
        {
            int col = reader.GetOrdinal(name);
            return GetInteger(reader, col);
        }
    }
}
