/*
 * Holds shared test plumbing and the transfer rules of CommsaController. Controller builds a
 * controller whose action arguments carry the connection string, computer name and tenant the
 * routes read. Ok and Bad unwrap a result as success content or as a bad-request message, and fail
 * the test otherwise. Scalar runs one parameterised query on the test MariaDB. The tests check a
 * gzip send decompressed on disk with its temp file removed, duplicate refusal, and a received
 * file fetched back as gzip or PDF by id and hash.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Results;
using MySqlConnector;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>The rules the transfer routes rest on (compression both ways, the temp files handed to the
    /// transfer server, its refusals), through the controllers' own code on the SERVERCOMLib stand-in
    /// and rows in MariaDB. Each test uses entities of its own.</summary>
    public class TransferRulesTests
    {
        internal static readonly string Dsn = Db.Dsn;
        internal const string Tenant = "TESTS";
        /// <summary>
        /// The tests write files to receive under Root/Tenant/in/&lt;entity&gt;/&lt;service&gt; and
        /// read sent files from Root/Tenant/out/&lt;entity&gt;/&lt;service&gt;; SERVERCOM_ROOT
        /// overrides the temp-folder default.
        /// </summary>
        internal static string Root => Environment.GetEnvironmentVariable("SERVERCOM_ROOT") ?? Path.Combine(Path.GetTempPath(), "servercom");

        /// <summary>
        /// The new() constraint lets one helper build any ApiController; Request and Configuration
        /// are set as a web host would set them before an action runs.
        /// </summary>
        internal static T Controller<T>() where T : ApiController, new()
        {
            var c = new T { Request = new HttpRequestMessage(), Configuration = new HttpConfiguration() };
            c.ActionContext = new HttpActionContext { ControllerContext = c.ControllerContext };
            // The actions read ConnectionString, ComComputerName and Tenant from ActionArguments;
            // Tenant matches the folder the assertions look under.
            c.ActionContext.ActionArguments["ConnectionString"] = Dsn;
            c.ActionContext.ActionArguments["ComComputerName"] = "TESTPC";
            c.ActionContext.ActionArguments["Tenant"] = Tenant;
            return c;
        }

        internal static TR Ok<TR>(IHttpActionResult r)
        {
            // Checking for a bad request first makes a refused call fail with the route's own
            // message instead of a bare type mismatch; the cast then fails the test if the content
            // type is not TR.
            Assert.False(r is BadRequestErrorMessageResult, (r as BadRequestErrorMessageResult)?.Message);
            return Assert.IsType<OkNegotiatedContentResult<TR>>(r).Content;
        }
        internal static string Bad(IHttpActionResult r) => Assert.IsType<BadRequestErrorMessageResult>(r).Message;

        internal static object Scalar(string sql, params object[] values)
        {
            // Opens a new connection for each query on port 3307 unless DB_PORT is set; Dsn, which
            // is handed to the controllers, is not used here.
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + (Environment.GetEnvironmentVariable("DB_PORT") ?? "3307") + ";Database=backend;User ID=backend;Password=backend"))
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                cnx.Open();
                // Parameters are unnamed and positional, one for each ? in the order given.
                foreach (var v in values) cmd.Parameters.Add(new MySqlParameter { Value = v });
                var o = cmd.ExecuteScalar();
                // A NULL column comes back as null instead of DBNull, so callers can cast straight
                // to string; ExecuteScalar also gives null when no row matches.
                return o == DBNull.Value ? null : o;
            }
        }

        /// <summary>
        /// Appends six upper-case hex digits from a new Guid, so ZS plus 3F9A0C gives ZS3F9A0C,
        /// making clashes between tests' entities, rows and folders unlikely.
        /// </summary>
        internal static string Unique(string prefix) => prefix + Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant();

        static byte[] Gzip(byte[] data)
        {
            var ms = new MemoryStream();
            // The GZipStream must be disposed before ToArray so it flushes its last block and
            // trailer; ToArray still works on the closed MemoryStream.
            using (var z = new GZipStream(ms, CompressionMode.Compress)) z.Write(data, 0, data.Length);
            return ms.ToArray();
        }

        /// <summary>
        /// Builds the send body the tests share: service PAY over PeSITE as pay.xml, with the bytes
        /// passed as Base64 unchanged.
        /// </summary>
        static CommsaController.SendCommsaStandardQuery SendQuery(string entity, byte[] data) => new CommsaController.SendCommsaStandardQuery
        {
            entitycode = entity, servicecode = "PAY", clientcode = "CLI", protocol = Protocol.PeSITE,
            filename = "pay.xml", filedata = Convert.ToBase64String(data),
        };

        [Fact]
        public void CompressedSendDeliversTheDecompressedFileAndRemovesTheTempFiles()
        {
            string entity = Unique("ZS");
            // Five hundred x characters make a payload that gzip shrinks, so the delivered file
            // can equal it only if the controller decompressed it.
            var data = Encoding.UTF8.GetBytes("<Document>" + new string('x', 500) + "</Document>");
            var q = SendQuery(entity, Gzip(data));
            // Without this flag the gzip bytes would be taken as the file itself.
            q.filedatacompression = MyCompression.CompressionType.Gzip;

            var job = Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfile(q));

            // Single also proves that exactly one file was delivered for the entity.
            string delivered = Directory.GetFiles(Path.Combine(Root, Tenant, "out", entity, "PAY")).Single();
            Assert.Equal(data, File.ReadAllBytes(delivered));
            // The job's trace file, found in HST_TRF by the job id, names the temp file handed to
            // the transfer server after the words "handed as".
            string trace = File.ReadAllText((string)Scalar("SELECT NOMFICTRACE FROM HST_TRF WHERE NUMREQINT=?", job.id));
            // Takes the first space-delimited word after " handed as "; a path containing a space
            // would be cut short there.
            string handed = trace.Split(new[] { " handed as " }, StringSplitOptions.None)[1].Split(' ')[0];
            // The handed file must lie under the system temp folder, compared without a trailing
            // slash, and must be gone once the send returns.
            Assert.StartsWith(Path.GetTempPath().TrimEnd('/'), handed);
            Assert.False(File.Exists(handed));
        }

        [Fact]
        public void TheSameFileIsSentTwiceOnlyWhenDuplicatesAreAllowed()
        {
            string entity = Unique("ZD");
            var data = Encoding.UTF8.GetBytes("same content " + entity);
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfile(SendQuery(entity, data)));

            // An identical second send is refused, and with authdupfile set it goes through,
            // leaving two files in the folder.
            Assert.StartsWith("Duplicate file", Bad(Controller<CommsaController>().Sendfile(SendQuery(entity, data))));
            var again = SendQuery(entity, data);
            again.authdupfile = true;
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().Sendfile(again));
            Assert.Equal(2, Directory.GetFiles(Path.Combine(Root, Tenant, "out", entity, "PAY")).Length);
        }

        [Fact]
        public void AReceivedFileComesBackCompressedOrAsPdfAndIsFoundOnlyByItsIdAndHash()
        {
            string entity = Unique("ZR");
            string inbox = Path.Combine(Root, Tenant, "in", entity, "STMT");
            Directory.CreateDirectory(inbox);
            var data = Encoding.UTF8.GetBytes("statement " + entity);
            // The file is placed in the inbox before recvfile, so the receive job picks it up and
            // getfilelist can list it.
            File.WriteAllBytes(Path.Combine(inbox, "stmt.txt"), data);
            Ok<CommsaController.JobCommResponse>(Controller<CommsaController>().recvfile(new CommsaController.RecvCommsaStandardQuery
                { entitycode = entity, servicecode = "STMT", clientcode = "CLI", protocol = Protocol.PeSITE }));
            var item = Ok<CommsaController.FileListCommsaResponse>(Controller<CommsaController>().getfilelist(
                new CommsaController.FileListCommsaStandardQuery { entitycode = entity, servicecode = "STMT" })).filelist.Single();

            // With Gzip requested, the data comes back compressed, and decompressing it must give
            // the original bytes.
            var gz = Ok<CommsaController.FileDataCommsaResponse>(Controller<CommsaController>().getfiledata(new CommsaController.FileCommsaStandardQuery
                { entitycode = entity, fileid = item.fileid, hash = item.hash, filedatacompression = MyCompression.CompressionType.Gzip }));
            using (var z = new GZipStream(new MemoryStream(Convert.FromBase64String(gz.filedata)), CompressionMode.Decompress))
            {
                var back = new MemoryStream();
                z.CopyTo(back);
                Assert.Equal(data, back.ToArray());
            }
            var pdf = Ok<CommsaController.FileDataCommsaResponse>(Controller<CommsaController>().getfiledata(new CommsaController.FileCommsaStandardQuery
                { entitycode = entity, fileid = item.fileid, hash = item.hash, format = exportformat.Pdf }));
            // With format Pdf, the returned bytes must start with the %PDF header.
            Assert.StartsWith("%PDF", Encoding.ASCII.GetString(Convert.FromBase64String(pdf.filedata)));

            // The correct id with a wrong hash is refused as not found, so both the id and the
            // hash must match.
            Assert.Equal("FileID not found", Bad(Controller<CommsaController>().getfiledata(new CommsaController.FileCommsaStandardQuery
                { entitycode = entity, fileid = item.fileid, hash = "0000" })));
            // An id with no file behind it is also refused even with a valid hash; only that a
            // message exists is checked.
            Assert.NotNull(Bad(Controller<CommsaController>().getfiledata(new CommsaController.FileCommsaStandardQuery
                { entitycode = entity, fileid = "3000000000", hash = item.hash })));
        }
    }
}
