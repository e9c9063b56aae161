/*
 * Drives the CommsaController job routes end to end against the database and the transfer server's
 * folder tree under Root. The routes covered are sending to an entity or through a BIC, staging
 * files by alias, reading a job's state and remittance slip, and listing and deleting received
 * files. Each test takes a fresh entity code from Unique so its rows and folders stay apart from
 * other tests. Results are read back from disk under Root/Tenant or through Scalar queries.
 * Controller, Ok, Bad, Scalar and Unique come from TransferRulesTests through the static using.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;
using static CalneZo.Tests.TransferRulesTests;

namespace CalneZo.Tests
{
    /// <summary>The jobs of v1/commsa (send, stage, follow, files held) through the
    /// controller's own code on the SERVERCOMLib stand-in, with rows in MariaDB.</summary>
    public class TransferJobTests
    {
        /// <summary>
        /// Request bodies carry file content as Base64 of its UTF-8 bytes: B64("one") gives "b25l",
        /// which the controller must decode back to the text the test later reads from disk.
        /// </summary>
        static string B64(string s) => Convert.ToBase64String(Encoding.UTF8.GetBytes(s));

        [Fact]
        public void J03_FilesAreSentToAnEntityOrToTheEntityOfABic()
        {
            // The BIC reuses the entity's random part, so entity ZBA1B2C3 gives BIC TA1B2C3FRPP.
            string entity = Unique("ZB"), bic = "T" + entity.Substring(2) + "FRPP";
            // This SIGN_ENT row is what ties the BIC to the entity; the ZZZZFRPP case below has no
            // such row and is refused.
            Scalar("INSERT INTO SIGN_ENT (VPNAME, IDBIC) VALUES (?, ?)", entity, bic);
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfile(new CommsaController.SendCommsaStandardQuery
                { entitycode = entity, servicecode = "PAY", clientcode = "CLI", protocol = Protocol.Ftp, filename = "one.xml", filedata = B64("one") }));
            // The BIC is sent with XXX appended, yet the file must land in the same entity folder
            // as the direct send, so the controller has to match it to the stored BIC despite the
            // suffix.
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfilebybic(new CommsaController.SendByBicCommsaStandardQuery
                { biccode = bic + "XXX", servicecode = "PAY", clientcode = "CLI", protocol = Protocol.Ftp, filename = "two.xml", filedata = B64("two") }));

            // Both sends land in out/<entity>/<service>; contents are sorted because the names on
            // disk are not asserted, and the array comparison also checks that exactly two files
            // arrived.
            var sent = Directory.GetFiles(Path.Combine(Root, Tenant, "out", entity, "PAY")).Select(File.ReadAllText).OrderBy(s => s);
            Assert.Equal(new[] { "one", "two" }, sent);
            // A BIC with no SIGN_ENT row is refused with a message naming the BIC as given.
            Assert.Equal("Unknown BIC ZZZZFRPP", Bad(Controller<CommsaController>().Sendfilebybic(new CommsaController.SendByBicCommsaStandardQuery
                { biccode = "ZZZZFRPP", servicecode = "PAY", clientcode = "CLI", protocol = Protocol.Ftp, filename = "x.xml", filedata = B64("x") })));
        }

        /// <summary>
        /// Stages under service OUT with the alias as the file name stem, so alias A becomes A.txt;
        /// mode decides what happens when the alias is already staged.
        /// </summary>
        static System.Web.Http.IHttpActionResult Prep(string entity, string alias, string data, CommsaController.AddModePrep mode) =>
            Controller<CommsaController>().Prepfile(new CommsaController.PrepCommsaStandardQuery
                { entitycode = entity, servicecode = "OUT", filename = alias + ".txt", alias = alias, filedata = B64(data), mode = mode });

        [Fact]
        public void J06_StagedFilesAreReplacedAppendedOrRefusedByTheirAlias()
        {
            string entity = Unique("ZP");
            // Replace on a new alias simply creates it; the second alias B lets the row count
            // below tell an append from an added file.
            Assert.IsType<System.Web.Http.Results.OkResult>(Prep(entity, "A", "first", CommsaController.AddModePrep.Replace));
            Assert.IsType<System.Web.Http.Results.OkResult>(Prep(entity, "B", "other", CommsaController.AddModePrep.Replace));
            // The result of the append is not checked here; the file content read below proves it.
            Prep(entity, "A", "+more", CommsaController.AddModePrep.Append);

            // The staged row for alias A, with the MODEFIC and ACCESFIC values the test expects
            // after staging, holds the path of the file on disk.
            string path = (string)Scalar("SELECT NOMFICDEP FROM TRF_FIC WHERE VPNAMEFIC=? AND ALIASFIC='A' AND MODEFIC=1 AND ACCESFIC=0", entity);
            // "first+more" shows that Append wrote after the existing content instead of replacing
            // it.
            Assert.Equal("first+more", File.ReadAllText(path));
            // Two rows, one per alias, so the append did not add a third.
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM TRF_FIC WHERE VPNAMEFIC=?", entity)));
            // Error mode refuses an alias that is already staged.
            Assert.StartsWith("File A is already prepared", Bad(Prep(entity, "A", "again", CommsaController.AddModePrep.Error)));
        }

        [Fact]
        public void J07_AJobTellsItsStateAndGivesItsRemittanceSlip()
        {
            string entity = Unique("ZJ");
            var sent = Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfile(new CommsaController.SendCommsaStandardQuery
                { entitycode = entity, servicecode = "PAY", clientcode = "CLI", protocol = Protocol.Ftp, filename = "p.xml", filedata = B64("p") }));
            // No inbox folder exists for service NONE, so this receive is accepted with a job id
            // but ends with nothing to fetch.
            var empty = Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().recvfile(new CommsaController.RecvCommsaStandardQuery
                { entitycode = entity, servicecode = "NONE", clientcode = "CLI", protocol = Protocol.Ftp }));

            // The successful send reads as Terminated at 100 percent with return code 0.
            var done = Ok<CommsaController.JobStatusCommsaResponse>(Controller<CommsaController>().getstatus(new CommsaController.JobIDCommsa { id = sent.id }));
            Assert.Equal((CommsaController.JobCommstatus.Terminated, 100, 0), (done.state, done.percent, done.ptcrc));
            var failed = Ok<CommsaController.JobStatusCommsaResponse>(Controller<CommsaController>().getstatus(new CommsaController.JobIDCommsa { id = empty.id }));
            // The failed receive is MisTerminated, and its full return text gives the reason.
            Assert.Equal((CommsaController.JobCommstatus.MisTerminated, "No file to receive"), (failed.state, failed.fullptcrc));

            // The slip comes back as Base64, and decoded as ASCII it must name the sent file.
            var slip = Ok<CommsaController.RemittanceslipResponse>(Controller<CommsaController>().getremittanceslip(new CommsaController.RemittanceslipCommsaQuery
                { job = new CommsaController.JobIDCommsa { id = sent.id } }));
            Assert.Contains("p.xml", Encoding.ASCII.GetString(Convert.FromBase64String(slip.filedata)));
            // An unknown job gives a slip with no data rather than an error, while getstatus
            // refuses the same id.
            Assert.Null(Ok<CommsaController.RemittanceslipResponse>(Controller<CommsaController>().getremittanceslip(new CommsaController.RemittanceslipCommsaQuery
                { job = new CommsaController.JobIDCommsa { id = "REQ-NONE" } })).filedata);
            Assert.Equal("Unknown job REQ-NONE", Bad(Controller<CommsaController>().getstatus(new CommsaController.JobIDCommsa { id = "REQ-NONE" })));
        }

        [Fact]
        public void J08_AHeldFileIsListedUntilDeleted()
        {
            string entity = Unique("ZH");
            // The two files are placed directly in in/<entity>/STMT, and the receive job must run
            // before getfilelist can see them.
            string inbox = Path.Combine(Root, Tenant, "in", entity, "STMT");
            Directory.CreateDirectory(inbox);
            File.WriteAllText(Path.Combine(inbox, "a.txt"), "a");
            File.WriteAllText(Path.Combine(inbox, "b.txt"), "b");
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().recvfile(new CommsaController.RecvCommsaStandardQuery
                { entitycode = entity, servicecode = "STMT", clientcode = "CLI", protocol = Protocol.Ftp }));
            var list = new CommsaController.FileListCommsaStandardQuery { entitycode = entity, servicecode = "STMT" };
            var files = Ok<CommsaController.FileListCommsaResponse>(Controller<CommsaController>().getfilelist(list)).filelist;
            // The list must come back with a.txt before b.txt.
            Assert.Equal(new[] { "a.txt", "b.txt" }, files.Select(f => f.filename));

            // Deleting needs both the id and the hash from the list entry; the same query is
            // reused for the second delete below.
            var del = new CommsaController.DelCommsaStandardQuery { entitycode = entity, fileid = files[0].fileid, hash = files[0].hash };
            Assert.IsType<System.Web.Http.Results.OkResult>(Controller<CommsaController>().delfile(del));
            Assert.Equal(new[] { "b.txt" }, Ok<CommsaController.FileListCommsaResponse>(Controller<CommsaController>().getfilelist(list)).filelist.Select(f => f.filename));
            // A second delete of the same id is refused with a message naming the id.
            Assert.Equal("FileID " + files[0].fileid + " not found", Bad(Controller<CommsaController>().delfile(del)));
        }
    }
}
