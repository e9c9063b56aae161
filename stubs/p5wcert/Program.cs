// Stand-in for p5wcert.exe, the product's certificate tool, in the one use the project makes of it:
// "p5wcert.exe /DBEXP: [/SERVER:<tenant>]" exports the certificates the installation holds into the
// key vault table of the tenant's database (KEYVAULT). The certificates held are the PFX files of the
// transfer-server stand-in's keys/ folder (stubs/SERVERCOMLib); the database is the tenant's Dsn
// setting, read from the registry as 011 reads it. Output: three header lines, one line a certificate,
// then the status in parentheses; exit code 0 when done.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using CalneZo;
using Microsoft.Win32;
using MySqlConnector;

namespace p5wcert
{
    /// <summary>
    /// For "/DBEXP:" only, it reads the tenant's database setting from the registry and loads each
    /// PFX of the tenant's keys folder in name order. Each one is stored in KEYVAULT as
    /// "PFX:name;hash=&lt;SHA-256&gt;", after deleting older rows of that name. PFX rows whose name
    /// has no file left are then deleted. Output ends with both counts; the exit code is 2 for
    /// other commands and 1 without a setting.
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            Console.WriteLine("p5wcert - certificate tool");
            Console.WriteLine("Arguments: " + string.Join(" ", args));
            Console.WriteLine();
            if (!args.Any(a => a.StartsWith("/DBEXP:", StringComparison.OrdinalIgnoreCase)))
            {
                Console.WriteLine("(unsupported command)");
                return 2;
            }
            string tenant = args.Where(a => a.StartsWith("/SERVER:", StringComparison.OrdinalIgnoreCase)).Select(a => a.Substring(8)).FirstOrDefault() ?? "";
            string hkey = @"HKEY_LOCAL_MACHINE\SOFTWARE\RALDEVIO\SMP_P5" + (tenant.Length > 0 ? "." + tenant : "");
            string dsn = (Registry.GetValue(hkey, "Pilot 5 ODBC Connection string for decisional database", "") ?? "").ToString()
                .DecryptFromb64(StringExtensions.Scrambling.EncryptedScrambling);
            if (string.IsNullOrEmpty(dsn))
            {
                Console.WriteLine("(no database setting for " + hkey + ")");
                return 1;
            }
            string root = Environment.GetEnvironmentVariable("SERVERCOM_ROOT") ?? Path.Combine(Path.GetTempPath(), "servercom");
            string keys = Path.Combine(root, tenant.Length > 0 ? tenant : "default", "keys");
            var names = new List<string>();
            using (var conn = new MySqlConnection(SqlDialect.SqlServerDialect.ConnectionString(dsn)))
            {
                conn.Open();
                foreach (var pfx in Directory.Exists(keys) ? Directory.GetFiles(keys, "*.pfx").OrderBy(f => f, StringComparer.Ordinal) : Enumerable.Empty<string>())
                {
                    string name = Path.GetFileNameWithoutExtension(pfx);
                    var cert = new X509Certificate2(pfx, "");
                    string hash;
                    using (var sha = SHA256.Create()) hash = string.Concat(sha.ComputeHash(cert.RawData).Select(b => b.ToString("X2")));
                    Exec(conn, "DELETE FROM KEYVAULT WHERE LINK=? OR LINK LIKE ?", "PFX:" + name, "PFX:" + name + ";hash=%");
                    Exec(conn, "INSERT INTO KEYVAULT (LINK,DATE_REC,DATE_EXP) VALUES (?,?,?)", $"PFX:{name};hash={hash}", DateTime.Now, cert.NotAfter);
                    Console.WriteLine($"{name} {cert.Subject} expires {cert.NotAfter:yyyy-MM-dd}");
                    names.Add(name);
                }
                int removed = 0;
                using (var cmd = new MySqlCommand("SELECT LINK FROM KEYVAULT WHERE LINK LIKE 'PFX:%'", conn))
                using (var rd = cmd.ExecuteReader())
                {
                    var gone = new List<string>();
                    while (rd.Read())
                    {
                        string link = rd.GetString(0);
                        if (!names.Contains(link.Substring(4).Split(';')[0])) gone.Add(link);
                    }
                    rd.Close();
                    foreach (var link in gone) { removed += Exec(conn, "DELETE FROM KEYVAULT WHERE LINK=?", link); Console.WriteLine(link.Substring(4).Split(';')[0] + " removed"); }
                }
                Console.WriteLine($"({names.Count} certificates exported, {removed} removed)");
            }
            return 0;
        }

        static int Exec(MySqlConnection conn, string sql, params object[] values)
        {
            using (var cmd = new MySqlCommand(sql, conn))
            {
                foreach (var v in values) cmd.Parameters.Add(new MySqlParameter { Value = v });
                return cmd.ExecuteNonQuery();
            }
        }
    }
}
