// Stand-in for what the product's COM servers (SERVERCOMLib: transfer server File and EBICS server Ebics;
// SERVERNTFLib: notification server Report) share: the database they are pointed at through Dsn (MariaDB
// through MySqlConnector, the connection string mapped as the data stand-ins do), the folders they keep
// files in, and the PDF tickets/letters they write. There is no bank here: each tenant (ServerName) has a
// folder <root>/<tenant> (root: environment variable SERVERCOM_ROOT, else <temp>/servercom) with
//   store/          the files the server holds (TRF_FIC.NOMFICDEP points here),
//   out/<entity>/<service>/   what a transfer delivered to the partner,
//   in/<entity>/<service>/    what the partner left to be received,
//   mail/           the notifications sent (.eml), keys/ the generated certificates.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MySqlConnector;

namespace SERVERCOMLib
{
    public abstract class ServerObject
    {
        public string Dsn { get; set; } = "";
        public string ComputerName { get; set; } = "";

        /// <summary>The tenant whose folders are used.</summary>
        protected abstract string Tenant { get; }

        internal static string Root => Environment.GetEnvironmentVariable("SERVERCOM_ROOT")
            ?? Path.Combine(Path.GetTempPath(), "servercom");

        protected string Folder(params string[] p_aParts)
        {
            var l_lst = new List<string> { Root, string.IsNullOrEmpty(Tenant) ? "default" : Tenant };
            foreach (var l_str in p_aParts) l_lst.Add((l_str ?? "").Trim());
            var l_strPath = Path.Combine(l_lst.ToArray());
            Directory.CreateDirectory(l_strPath);
            return l_strPath;
        }

        /// <summary>The tenant's database: Dsn, else (as the server knows its own database when a caller
        /// such as 008 sets none) the setting SERVERCOM_DSN, else the data settings' database.</summary>
        protected MySqlConnection Open()
        {
            var l_oConn = new MySqlConnection(SqlDialect.SqlServerDialect.ConnectionString(
                string.IsNullOrEmpty(Dsn) ? Environment.GetEnvironmentVariable("SERVERCOM_DSN") : Dsn));
            l_oConn.Open();
            return l_oConn;
        }

        protected static MySqlCommand Cmd(MySqlConnection p_oConn, string p_strSql, params object[] p_aValues)
        {
            var l_oCmd = new MySqlCommand(p_strSql, p_oConn);
            foreach (var l_o in p_aValues) l_oCmd.Parameters.Add(new MySqlParameter { Value = l_o ?? DBNull.Value });
            return l_oCmd;
        }

        protected static int Exec(MySqlConnection p_oConn, string p_strSql, params object[] p_aValues)
        {
            using (var l_oCmd = Cmd(p_oConn, p_strSql, p_aValues)) return l_oCmd.ExecuteNonQuery();
        }

        protected static object Scalar(MySqlConnection p_oConn, string p_strSql, params object[] p_aValues)
        {
            using (var l_oCmd = Cmd(p_oConn, p_strSql, p_aValues))
            {
                var l_o = l_oCmd.ExecuteScalar();
                return l_o == DBNull.Value ? null : l_o;
            }
        }

        /// <summary>Next number of an id column the server numbers itself.</summary>
        protected static int NextId(MySqlConnection p_oConn, string p_strTable, string p_strColumn)
            => Convert.ToInt32(Scalar(p_oConn, $"SELECT COALESCE(MAX({p_strColumn}),0)+1 FROM {p_strTable}"));

        /// <summary>Writes a one-page PDF holding the given lines (tickets, slips, reports, letters).</summary>
        internal static void WritePdf(string p_strFile, IEnumerable<string> p_lstLines)
        {
            var l_sbText = new StringBuilder("BT /F1 10 Tf 50 800 Td 14 TL\n");
            foreach (var l_str in p_lstLines)
            {
                var l_strLine = (l_str ?? "").Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)");
                l_sbText.Append('(').Append(l_strLine).Append(") Tj T*\n");
            }
            l_sbText.Append("ET");
            var l_aObjects = new[]
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                $"<< /Length {Encoding.GetEncoding(1252).GetByteCount(l_sbText.ToString())} >>\nstream\n{l_sbText}\nendstream",
            };
            var l_sbPdf = new StringBuilder("%PDF-1.4\n");
            var l_lstOffsets = new List<int>();
            var l_oEnc = Encoding.GetEncoding(1252);
            for (int i = 0; i < l_aObjects.Length; i++)
            {
                l_lstOffsets.Add(l_oEnc.GetByteCount(l_sbPdf.ToString()));
                l_sbPdf.Append($"{i + 1} 0 obj\n{l_aObjects[i]}\nendobj\n");
            }
            int l_iXref = l_oEnc.GetByteCount(l_sbPdf.ToString());
            l_sbPdf.Append($"xref\n0 {l_aObjects.Length + 1}\n0000000000 65535 f \n");
            foreach (var l_i in l_lstOffsets) l_sbPdf.Append($"{l_i:D10} 00000 n \n");
            l_sbPdf.Append($"trailer\n<< /Size {l_aObjects.Length + 1} /Root 1 0 R >>\nstartxref\n{l_iXref}\n%%EOF\n");
            System.IO.File.WriteAllBytes(p_strFile, l_oEnc.GetBytes(l_sbPdf.ToString()));
        }
    }
}
