/*
 * Checks business activity monitoring from end to end. A static constructor seeds the entities,
 * two widgets of one analytic and one purge plan, and the tests then list and export them through
 * v1/bam. Exports come back as base64 file data, sometimes gzipped, which Text turns back into
 * plain text before the assertions. Background exports hand out an id that getasyncresult is
 * polled with until the export has ended, and that id is honoured only once. The second test calls
 * the controller directly, so that a failing export's message can be read from both the background
 * and the direct routes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Http.Results;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>Business activity monitoring through v1/bam on the reporting server stand-in,
    /// the async routes through the p5bam.exe stand-in program, over HTTP as an administrator.</summary>
    [Collection("host")]
    public class BamTests
    {
        readonly HostFixture host;
        /// <summary>
        /// xUnit builds a new instance for each test, so Db.UseAsDsn runs before every test rather
        /// than once.
        /// </summary>
        public BamTests(HostFixture host) { this.host = host; Db.UseAsDsn(); }

        /// <summary>
        /// A static constructor runs once, before the type is first used, so both tests share these
        /// rows. The two BAMT rows feed the Liste widget (two rows) and the Nombre widget (count
        /// 2), and BAMP0001 exists only for plan Nuit to delete.
        /// </summary>
        static BamTests()
        {
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE) VALUES ('BAMT0001','Alpha',4),('BAMT0002','Beta',4),('BAMP0001','Purge me',4)");
            Db.Exec("INSERT INTO BAM_MODEL(MODELNAME,ANALYTICNAME,WIDGETNAME,QUERY) VALUES "
                + "('Activite','Entites','Liste','SELECT VPNAME,NOM FROM ENTITE WHERE VPNAME LIKE ''BAMT%'' ORDER BY VPNAME'),"
                + "('Activite','Entites','Nombre','SELECT COUNT(*) AS N FROM ENTITE WHERE VPNAME LIKE ''BAMT%''')");
            Db.Exec("INSERT INTO BAM_PLAN(PLANNAME,MAINTENANCENAME,STATEMENT) VALUES ('Nuit','Purge','DELETE FROM ENTITE WHERE VPNAME LIKE ''BAMP%''')");
        }

        /// <summary>
        /// Each call gives a fresh controller, so no state carries over between the calls of one
        /// test.
        /// </summary>
        static BamController Bam() { return Db.Behind(new BamController()); }

        /// <summary>
        /// Decodes base64, gunzips only when Gzip is given, then reads the bytes as UTF-8 and
        /// strips a leading byte order mark, so exports that start with one still compare as plain
        /// text.
        /// </summary>
        static string Text(string filedata, MyCompression.CompressionType compression = MyCompression.CompressionType.None)
        {
            byte[] bytes = Convert.FromBase64String(filedata);
            if (compression == MyCompression.CompressionType.Gzip)
                using (var gz = new GZipStream(new MemoryStream(bytes), CompressionMode.Decompress))
                using (var ms = new MemoryStream()) { gz.CopyTo(ms); bytes = ms.ToArray(); }
            return Encoding.UTF8.GetString(bytes).TrimStart('\uFEFF');
        }

        [Fact]
        public void J30_ListsExportsAndBackgroundExports()
        {
            // Assert.Single with a predicate fails unless exactly one model is named Activite,
            // whatever other models exist.
            var model = Assert.Single(Http.Post(host, "v1/bam/getmodellist", new { }), m => (string)m["name"] == "Activite");
            Assert.Equal(new[] { "Liste", "Nombre" }, model["analytic"][0]["widget"].Select(w => (string)w["name"]).ToArray());

            var csv = Http.Post(host, "v1/bam/startmodel", new { modelname = "Activite", format = "Csv" });
            // The CSV has a header of column names, ';' as separator and CRLF line ends, with rows
            // in the query's VPNAME order.
            Assert.Contains("VPNAME;NOM\r\nBAMT0001;Alpha\r\nBAMT0002;Beta", Text((string)csv["filedata"]));

            var json = Http.Post(host, "v1/bam/startanalytic", new { analyticname = "Entites", widgetname = "Nombre", format = "Json", filedatacompression = "Gzip" });
            // A JSON export is keyed "analytic/widget", and the count comes back as the string
            // "2", not as a number.
            Assert.Equal("{\"Entites/Nombre\":[{\"N\":\"2\"}]}", Text((string)json["filedata"], MyCompression.CompressionType.Gzip));

            // The background export runs p5bam.exe; its result is given once the program has ended, once.
            string id = (string)Http.Post(host, "v1/bam/startmodelasync", new { modelname = "Activite", format = "Text" })["id"];
            // The predicate holds while the export still runs, so polling goes on until
            // terminatedstate turns true; the next assertion fails if polling stopped before that.
            var done = Db.Polled(() => Http.Post(host, "v1/bam/getasyncresult", new { id }), r => !(bool)r["terminatedstate"]);
            Assert.True((bool)done["terminatedstate"]);
            // The Text format separates columns with a tab, where the CSV above uses ';'.
            Assert.Contains("VPNAME\tNOM", Text((string)done["filedata"]));
            // Once a result has been handed out, the same id is refused with 400 and this message.
            Assert.Equal("oQuery.id invalid", (string)Http.Post(host, "v1/bam/getasyncresult", new { id }, HttpStatusCode.BadRequest)["Message"]);

            Assert.Equal("Purge", (string)Assert.Single(Http.Post(host, "v1/bam/getplanlist", new { }), p => (string)p["name"] == "Nuit")["maintenance"][0]["name"]);
            var plan = Http.Post(host, "v1/bam/startplan", new { planname = "Nuit", format = "Xml" });
            // The plan's DELETE removed the single BAMP row, so the XML reports 1 as its row
            // count.
            Assert.Contains("<col name=\"rows\">1</col>", Text((string)plan["filedata"]));
            Assert.Null(Db.Scalar("SELECT NOM FROM ENTITE WHERE VPNAME='BAMP0001'"));
            string id2 = (string)Http.Post(host, "v1/bam/startplanasync", new { planname = "Nuit", format = "Csv" })["id"];
            // A second run of the plan finds nothing left to delete, so its CSV line holds the
            // maintenance name and 0.
            Assert.Contains("Purge;0", Text((string)Db.Polled(() => Http.Post(host, "v1/bam/getasyncresult", new { id = id2 }), r => !(bool)r["terminatedstate"])["filedata"]));
        }

        [Fact]
        public void FailedBackgroundExportReportsTheProgramOutput()
        {
            // No BAM_MODEL row has analytic Inconnue, yet the start still succeeds and returns an
            // id; the failure shows only in the result.
            var id = Db.Ok<BamController.StartAnalyticAsyncBamResponse>(Bam().startanalyticasync(new BamController.StartAnalyticBamStandardQuery
            { analyticname = "Inconnue", format = BamController.AnalyticExportationFormat.Html })).id;
            // Polling goes on while the result is still Ok; Db.Refused then expects a refusal and
            // yields its message, which carries the program's output.
            string error = Db.Refused(Db.Polled(() => Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id }),
                r => r is OkNegotiatedContentResult<BamController.GetAsyncResultBamResponse>));
            Assert.Contains("nothing to export for Inconnue", error);
            // A failed result is consumed as well: asking again with the same id is refused.
            Assert.Equal("oQuery.id invalid", Db.Refused(Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id })));
            // The direct start reports the same message at once, with no id.
            Assert.Contains("nothing to export for Inconnue", Db.Refused(Bam().startanalytic(new BamController.StartAnalyticBamStandardQuery
            { analyticname = "Inconnue", format = BamController.AnalyticExportationFormat.Html })));
        }
    }
}
