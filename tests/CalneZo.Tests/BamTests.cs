using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>J30: business activity monitoring through v1/bam on the reporting server stand-in,
    /// the async routes through the p5bam.exe stand-in program, started behind the pipeline.</summary>
    public class BamTests
    {
        static BamTests()
        {
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE) VALUES ('BAMT0001','Alpha',4),('BAMT0002','Beta',4),('BAMP0001','Purge me',4)");
            Db.Exec("INSERT INTO BAM_MODEL(MODELNAME,ANALYTICNAME,WIDGETNAME,QUERY) VALUES "
                + "('Activite','Entites','Liste','SELECT VPNAME,NOM FROM ENTITE WHERE VPNAME LIKE ''BAMT%'' ORDER BY VPNAME'),"
                + "('Activite','Entites','Nombre','SELECT COUNT(*) AS N FROM ENTITE WHERE VPNAME LIKE ''BAMT%''')");
            Db.Exec("INSERT INTO BAM_PLAN(PLANNAME,MAINTENANCENAME,STATEMENT) VALUES ('Nuit','Purge','DELETE FROM ENTITE WHERE VPNAME LIKE ''BAMP%''')");
        }

        static BamController Bam() { return Db.Behind(new BamController()); }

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
            var models = Db.Ok<List<BamController.ModelListResponse>>(Bam().getmodellist(new BamController.ModelListBamStandardQuery()));
            var model = Assert.Single(models, m => m.name == "Activite");
            Assert.Equal(new[] { "Liste", "Nombre" }, model.analytic[0].widget.ConvertAll(w => w.name).ToArray());

            var csv = Db.Ok<BamController.StartModelBamResponse>(Bam().startmodel(new BamController.StartModelBamStandardQuery { modelname = "Activite", format = BamController.AnalyticExportationFormat.Csv }));
            Assert.Contains("VPNAME;NOM\r\nBAMT0001;Alpha\r\nBAMT0002;Beta", Text(csv.filedata));

            var json = Db.Ok<BamController.StartAnalyticBamResponse>(Bam().startanalytic(new BamController.StartAnalyticBamStandardQuery
            { analyticname = "Entites", widgetname = "Nombre", format = BamController.AnalyticExportationFormat.Json, filedatacompression = MyCompression.CompressionType.Gzip }));
            Assert.Equal("{\"Entites/Nombre\":[{\"N\":\"2\"}]}", Text(json.filedata, MyCompression.CompressionType.Gzip));

            var id = Db.Ok<BamController.StartModelAsyncBamResponse>(Bam().startmodelasync(new BamController.StartModelBamStandardQuery { modelname = "Activite", format = BamController.AnalyticExportationFormat.Txt })).id;
            // The result waits for the program to end.
            var done = Db.Ok<BamController.GetAsyncResultBamResponse>(Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id }));
            Assert.True(done.terminatedstate);
            Assert.Contains("VPNAME\tNOM", Text(done.filedata));
            // Each id gives its data once.
            Assert.Equal("oQuery.id invalid", Db.Refused(Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id })));

            var plans = Db.Ok<List<BamController.PlanListResponse>>(Bam().getplanlist(new BamController.PlanListBamStandardQuery()));
            Assert.Equal("Purge", Assert.Single(plans, p => p.name == "Nuit").maintenance[0].name);
            var plan = Db.Ok<BamController.StartPlanBamResponse>(Bam().startplan(new BamController.StartPlanBamStandardQuery { planname = "Nuit", format = BamController.AnalyticExportationFormat.Xml }));
            Assert.Contains("<col name=\"rows\">1</col>", Text(plan.filedata));
            Assert.Null(Db.Scalar("SELECT NOM FROM ENTITE WHERE VPNAME='BAMP0001'"));
        }

        [Fact]
        public void FailedBackgroundExportReportsTheProgramOutput()
        {
            var id = Db.Ok<BamController.StartAnalyticAsyncBamResponse>(Bam().startanalyticasync(new BamController.StartAnalyticBamStandardQuery
            { analyticname = "Inconnue", format = BamController.AnalyticExportationFormat.Html })).id;
            string error = Db.Refused(Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id }));
            Assert.Contains("nothing to export for Inconnue", error);
            Assert.Equal("oQuery.id invalid", Db.Refused(Bam().getasyncresult(new BamController.GetAsyncResultBamStandardQuery { id = id })));
            Assert.Contains("nothing to export for Inconnue", Db.Refused(Bam().startanalytic(new BamController.StartAnalyticBamStandardQuery
            { analyticname = "Inconnue", format = BamController.AnalyticExportationFormat.Html })));
        }
    }
}
