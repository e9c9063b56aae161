// Stand-in for p5bam.exe, the product's command-line tool that runs a BAM export in the background
// for the REST service (v1/bam/*async): "/MODEL:name" or "/ANALYSE:name[;widget]" or "/PLANL:name",
// then "/CSV:file" (or /TXT /HTM /ITM /XML /JSN) and /SERVER:tenant. It runs the export through the
// reporting server stand-in (SERVEROBRLib.Bam) on the tenant's database, the setting read from the
// registry as 011 reads it (without it, the data stand-in's database of db/db.env). It prints what it
// did and exits with 0, or prints the error and exits with 1.
using System;
using CalneZo;
using Microsoft.Win32;
using SERVEROBRLib;

namespace p5bam
{
    static class Program
    {
        static int Main(string[] args)
        {
            try
            {
                string model = null, analytic = null, plan = null, file = null, tenant = null;
                Exportation_Format format = Exportation_Format.CON;
                foreach (string arg in args)
                {
                    int colon = arg.IndexOf(':');
                    string key = (colon < 0 ? arg : arg.Substring(0, colon)).ToUpperInvariant(), value = colon < 0 ? "" : arg.Substring(colon + 1);
                    switch (key)
                    {
                        case "/MODEL": model = value; break;
                        case "/ANALYSE": analytic = value; break;
                        case "/PLANL": plan = value; break;
                        case "/SERVER": tenant = value; break;
                        case "/TXT": format = Exportation_Format.TXT; file = value; break;
                        case "/CSV": format = Exportation_Format.CSV; file = value; break;
                        case "/HTM": format = Exportation_Format.HTML; file = value; break;
                        case "/ITM": format = Exportation_Format.IHTML; file = value; break;
                        case "/XML": format = Exportation_Format.XML; file = value; break;
                        case "/JSN": format = Exportation_Format.JSN; file = value; break;
                        default: throw new ArgumentException("unknown argument " + arg);
                    }
                }
                if (file == null || (model ?? analytic ?? plan) == null)
                    throw new ArgumentException("usage: p5bam \"/MODEL:name\"|\"/ANALYSE:name[;widget]\"|\"/PLANL:name\" \"/CSV:file\" /SERVER:tenant");

                string hkey = @"HKEY_LOCAL_MACHINE\SOFTWARE\RALDEVIO\SMP_P5" + (string.IsNullOrEmpty(tenant) ? "" : "." + tenant);
                var bam = new Bam
                {
                    ServerName = tenant,
                    Dsn = (Registry.GetValue(hkey, "Pilot 5 ODBC Connection string for decisional database", "") ?? "").ToString()
                        .DecryptFromb64(StringExtensions.Scrambling.EncryptedScrambling)
                };
                if (model != null)
                    bam.StartModel(model, format, "", file);
                else if (analytic != null)
                {
                    string[] parts = analytic.Split(new[] { ';' }, 2);
                    bam.StartAnalytic(parts[0], parts.Length > 1 ? parts[1] : null, format, "", file);
                }
                else
                    bam.StartPlan(plan, false, format, "", file);
                Console.WriteLine("{0} exported to {1}", model ?? analytic ?? plan, file);
                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return 1;
            }
        }
    }
}
