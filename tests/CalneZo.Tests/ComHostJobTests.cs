/*
 * Exercises the transfer, signature, portal, supervision, log and EBICS routes over HTTP. Helpers
 * wrap a bare list of JSON fields in braces and post it with basic authentication as admin. They
 * then check status codes, JSON replies, files the server wrote under Root, and rows read or
 * seeded through Scalar. Root, Unique and Scalar come from TransferRulesTests through the using
 * static. Each test takes fresh codes from Unique, so its folders and rows do not mix with those
 * of other tests or earlier runs. Supervision routes get the Holder fields in front of their own
 * fields, and a test can change those fields to lose rights.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;
using static CalneZo.Tests.TransferRulesTests;

namespace CalneZo.Tests
{
    /// <summary>
    /// The jobs driving the transfer, EBICS and notification servers, called over HTTP through the
    /// service's own host as the UMAPI stand-in's "admin", on the SERVERCOMLib stand-in (tenant folder
    /// "default") and rows in MariaDB. Supervision routes run as the holder SupervisionTests sets up.
    /// </summary>
    [Collection("host")]
    public class ComHostJobTests
    {
        /// <summary>
        /// These are JSON fields without braces, put in front of a supervision body. Tests change
        /// them to lose rights: $AA$ becomes ENT1 in J08 and SUPE@ becomes NOPE@ in the last test.
        /// </summary>
        const string Holder = "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
        /// <summary>
        /// Sent files land here, under one folder per entity and one per service, for example
        /// Out/HS…/PAY.
        /// </summary>
        static readonly string Out = Path.Combine(Root, "default", "out");
        readonly HostFixture host;

        public ComHostJobTests(HostFixture host)
        {
            this.host = host;
            // The result is unused; the call only makes SupervisionTests initialize before these
            // tests post as its holder.
            SupervisionTests.Sql("SELECT 1");
        }

        /// <summary>
        /// A new HttpClient for each call, aimed at the fixture's base address, sends admin:admin
        /// as basic authentication. The caller's fields get wrapped in braces, and the call blocks
        /// on .Result. The status is not checked here, so tests can assert 400, 401 or 403
        /// themselves.
        /// </summary>
        HttpResponseMessage Call(string route, string body)
        {
            using (var client = new HttpClient { BaseAddress = host.Client.BaseAddress })
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes("admin:admin")));
                return client.PostAsync(route, new StringContent("{" + body + "}", Encoding.UTF8, "application/json")).Result;
            }
        }

        /// <summary>
        /// Fails with the route, status and body in the message unless the status is 200. An empty
        /// body gives null instead of a JSON parse error.
        /// </summary>
        JToken Post(string route, string body)
        {
            var r = Call(route, body);
            string text = r.Content.ReadAsStringAsync().Result;
            Assert.True(r.StatusCode == HttpStatusCode.OK, route + ": " + r.StatusCode + " " + text);
            return text.Length == 0 ? null : JToken.Parse(text);
        }

        /// <summary>
        /// Expects 400 and reads the "message" property ignoring case, so the "Message" that Web
        /// API writes is found as well.
        /// </summary>
        string Refused(string route, string body)
        {
            var r = Call(route, body);
            Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode);
            return (string)JObject.Parse(r.Content.ReadAsStringAsync().Result).GetValue("message", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Builds filedata as the base64 of the UTF-8 text, e.g. "a" becomes "YQ==".
        /// </summary>
        static string Data(string text) => Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
        /// <summary>
        /// Decodes filedata as ASCII, enough to search a PDF for "%PDF" or for a file or
        /// certificate name.
        /// </summary>
        static string Pdf(JToken r) => Encoding.ASCII.GetString(Convert.FromBase64String((string)r["filedata"]));

        [Fact]
        public void J03_J07_FilesSentOverHttpAreDeliveredAndTheirJobsFollowed()
        {
            // The same entity sends through both the commsa and the supea route, and both files
            // must land in one PAY folder. The contents are sorted because the names written on
            // disk are not asserted.
            string entity = Unique("HS");
            var a = Post("v1/commsa/sendfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"a.xml\",\"filedata\":\"{Data("a")}\"");
            var b = Post("v1/supea/sendfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"b.xml\",\"filedata\":\"{Data("b")}\"");
            Assert.Equal(new[] { "a", "b" }, Directory.GetFiles(Path.Combine(Out, entity, "PAY")).Select(File.ReadAllText).OrderBy(s => s));

            // Each job of the two routes is followed through the commsa route, whichever route
            // created it.
            foreach (var job in new[] { a, b })
                Assert.Equal("Terminated", (string)Post("v1/commsa/getstatus", $"\"id\":\"{job["id"]}\"")["state"]);
            // The remittance slip takes the job as a nested object, not as a bare id.
            Assert.Contains("b.xml", Pdf(Post("v1/commsa/getremittanceslip", $"\"job\":{{\"id\":\"{b["id"]}\"}}")));
            Assert.Equal("Unknown job X1", Refused("v1/commsa/getstatus", "\"id\":\"X1\""));
        }

        [Fact]
        public void J22_FilesPutIntoTheSignatureWorkflowAreFollowed()
        {
            // The BIC is derived from the entity: for example, an entity HW123 gives W123FRPP.
            string entity = Unique("HW"), bic = "W" + entity.Substring(2) + "FRPP";
            // The SIGN_ENT row ties the BIC to the entity, which addfilebybic needs in order to
            // find the entity.
            Scalar("INSERT INTO SIGN_ENT (VPNAME, IDBIC) VALUES (?, ?)", entity, bic);
            var a = Post("v1/pdssa/addfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"useinternalworkflow\":true,\"filename\":\"a.xml\",\"filedata\":\"{Data("pay a")}\"");
            var b = Post("v1/pdssa/addfilebybic", $"\"biccode\":\"{bic}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"b.xml\",\"filedata\":\"{Data("pay b")}\"");

            // With useinternalworkflow set, the file waits for internal signature; the file added
            // by BIC without the flag waits for real signature, filed under holder admin.
            Assert.Equal("AddforInternalSignature", (string)Post("v1/pdssa/getstatus", $"\"id\":\"{a["id"]}\"")["state"]);
            var list = Post("v1/pdssa/getstatuslist", $"\"id\":\"{b["id"]}\"")["jobstatus"].Single();
            Assert.Equal(("AddforRealSignature", "admin"), ((string)list["state"], (string)list["holdername"]));
            Assert.Contains("b.xml", Pdf(Post("v1/pdssa/getticket", $"\"job\":{{\"id\":\"{b["id"]}\"}},\"detailed\":true")));
            // Both files are recorded in S_TFI for the entity, whichever route added them.
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM S_TFI WHERE VPS_TFI=?", entity)));
            Assert.Equal(2, Post("v1/supea/getstatusorderslist", Holder + Eq("entitycode", entity)).Count());
            // An entity code in a filter is $AA$ or a code, not text that holds $AA$.
            Assert.Equal("The request is invalid.", Refused("v1/supea/getstatusorderslist", Holder + Eq("entitycode", entity + "$AA$")));
            // Adding a file with the same entity, name and content as file a is refused, and the
            // message starts with "Duplicate file".
            Assert.StartsWith("Duplicate file", Refused("v1/pdssa/addfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"a.xml\",\"filedata\":\"{Data("pay a")}\""));
        }

        [Fact]
        public void J18_KeysMadeFromATemplateReachTheKeyVault()
        {
            // Two keys are made from one template, with names cn1 and cn2. The list for that
            // template is checked as a superset, because other runs may have left keys of the same
            // model.
            string cn = Unique("Key");
            var made = Enumerable.Range(1, 2).Select(i => (string)Post("v1/commaa/ebicsgeneratekey",
                $"\"cn\":\"{cn}{i}\",\"o\":\"Bank\",\"countrycode\":\"FR\",\"validityperiod\":1,\"keymodel\":\"ebics-3-aut\"")["certid"]).ToArray();
            var listed = Post("v1/commaa/ebicsgetx509list", "\"keymodel\":\"ebics-3-aut\"")["certid"].Select(c => (string)c).ToList();
            Assert.Subset(listed.ToHashSet(), made.ToHashSet());

            // Deleting the first key's vault rows makes the update write it again, which the
            // output and the ";hash=" row then prove.
            Scalar("DELETE FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + made[0] + "%");
            string id = (string)Post("v1/supea/updatekeyvaultasync", Holder)["id"];
            // The predicate holds until done is true; the assertion after it fails if polling gave
            // up first.
            var result = Db.Polled(() => Post("v1/supea/getkeyvaultupdateasyncresult", Holder + $",\"id\":\"{id}\""), r => !(bool)r["done"]);
            Assert.True((bool)result["done"]);
            Assert.Contains(made[0], (string)result["output"]);
            Assert.NotNull(Scalar("SELECT LINK FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + made[0] + ";hash=%"));
            // A result that has been fetched cannot be fetched again, and the refusal message is
            // just "id".
            Assert.Equal("id", Refused("v1/supea/getkeyvaultupdateasyncresult", Holder + $",\"id\":\"{id}\""));
        }

        /// <summary>
        /// Files written here are what a reception for that entity and service picks up. The folder
        /// is created first, so a test can drop files into it before any reception has run.
        /// </summary>
        static string Inbox(string entity, string service)
        {
            string dir = Path.Combine(Root, "default", "in", entity, service);
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Resend and re-receive routes take this numeric HSTID of the transfer row, not the job id
        /// string that the send or receive route returned.
        /// </summary>
        static int HstOf(JToken job) => Convert.ToInt32(Scalar("SELECT HSTID FROM HST_TRF WHERE NUMREQINT=?", (string)job["id"]));

        [Fact]
        public void J04_ReceivedFilesAndAReceptionRunAgain()
        {
            string entity = Unique("HR"), inbox = Inbox(entity, "STMT");
            File.WriteAllText(Path.Combine(inbox, "s1.txt"), "s1");
            File.WriteAllText(Path.Combine(inbox, "s2.txt"), "s2");
            string recv = $"\"entitycode\":\"{entity}\",\"servicecode\":\"STMT\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\"";
            // The first reception takes s1 and s2; s3 is written only afterwards, so the re-run
            // has a new file to collect.
            var first = Post("v1/supea/recvfile", recv);
            File.WriteAllText(Path.Combine(inbox, "s3.txt"), "s3");
            // Each job repeats the reception fields and adds the numeric id of the transfer to run
            // again.
            var again = Post("v1/supea/rerecvfile", Holder + $",\"jobs\":[{{{recv},\"id\":{HstOf(first)}}}]");

            // A re-run is a new job with its own id.
            Assert.NotEqual((string)first["id"], (string)again[0]["id"]);
            var files = Post("v1/commsa/getfilelist", $"\"entitycode\":\"{entity}\",\"servicecode\":\"STMT\"")["filelist"];
            // All three names are listed in name order, the third one coming from the re-run.
            Assert.Equal(new[] { "s1.txt", "s2.txt", "s3.txt" }, files.Select(f => (string)f["filename"]));
            // An HSTID with no transfer row is refused, and the number is echoed in the message.
            Assert.Equal("Transfer 999999 not found", Refused("v1/supea/rerecvfile", Holder + $",\"jobs\":[{{{recv},\"id\":999999}}]"));
        }

        [Fact]
        public void J05_ASentFileIsSentAgain()
        {
            string entity = Unique("HE");
            string send = $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\"";
            var a = Post("v1/commsa/sendfile", send + $",\"filename\":\"a.xml\",\"filedata\":\"{Data("a")}\"");
            var b = Post("v1/commsa/sendfile", send + $",\"filename\":\"b.xml\",\"filedata\":\"{Data("b")}\"");
            // One call resends both transfers and returns a job for each.
            var again = Post("v1/supea/resendfile", Holder + $",\"jobs\":[{{{send},\"id\":{HstOf(a)}}},{{{send},\"id\":{HstOf(b)}}}]");

            Assert.Equal(2, again.Count());
            // Each file now sits twice in the out folder, once from the first send and once from
            // the resend.
            Assert.Equal(new[] { "a", "a", "b", "b" }, Directory.GetFiles(Path.Combine(Out, entity, "PAY")).Select(File.ReadAllText).OrderBy(x => x));
            // The resend adds a second HST_TRF row that carries the same job number as the
            // original send.
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM HST_TRF WHERE NUMREQINT=?", (string)a["id"])));
            Assert.Equal("Transfer 999999 not found", Refused("v1/supea/resendfile", Holder + $",\"jobs\":[{{{send},\"id\":999999}}]"));
        }

        /// <summary>An entity open to the web portal for service WEB, the ADMIN holder allowed on it.</summary>
        static string PortalEntity(string prefix)
        {
            string entity = Unique(prefix);
            Scalar("INSERT INTO ENTITE (VPNAME, NOM) VALUES (?, ?)", entity, "Portal " + entity);
            // The STFMS row opens service WEB of the entity to the web portal (ACCESWEB 1), with
            // all signature and encryption flags at 0. The same protocol type 131072 appears in
            // the HST_TRF row that J06 inserts.
            Scalar("INSERT INTO STFMS (VPNAME, VXNAME, TYPE_PTC_STFMS, ACCESWEB, TYPESIGNE_L, SIGNE_L, CHIFFRE_L, TYPESIGNE_E, SIGNE_E, CHIFFRE_E) VALUES (?, 'WEB', 131072, 1, 0, 0, 0, 0, 0, 0)", entity);
            // The ADMIN holder is placed on the new entity, so portal calls made as that holder
            // see its files.
            Scalar("INSERT INTO UTILS (VUNAME, VPNAME, LCID, EMAIL_UTIL) VALUES ('ADMIN', ?, 1033, 'admin@bank')", entity);
            // SRVC and INFSFIC rows for WEB are shared by all entities, so they are inserted only
            // when missing.
            if (Scalar("SELECT VXNAME FROM SRVC WHERE VXNAME='WEB'") == null)
            {
                Scalar("INSERT INTO SRVC (VXNAME, LIBELLE) VALUES ('WEB', 'Web exchange')");
                Scalar("INSERT INTO INFSFIC (VXNAME, NB_RELECT_AUTORISE, ACCES_ECRIT_OK) VALUES ('WEB', -1, 1)");
            }
            return entity;
        }

        [Fact]
        public void J06_J09_StagedFilesAreOfferedOnTheEntitysPortal()
        {
            // The second entity only holds a file that the first one must not see.
            string entity = PortalEntity("HP"), other = PortalEntity("HQ");
            string holder = $"\"entitycode\":\"{entity}\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
            // Only the supea call gives an alias; the commsa file keeps its file name as alias,
            // hence "A" and "b.txt" below.
            Post("v1/supea/prepfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"WEB\",\"filename\":\"a.txt\",\"alias\":\"A\",\"filedata\":\"{Data("a")}\"");
            Post("v1/commsa/prepfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"WEB\",\"filename\":\"b.txt\",\"filedata\":\"{Data("b")}\"");
            Post("v1/commsa/prepfile", $"\"entitycode\":\"{other}\",\"servicecode\":\"WEB\",\"filename\":\"c.txt\",\"filedata\":\"{Data("c")}\"");

            // The portal list is seen as the holder on the entity, so the other entity's c.txt is
            // left out.
            var files = Post("v1/fileea/getfilelist", holder + ",\"filter\":[]");
            Assert.Equal(new[] { "A", "b.txt" }, files.Select(f => (string)f["aliasfic"]).OrderBy(x => x));
            int id = (int)files[0]["id"];
            // A history row pointing at the file makes getcomhst return it. Its HSTID is 900000
            // plus the file id, so file 42 gets row 900042.
            Scalar("INSERT INTO HST_TRF (HSTID, IDFICVFS, VPNAME, VFNAME, TYPE_PTC, MODETRF, TYPE, DATETIME) VALUES (?, ?, ?, 'WEB', 131072, 1, 0, NOW())", 900000 + id, id, entity);
            Assert.Equal(id, (int)Post("v1/fileea/getcomhst", holder + ",\"filter\":[]").Single()["fileid"]);
            Assert.Contains("WEB", Post("v1/fileea/getsrvcontractlist", holder)["contracts"].Select(c => (string)c["code"]));
            // The file report comes back as a PDF.
            Assert.StartsWith("%PDF", Pdf(Post("v1/fileea/getrpt", holder + $",\"id\":{id}")));
            int foreign = Convert.ToInt32(Scalar("SELECT ID_FIC FROM TRF_FIC WHERE VPNAMEFIC=?", other));
            // A file of another entity gets 401 Unauthorized, not the 400 of an invalid request.
            Assert.Equal(HttpStatusCode.Unauthorized, Call("v1/fileea/getrpt", holder + $",\"id\":{foreign}").StatusCode);
        }

        [Fact]
        public void J08_FilesHeldAreListedRenamedReadAndDeleted()
        {
            string entity = PortalEntity("HF");
            // The filter keeps the supervision list to this test's entity, among all entities the
            // holder may see.
            string filter = $",\"filter\":[{{\"field\":\"entitycode\",\"op\":\"eq\",\"values\":[\"{entity}\"]}}]";
            Post("v1/commsa/prepfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"WEB\",\"filename\":\"a.txt\",\"filedata\":\"{Data("a")}\"");
            Post("v1/commsa/prepfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"WEB\",\"filename\":\"b.txt\",\"filedata\":\"{Data("b")}\"");
            var files = Post("v1/supea/getfilelist", Holder + filter);
            Assert.Equal(2, files.Count());
            int a = (int)files.First(f => (string)f["aliasfic"] == "a.txt")["id"], b = (int)files.First(f => (string)f["aliasfic"] == "b.txt")["id"];

            Post("v1/supea/updatefilealias", Holder + $",\"files\":[{{\"id\":{a},\"alias\":\"RENAMED\"}}]");
            // The acknowledgement count is forced to 3, so the reset below has something to undo.
            Scalar("UPDATE TRF_FIC SET NBRACCACK=3 WHERE ID_FIC=?", a);
            Post("v1/supea/reinitfileaccess", Holder + $",\"ids\":[{a}]");
            var after = Post("v1/supea/getfilelist", Holder + filter).First(f => (int)f["id"] == a);
            // The rename and the access reset show together in one list entry: the new alias and
            // an ackcount of 0.
            Assert.Equal(("RENAMED", 0), ((string)after["aliasfic"], (int)after["ackcount"]));

            // a file's transfer ids are deleted within the user's rights: none on ENT1, all as supervisor
            Scalar("INSERT INTO FIDEBICS (TRF_ID_FIC, ORDERID) VALUES (?, 'O1')", a);
            Assert.Equal(HttpStatusCode.BadRequest, Call("v1/supea/deletefilefid", Holder.Replace("$AA$", "ENT1") + $",\"ids\":[{a}]").StatusCode);
            Post("v1/supea/deletefilefid", Holder + $",\"ids\":[{a}]");
            // The FIDEBICS row inserted for file a is gone once the supervisor's delete succeeds.
            Assert.Null(Scalar("SELECT ORDERID FROM FIDEBICS WHERE TRF_ID_FIC=?", a));

            // Only b is deleted, so a remains the entity's single file.
            Post("v1/supea/deletesrvfile", Holder + $",\"ids\":[{b}]");
            Assert.Equal(new[] { a }, Post("v1/supea/getfilelist", Holder + filter).Select(f => (int)f["id"]));
            // Without a filter, getfilelist is refused with 400.
            Assert.Equal(HttpStatusCode.BadRequest, Call("v1/supea/getfilelist", Holder).StatusCode);
        }

        /// <summary>
        /// Builds a one-clause filter with a leading comma, so it can follow Holder directly; the
        /// value is always sent as a JSON string, numbers included.
        /// </summary>
        static string Eq(string field, object value) => $",\"filter\":[{{\"field\":\"{field}\",\"op\":\"eq\",\"values\":[\"{value}\"]}}]";

        [Fact]
        public void J10_TransfersAndTheirFailuresTracesAndExitsAreSupervised()
        {
            string entity = Unique("HT");
            // The content embeds the entity code, so the file differs from those of other tests
            // and runs.
            var sent = Post("v1/commsa/sendfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"a.xml\",\"filedata\":\"{Data("a" + entity)}\"");
            // The STMT inbox of this fresh entity has no files, so this reception ends as a
            // failure.
            var empty = Post("v1/supea/recvfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"STMT\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\"");
            // A failing send row is faked with HSTID set to the sent transfer's plus 500000 and a
            // reason in PTCLIBRC. The assertions below then count three history rows: the send,
            // the empty reception and this one.
            Scalar("INSERT INTO HST_TRF (HSTID, IDFICVFS, NUMREQINT, VPNAME, VFNAME, VCNAME, ACCES, MODETRF, TYPE, TYPE_PTC, DATETIME, PTCLIBRC) VALUES (?, 0, ?, ?, 'PAY', 'CLI', 0, 0, 2, 128, NOW(), 'refused by the bank')",
                HstOf(sent) + 500000, "F" + entity, entity);

            Assert.Equal(3, Post("v1/supea/getcomhst", Holder + Eq("entitycode", entity)).Count());
            Assert.Equal(HstOf(empty).ToString(), (string)Post("v1/supea/getreceivefailures", Holder + Eq("entitycode", entity)).Single()["id"]);
            Assert.Equal((HstOf(sent) + 500000).ToString(), (string)Post("v1/supea/getsendfailures", Holder + Eq("entitycode", entity)).Single()["id"]);
            // The trace of the empty reception is read as base64 UTF-8 text and names the reason.
            string trace = Encoding.UTF8.GetString(Convert.FromBase64String((string)Post("v1/supea/gettracedata", Holder + $",\"hstid\":{HstOf(empty)},\"histoname\":\"transfert\"")["filedata"]));
            Assert.Contains("No file to receive", trace);
            File.WriteAllText(Path.Combine(Inbox(entity, "STMT"), "s1.txt"), "s1");
            // With a file now in the inbox, re-running the failed reception succeeds, and the
            // entity has no reception failure left.
            Post("v1/supea/rerecvfile", Holder + $",\"jobs\":[{{\"entitycode\":\"{entity}\",\"servicecode\":\"STMT\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"id\":{HstOf(empty)}}}]");
            Assert.Empty(Post("v1/supea/getreceivefailures", Holder + Eq("entitycode", entity)));

            // IDFICVFS of the sent transfer is the file id that exit rows and exit routes use.
            int file = Convert.ToInt32(Scalar("SELECT IDFICVFS FROM HST_TRF WHERE NUMREQINT=?", (string)sent["id"]));
            // Two post exits, orders 1 and 2, are recorded with return code 8 and no retry yet.
            foreach (int order in new[] { 1, 2 })
                Scalar("INSERT INTO HST_EXITS (ID_FIC, TYPEEXIT, ORDEREXIT, EXITNAME, NBRETRY, RCEXIT, DATE_REC, DATETIMEDEB, DATETIMEFIN) VALUES (?, 1, ?, ?, 0, 8, NOW(), NOW(), NOW())", file, order, "exit" + order);
            Assert.Equal(2, Post("v1/supea/getexitlist", Holder + $",\"id\":{file}").Count());
            // Re-running both exits marks each row with one retry and return code 0.
            Post("v1/supea/reexit", Holder + $",\"fileid\":{file},\"type\":\"post\",\"exits\":[1,2]");
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM HST_EXITS WHERE ID_FIC=? AND NBRETRY=1 AND RCEXIT=0", file)));
            // An order that has no exit row for the file is refused, and the message names the
            // order and the file.
            Assert.Equal($"Order 9 : No exit 9 for file {file}", Refused("v1/supea/reexit", Holder + $",\"fileid\":{file},\"type\":\"post\",\"exits\":[9]"));
            // A history id with no trace data is refused with "nodata".
            Assert.Equal("nodata", Refused("v1/supea/gettracedata", Holder + ",\"hstid\":-5,\"histoname\":\"transfert\""));
        }

        /// <summary>
        /// Keeps ids from id to id+1 inclusive, so a list holds only the two rows a test inserted;
        /// for example, 700123 gives gte 700123 and lte 700124.
        /// </summary>
        static string Between(int id) => $",\"filter\":[{{\"field\":\"id\",\"op\":\"gte\",\"values\":[\"{id}\"]}},{{\"field\":\"id\",\"op\":\"lte\",\"values\":[\"{id + 1}\"]}}]";

        [Fact]
        public void J12_NotificationTransactionAndAuditLogsAreReadResentAndPurged()
        {
            // Ticks modulo 100000 gives ids from 700000 to 799999 that change between runs. The
            // same two numbers also serve as HSTTRSID and AUDITID below.
            int ntf = 700000 + (int)(DateTime.Now.Ticks % 100000);
            string mail = Path.Combine(Root, "default", "mail");
            Scalar("INSERT INTO HST_NTF (IDHSTNTF, DATENTF, TYPE, VPNAME, ALIASNTF, OBJECT, TYPENTF, PTCEXTRAINFO) VALUES (?, NOW(), 0, '$AA$', 'MAIL', 'Statement ready', 1, ''), (?, NOW(), 0, '$AA$', 'MAIL', 'Second', 1, '')", ntf, ntf + 1);
            // Only the first notification gets a DATANTF row, whose BODY is what the detail route
            // returns.
            Scalar("INSERT INTO DATANTF (IDHSTNTF, DATANTF) VALUES (?, ?)", ntf, Encoding.UTF8.GetBytes("<NTF><TO>ops@bank</TO><BODY>Your statement is ready</BODY></NTF>"));
            Assert.Equal(2, Post("v1/supea/getntfhst", Holder + Between(ntf)).Count());
            Assert.Equal("Your statement is ready", (string)Post("v1/supea/getntfhstdetail", Holder + $",\"id\":{ntf}")["body"]);
            // The mail files and the highest notification id are noted before the resend (0 mails
            // when the folder does not exist yet).
            int mails = Directory.Exists(mail) ? Directory.GetFiles(mail).Length : 0, last = Convert.ToInt32(Scalar("SELECT MAX(IDHSTNTF) FROM HST_NTF"));
            Post("v1/supea/resendntf", Holder + $",\"id\":{ntf}");
            Assert.Equal(mails + 1, Directory.GetFiles(mail).Length);
            // The resend writes one more mail file and a new HST_NTF row above the old maximum,
            // with the same subject.
            Assert.Equal("Statement ready", Scalar("SELECT OBJECT FROM HST_NTF WHERE IDHSTNTF>?", last));
            // The second notification, which has a HST_NTF row but no DATANTF row, is refused with
            // this message.
            Assert.Equal($"Notification {ntf + 1} not found", Refused("v1/supea/resendntf", Holder + $",\"id\":{ntf + 1}"));
            Post("v1/supea/purgentfhisto", Holder + $",\"ids\":[{ntf},{ntf + 1}]");
            Assert.Null(Scalar("SELECT IDHSTNTF FROM HST_NTF WHERE IDHSTNTF IN (?, ?)", ntf, ntf + 1));

            Scalar("INSERT INTO HST_TRS (HSTTRSID, DATETIME, TYPE, TYPE_PTC, VPNAME, VUNAME, VTNAME) VALUES (?, NOW(), 0, 0, 'ENT1', 'ADMIN', 'LOGIN'), (?, NOW(), 2, 0, 'ENT1', 'ADMIN', 'SIGN')", ntf, ntf + 1);
            Assert.Equal(2, Post("v1/supea/gettranshst", Holder + Between(ntf)).Count());
            // Only the first transaction is purged; the second must remain.
            Post("v1/supea/purgetrnhisto", Holder + $",\"ids\":[{ntf}]");
            Assert.Equal(ntf + 1, Convert.ToInt32(Scalar("SELECT HSTTRSID FROM HST_TRS WHERE HSTTRSID IN (?, ?)", ntf, ntf + 1)));

            Scalar("INSERT INTO EVENT (AUDITID, DATETIME_EVT, TYPE_EVT, NOMDOM, NOMMODULE, NOMUTILISATEUR, LIBELLE1) VALUES (?, NOW(), 0, 'DOM', 'P5COM', 'admin', 'sent'), (?, NOW(), 2, 'DOM', 'P5COM', 'admin', 'failed')", ntf, ntf + 1);
            Assert.Equal(2, Post("v1/supea/getauditlog", Holder + Between(ntf)).Count());
            Post("v1/supea/purgeeventlog", Holder + $",\"ids\":[{ntf},{ntf + 1}]");
            Assert.Null(Scalar("SELECT AUDITID FROM EVENT WHERE AUDITID IN (?, ?)", ntf, ntf + 1));
        }

        [Fact]
        public void J17_AnEbicsIdentityIsRenewedInitialisedPrintedAndRevoked()
        {
            // The bank entity gets two subscribers with the same alias ID1 and host HOST1, as user
            // and as user followed by B. EBICSMD ties the alias to service EBX.
            string bank = Unique("HK"), user = "U" + bank;
            Scalar("INSERT INTO ENTITE (VPNAME, NOM) VALUES (?, 'Bank')", bank);
            Scalar("INSERT INTO EBICSUSERS_DEM (VPNAME, ALIAS, USERID, HOSTID, PARTNERID, STATE) VALUES (?, 'ID1', ?, 'HOST1', 'PART1', 0), (?, 'ID1', ?, 'HOST1', 'PART1', 0)", bank, user, bank, user + "B");
            Scalar("INSERT INTO EBICSMD (VPNAME, ALIAS, VXNAME, VCNAME, OPPOSITION_SERVICE) VALUES (?, 'ID1', 'EBX', 'CLI', 0)", bank);
            if (Scalar("SELECT VXNAME FROM SRVC WHERE VXNAME='EBX'") == null) Scalar("INSERT INTO SRVC (VXNAME, LIBELLE) VALUES ('EBX', 'EBICS')");
            string ids = $"\"bankcode\":\"{bank}\",\"servicecode\":\"EBX\",\"clientcode\":\"CLI\",\"identitycode\":\"ID1\"";
            string keys = $"\"entitycode\":\"{bank}\",\"servicecode\":\"EBX\",\"clientcode\":\"CLI\",\"identitycode\":\"ID1\",\"userid\":\"{user}\"";

            // Renewal and then key initialisation leave the one subscriber that matches the userid
            // exactly in state Ready, with a signature certificate named after it.
            Post("v1/supea/renewebicstid", Holder + "," + ids + $",\"userid\":\"{user}\"");
            Post("v1/commea/ebicsinitialisationkeys", keys);
            var list = Post("v1/supea/getebicstidlist", Holder + Eq("userid", user))["ids"];
            var id = list.Single();
            Assert.Equal("Ready", (string)id["state"]);
            string sig = (string)id["sig"]["name"];
            Assert.StartsWith("SIG_" + user, sig);
            // Filtering by host instead returns both subscribers of the bank.
            Assert.Equal(2, Post("v1/supea/getebicstidlist", Holder + Eq("hostid", "HOST1"))["ids"].Count(i => ((string)i["userid"]).StartsWith(user)));

            // The initialisation letter names the three certificates that the list returned, and
            // the PDF must contain the signature certificate's name.
            var letter = Post("v1/commea/ebicseditionkeys", $"\"entitycode\":\"{bank}\",\"servicecode\":\"EBX\",\"clientcode\":\"CLI\",\"hostid\":\"HOST1\",\"partnerid\":\"PART1\",\"userid\":\"{user}\","
                + $"\"signaturecertificate\":\"{sig}\",\"authenticationcertificate\":\"{id["aut"]["name"]}\",\"ciphercertificate\":\"{id["enc"]["name"]}\"");
            Assert.Contains(sig, Pdf(letter));
            Post("v1/commea/ebicsrevokationkeys", keys);
            // Revocation leaves state 4 on the subscriber's row.
            Assert.Equal(4, Convert.ToInt32(Scalar("SELECT STATE FROM EBICSUSERS_DEM WHERE USERID=?", user)));
            // An unknown user is refused, and the message starts with this text.
            Assert.StartsWith("Unknown EBICS subscriber", Refused("v1/supea/renewebicstid", Holder + "," + ids + ",\"userid\":\"NOBODY\""));
            // An identity code has 1 to 35 characters.
            Assert.Equal("The request is invalid.", Refused("v1/supea/renewebicstid", Holder + "," + ids.Replace("ID1", new string('I', 36)) + $",\"userid\":\"{user}\""));
        }

        [Fact]
        public void ServerActionsOfSupervisionAreRefusedToAHolderWithoutTheFunction()
        {
            string entity = Unique("HN"), job = $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\"";
            var sent = Post("v1/commsa/sendfile", job + $",\"filename\":\"a.xml\",\"filedata\":\"{Data("a" + entity)}\"");
            // The same holder fields as Holder, but with function NOPE@ instead of SUPE@.
            string stranger = "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"fncode\":\"NOPE@\"";
            // Each server action must answer 403 Forbidden, and the route name is the assertion
            // message when one does not.
            foreach (var (route, body) in new[]
            {
                ("v1/supea/resendfile", $",\"jobs\":[{{{job},\"id\":{HstOf(sent)}}}]"),
                ("v1/supea/rerecvfile", $",\"jobs\":[{{{job},\"id\":{HstOf(sent)}}}]"),
                ("v1/supea/resendntf", ",\"id\":1"),
                ("v1/supea/renewebicstid", $",\"bankcode\":\"{entity}\",\"servicecode\":\"EBX\",\"clientcode\":\"CLI\",\"identitycode\":\"ID1\",\"userid\":\"U1\""),
            })
                Assert.True(Call(route, stranger + body).StatusCode == HttpStatusCode.Forbidden, route);
            // Only the first send's file is there, so the refused resend wrote nothing.
            Assert.Single(Directory.GetFiles(Path.Combine(Out, entity, "PAY")));
        }
    }
}
