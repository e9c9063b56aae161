// Stand-in for SERVEROBRLib.Bam (compiled into 011 and into stubs/p5bam), the business-activity-monitoring part of the product's reporting
// server (COM), which cannot be had here; the stand-in program stubs/p5bam (p5bam.exe) runs the same
// exports from its command line. A model is a set of analytics, each a set of widgets; a widget is
// a query on the database the server is pointed at (Dsn); a maintenance plan is a list of
// maintenances, each a statement run on that database. The definitions are rows of BAM_MODEL and
// BAM_PLAN in that same database. StartModel/StartAnalytic run the widget queries and StartPlan the
// statements, and write the result to the file given, in the format asked for.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using MySqlConnector;
using Newtonsoft.Json;

namespace SERVEROBRLib
{
    public class Bam
    {
        public string Dsn { get; set; }
        public string ServerName { get; set; }
        public string DsnHost { get; set; }

        /// <summary>&lt;modellist&gt;&lt;model&gt;&lt;name/&gt;&lt;analyticlist&gt;&lt;analytic&gt;&lt;name/&gt;&lt;widgetlist&gt;&lt;widget&gt;&lt;name/&gt;…</summary>
        public string GetModelList()
        {
            var rows = Rows("SELECT MODELNAME,ANALYTICNAME,WIDGETNAME FROM BAM_MODEL ORDER BY MODELNAME,ANALYTICNAME,WIDGETNAME");
            return new XElement("modellist", rows.GroupBy(r => r[0]).Select(m => new XElement("model", new XElement("name", m.Key),
                new XElement("analyticlist", m.GroupBy(r => r[1]).Select(a => new XElement("analytic", new XElement("name", a.Key),
                    new XElement("widgetlist", a.Select(w => new XElement("widget", new XElement("name", w[2])))))))))).ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>&lt;planlist&gt;&lt;plan&gt;&lt;name/&gt;&lt;maintenancelist&gt;&lt;maintenance&gt;&lt;name/&gt;…</summary>
        public string GetPlanList()
        {
            var rows = Rows("SELECT PLANNAME,MAINTENANCENAME FROM BAM_PLAN ORDER BY PLANNAME,MAINTENANCENAME");
            return new XElement("planlist", rows.GroupBy(r => r[0]).Select(p => new XElement("plan", new XElement("name", p.Key),
                new XElement("maintenancelist", p.Select(m => new XElement("maintenance", new XElement("name", m[1]))))))).ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>Exports every widget of every analytic of the model.</summary>
        public void StartModel(string modelname, Exportation_Format format, string options, string filename)
        {
            Export(Widgets("MODELNAME=@a", modelname), modelname, format, filename);
        }

        /// <summary>Exports the widgets of the analytic, or only the widget named when one is given.</summary>
        public void StartAnalytic(string analyticname, string widgetname, Exportation_Format format, string options, string filename)
        {
            if (string.IsNullOrEmpty(widgetname))
                Export(Widgets("ANALYTICNAME=@a", analyticname), analyticname, format, filename);
            else
                Export(Widgets("ANALYTICNAME=@a AND WIDGETNAME=@b", analyticname, widgetname), analyticname + ";" + widgetname, format, filename);
        }

        /// <summary>Runs the maintenances of the plan in turn and exports what each did (rows affected).
        /// With simulate, the statements run in a transaction that is rolled back.</summary>
        public void StartPlan(string planname, bool simulate, Exportation_Format format, string options, string filename)
        {
            var maintenances = Rows("SELECT MAINTENANCENAME,STATEMENT FROM BAM_PLAN WHERE PLANNAME=@a ORDER BY MAINTENANCENAME", planname);
            if (maintenances.Count == 0)
                throw new Exception("plan not found: " + planname);
            var result = new Table { Name = planname, Columns = new[] { "maintenance", "rows" } };
            using (var cnx = Open())
            using (var tx = cnx.BeginTransaction())
            {
                foreach (var m in maintenances)
                    using (var cmd = new MySqlCommand(SqlDialect.SqlServerDialect.Rewrite(m[1]), cnx, tx))
                        result.Rows.Add(new[] { m[0], cmd.ExecuteNonQuery().ToString() });
                if (simulate) tx.Rollback(); else tx.Commit();
            }
            File.WriteAllText(filename, Format(new List<Table> { result }, format), Encoding.UTF8);
        }

        private class Table
        {
            public string Name;
            public string[] Columns;
            public List<string[]> Rows = new List<string[]>();
        }

        private List<string[]> Widgets(string where, params object[] values)
        {
            return Rows("SELECT CONCAT(ANALYTICNAME,'/',WIDGETNAME),QUERY FROM BAM_MODEL WHERE " + where + " ORDER BY ANALYTICNAME,WIDGETNAME", values);
        }

        private void Export(List<string[]> widgets, string name, Exportation_Format format, string filename)
        {
            if (widgets.Count == 0)
                throw new Exception("nothing to export for " + name);
            var tables = new List<Table>();
            using (var cnx = Open())
            {
                foreach (var w in widgets)
                {
                    using (var cmd = new MySqlCommand(SqlDialect.SqlServerDialect.Rewrite(w[1]), cnx))
                    using (var reader = cmd.ExecuteReader())
                    {
                        var t = new Table { Name = w[0], Columns = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToArray() };
                        while (reader.Read())
                            t.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(i => reader.IsDBNull(i) ? "" : Convert.ToString(reader.GetValue(i), System.Globalization.CultureInfo.InvariantCulture)).ToArray());
                        tables.Add(t);
                    }
                }
            }
            File.WriteAllText(filename, Format(tables, format), Encoding.UTF8);
        }

        private static string Format(List<Table> tables, Exportation_Format format)
        {
            var sb = new StringBuilder();
            switch (format)
            {
                case Exportation_Format.TXT:
                case Exportation_Format.CSV:
                    string sep = format == Exportation_Format.CSV ? ";" : "\t";
                    foreach (var t in tables)
                    {
                        if (tables.Count > 1) sb.Append("[" + t.Name + "]\r\n");
                        sb.Append(string.Join(sep, t.Columns.Select(c => Cell(c, format)))).Append("\r\n");
                        foreach (var r in t.Rows) sb.Append(string.Join(sep, r.Select(c => Cell(c, format)))).Append("\r\n");
                    }
                    return sb.ToString();
                case Exportation_Format.HTML:
                case Exportation_Format.IHTML:
                    foreach (var t in tables)
                    {
                        sb.Append("<h2>").Append(WebUtility.HtmlEncode(t.Name)).Append("</h2><table><tr>");
                        foreach (var c in t.Columns) sb.Append("<th>").Append(WebUtility.HtmlEncode(c)).Append("</th>");
                        sb.Append("</tr>");
                        foreach (var r in t.Rows) sb.Append("<tr>").Append(string.Concat(r.Select(c => "<td>" + WebUtility.HtmlEncode(c) + "</td>"))).Append("</tr>");
                        sb.Append("</table>");
                    }
                    // IHTML is the fragment a page includes; HTML the whole page.
                    return format == Exportation_Format.IHTML ? sb.ToString() : "<html><body>" + sb + "</body></html>";
                case Exportation_Format.XML:
                    return new XElement("export", tables.Select(t => new XElement("table", new XAttribute("name", t.Name),
                        t.Rows.Select(r => new XElement("row", t.Columns.Select((c, i) => new XElement("col", new XAttribute("name", c), r[i]))))))).ToString();
                case Exportation_Format.JSN:
                    return JsonConvert.SerializeObject(tables.ToDictionary(t => t.Name,
                        t => t.Rows.Select(r => t.Columns.Select((c, i) => new { c, v = r[i] }).ToDictionary(x => x.c, x => x.v))));
                default:
                    throw new Exception("export format not supported: " + format);
            }
        }

        private static string Cell(string value, Exportation_Format format)
        {
            if (format == Exportation_Format.CSV && value.IndexOfAny(new[] { ';', '"', '\n' }) >= 0)
                return "\"" + value.Replace("\"", "\"\"") + "\"";
            return value.Replace('\t', ' ').Replace('\n', ' ');
        }

        private MySqlConnection Open()
        {
            var cnx = new MySqlConnection(SqlDialect.SqlServerDialect.ConnectionString(Dsn));
            cnx.Open();
            return cnx;
        }

        private List<string[]> Rows(string sql, params object[] values)
        {
            var rows = new List<string[]>();
            using (var cnx = Open())
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + (char)('a' + i), values[i]);
                using (var reader = cmd.ExecuteReader())
                    while (reader.Read())
                        rows.Add(Enumerable.Range(0, reader.FieldCount).Select(i => reader.IsDBNull(i) ? "" : reader.GetValue(i).ToString()).ToArray());
            }
            return rows;
        }
    }
}
