/*
 * Exercises the v1/pdsea signature routes over HTTP against rows and payment files the tests
 * create themselves. TestDb opens a new MariaDB connection per statement, seeds holders and their
 * profile, and sends Basic-auth posts. Each PdseaTests instance gets its own temp folder and a
 * cleared set of orders for entity PDSENT1, and Dispose removes both. Order writes a pain.001 file
 * and inserts the S_TFI row that points at it. The tests then move orders through seal, signature,
 * unlock and send, and read the results back through the list routes and S_TFI.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using MySqlConnector;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>Rows of the tests' own: they run against the project's MariaDB (scripts/db.sh).</summary>
    public static class TestDb
    {
        /// <summary>
        /// DB_PORT overrides the default port 3307, and SSL is turned off for the local server.
        /// </summary>
        public static readonly string Server = "Server=127.0.0.1;Port=" + (Environment.GetEnvironmentVariable("DB_PORT") ?? "3307") + ";Database=backend;User ID=backend;Password=backend;SSL Mode=None";

        /// <summary>
        /// Values bind by position to the ? markers in the order given; a null value is sent as
        /// DBNull.
        /// </summary>
        public static void Exec(string sql, params object[] values)
        {
            using (var conn = new MySqlConnection(Server))
            {
                conn.Open();
                using (var cmd = new MySqlCommand(sql, conn))
                {
                    foreach (var v in values)
                        cmd.Parameters.Add(new MySqlParameter { Value = v ?? DBNull.Value });
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Returns the first column of the first row, or null when no row matches, which the tests
        /// use to check that a row is gone. Unlike Exec, null values are not mapped to DBNull here.
        /// </summary>
        public static object Scalar(string sql, params object[] values)
        {
            using (var conn = new MySqlConnection(Server))
            {
                conn.Open();
                using (var cmd = new MySqlCommand(sql, conn))
                {
                    foreach (var v in values)
                        cmd.Parameters.Add(new MySqlParameter { Value = v });
                    return cmd.ExecuteScalar();
                }
            }
        }

        /// <summary>A signed-in logon with its holder code in an entity, granted the profile of fncode.</summary>
        public static void Holder(string logon, string holder, string entity, string profile)
        {
            // The holder's earlier rows are removed first, so every test starts from the same
            // rows.
            Exec("DELETE FROM IUT WHERE VUNAME=?", holder);
            Exec("DELETE FROM UTILS WHERE VUNAME=?", holder);
            Exec("DELETE FROM PRU WHERE VUNAME=?", holder);
            Exec("INSERT INTO IUT (ID_UTIL,VUNAME) VALUES (?,?)", logon, holder);
            Exec("INSERT INTO UTILS (VUNAME,VPNAME,NOM_UTIL,PRENOM_UTIL,EMAIL_UTIL,LCID) VALUES (?,?,?,?,?,1033)", holder, entity, "Signer " + holder, "Test", holder + "@example.com");
            // A null profile leaves the holder linked to its logon with no function, which the
            // tests use for a holder without rights.
            if (profile == null)
                return;
            // Every holder given a profile shares profile id 9601. Its function list is replaced
            // by a single row for the profile name with an empty function name, so the last caller
            // decides what 9601 grants.
            Exec("INSERT INTO PRU (VUNAME,IDPRF,ACTIF) VALUES (?,9601,1)", holder);
            Exec("DELETE FROM PRF_FN WHERE IDPRF=9601");
            Exec("INSERT INTO PRF_FN (IDPRF,VXNAME,FNNAME) VALUES (9601,?,'')", profile);
        }

        /// <summary>
        /// Signs in with Basic authentication, user:password in UTF-8 then Base64; the defaults are
        /// the signer logon the tests seed.
        /// </summary>
        public static HttpResponseMessage Post(HttpClient client, string route, object body, string user = "pdsea.signer", string password = "signer-pwd")
        {
            var request = new HttpRequestMessage(HttpMethod.Post, route)
            {
                Content = new StringContent(JObject.FromObject(body).ToString(), Encoding.UTF8, "application/json")
            };
            request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Basic",
                Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password)));
            return client.SendAsync(request).Result;
        }
    }

    [Collection("host")]
    public class PdseaTests : IDisposable
    {
        /// <summary>
        /// Fn is the function code every request sends. Holder is seeded with profile PDSPRF and
        /// Other with none; both belong to the same entity.
        /// </summary>
        const string Entity = "PDSENT1", Holder = "PDSSGN1", Other = "PDSSGN2", Profile = "PDSPRF", Fn = "PDSPRF@";
        readonly HttpClient client;
        /// <summary>
        /// xUnit creates an instance per test, so each test writes its order files to a folder of
        /// its own.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "pdsea-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Resets the rows every test relies on: two holders, no orders for the entity, EUR as the
        /// only currency of client PDSCLI1, and a password row for the signer.
        /// </summary>
        public PdseaTests(HostFixture host)
        {
            client = host.Client;
            Directory.CreateDirectory(folder);
            TestDb.Holder("pdsea.signer", Holder, Entity, Profile);
            TestDb.Holder("pdsea.other", Other, Entity, null);
            TestDb.Exec("DELETE FROM S_TFI WHERE VPS_TFI=?", Entity);
            // Clearing the client's currencies also drops the JPY row that one test adds.
            TestDb.Exec("DELETE FROM DEVISE_REF_WEB WHERE VPNAME='PDSCLI1'");
            TestDb.Exec("INSERT INTO DEVISE_REF_WEB (VPNAME,DEVISE) VALUES ('PDSCLI1','EUR')");
            TestDb.Exec("DELETE FROM S_PTR_PWD WHERE ALI_PTR=?", Holder);
            TestDb.Exec("INSERT INTO S_PTR_PWD (ALI_PTR,PWD_PTR_PWD,REC_PTR_PWD,FAC_PTR_PWD) VALUES (?,'c2VjcmV0',0,1)", Holder);
        }

        /// <summary>
        /// Removes the orders this test created and their files; holder rows stay until the next
        /// constructor replaces them.
        /// </summary>
        public void Dispose()
        {
            TestDb.Exec("DELETE FROM S_TFI WHERE VPS_TFI=?", Entity);
            Directory.Delete(folder, true);
        }

        /// <summary>An order of the entity with a payment file of two remittances (3 transfers).</summary>
        string Order(int reference, int cntr = 2, int nbptr = 1, int refused = 0, int rejected = 0, int antifraud = 0, string lockedBy = null)
        {
            // Each order gets a fresh GUID. The seal, signature and send requests pass it together
            // with the reference.
            string guid = Guid.NewGuid().ToString();
            string file = Path.Combine(folder, "order" + reference + ".xml");
            // The file holds PMT-A with 10.50 and 20 and PMT-B with 7.25, so 3 transfers totalling
            // 37.75, the amount written to TOT_TFI.
            File.WriteAllText(file, "<Document xmlns=\"urn:iso:std:iso:20022:tech:xsd:pain.001.001.03\"><CstmrCdtTrfInitn>" +
                Remittance("PMT-A", "2026-12-20", 10.50m, 20m) + Remittance("PMT-B", "2026-12-21", 7.25m) + "</CstmrCdtTrfInitn></Document>");
            // nbptr is the number of signatures the order needs and cntr its state; the tests read
            // 2 as awaiting signature, 16 as archived and 32 as fully signed. A lockedBy holder
            // goes to USRLCK_TFI with LOCKTYPE_TFI 1; otherwise the lock is null with type 0.
            TestDb.Exec("INSERT INTO S_TFI (REF_TFI,GUID_TFI,VPS_TFI,VFS_TFI,VC_TFI,APP_TFI,PROL_TFI,ISA_TFI,SIGNINT_TFI,RAN_TFI,NBPTR_TFI,CNTR_TFI," +
                "REFUS_TFI,REJET_TFI,AF_REJECT_TFI,USRLCK_TFI,LOCKTYPE_TFI,FILN_TFI,TOT_TFI,CUT_TFI,CRED_TFI,CRET_TFI,DATEEXEC_TFI,REFEXT_TFI) " +
                "VALUES (?,?,?,'PDSSRV1','PDSCLI1','APP',268435456,1,0,0,?,?,?,?,?,?,?,?,37.75,3,2461390,3600,2461395,?)",
                reference, guid, Entity, nbptr, cntr, refused, rejected, antifraud, lockedBy, lockedBy == null ? 0 : 1, file, "EXT" + reference);
            return guid;
        }

        /// <summary>
        /// Amounts use the invariant culture so the decimal separator is always a point. Each
        /// EndToEndId is the remittance id plus the transfer's index, such as PMT-A-1.
        /// </summary>
        static string Remittance(string id, string date, params decimal[] amounts) =>
            "<PmtInf><PmtInfId>" + id + "</PmtInfId><ReqdExctnDt>" + date + "</ReqdExctnDt><Dbtr><Nm>ACME</Nm></Dbtr><DbtrAcct><Id><IBAN>FR7630006000011234567890189</IBAN></Id></DbtrAcct>" +
            string.Concat(amounts.Select((a, i) => "<CdtTrfTxInf><PmtId><EndToEndId>" + id + "-" + i + "</EndToEndId></PmtId><Amt><InstdAmt Ccy=\"EUR\">" +
                a.ToString(System.Globalization.CultureInfo.InvariantCulture) + "</InstdAmt></Amt><Cdtr><Nm>Supplier " + i + "</Nm></Cdtr></CdtTrfTxInf>")) + "</PmtInf>";

        /// <summary>
        /// Routes are given without the v1/pdsea/ prefix, and the signer's logon is used unless
        /// another is named.
        /// </summary>
        HttpResponseMessage Post(string route, object body, string user = "pdsea.signer") => TestDb.Post(client, "v1/pdsea/" + route, body, user);

        /// <summary>
        /// Every body starts with the entity, holder and function. Extra fields are merged in, and
        /// a key of the same name takes the extra value.
        /// </summary>
        object Q(object extra = null)
        {
            var o = JObject.FromObject(new { entitycode = Entity, holdercode = Holder, fncode = Fn });
            if (extra != null)
                o.Merge(JObject.FromObject(extra));
            return o;
        }

        /// <summary>
        /// Fails with the status and body in the message. An answer that is not a JSON object, such
        /// as an empty body, gives an empty JObject.
        /// </summary>
        JObject Ok(HttpResponseMessage r)
        {
            string body = r.Content.ReadAsStringAsync().Result;
            Assert.True(r.StatusCode == HttpStatusCode.OK, r.StatusCode + " " + body);
            return body.StartsWith("{") ? JObject.Parse(body) : new JObject();
        }

        /// <summary>
        /// The id of each entry under files, in the order the route answers.
        /// </summary>
        List<string> Ids(string route) => Ok(Post(route, Q())).Value<JArray>("files").Select(f => (string)f["id"]).ToList();

        [Fact]
        public void OrdersAreListedByState()
        {
            // The client has a second currency: each order is still listed once.
            TestDb.Exec("INSERT INTO DEVISE_REF_WEB (VPNAME,DEVISE) VALUES ('PDSCLI1','JPY')");
            // Each order carries one state, so each list holds exactly one of them, and both
            // CNTR_TFI 16 orders are archived.
            Order(96001, rejected: 1);
            Order(96002, refused: 1);
            Order(96003, antifraud: 1);
            Order(96004, lockedBy: Other);
            Order(96005, cntr: 16);
            Order(96006, cntr: 16);
            Assert.Equal(new[] { "96001" }, Ids("getrejectedorderslist"));
            Assert.Equal(new[] { "96002" }, Ids("getrefusedorderslist"));
            Assert.Equal(new[] { "96003" }, Ids("getblockedorderslist"));
            Assert.Equal(new[] { "96004" }, Ids("getlockedorderslist"));
            var archived = Ok(Post("getarchivedorderslist", Q()));
            Assert.Equal(new[] { "96005", "96006" }, archived.Value<JArray>("files").Select(f => (string)f["id"]));
            var file = archived["files"][0];
            // The file name is answered without the folder it was written to.
            Assert.Equal("order96005.xml", (string)file["filename"]);
            Assert.Equal(Other, (string)Ok(Post("getlockedorderslist", Q()))["files"][0]["holdercodelock"]);
            Assert.True((bool)file["isarchived"]);
            // externalreference filters on the REFEXT_TFI value each order was given, EXT plus its
            // reference.
            var filtered = Ok(Post("getarchivedorderslist", Q(new { filter = new[] { new { field = "externalreference", op = "eq", values = new[] { "EXT96006" } } } })));
            Assert.Equal(new[] { "96006" }, filtered.Value<JArray>("files").Select(f => (string)f["id"]));
        }

        [Fact]
        public void OrdersAreSealedSignedAndSent()
        {
            string g1 = Order(96011), g2 = Order(96012, nbptr: 2);
            // One PDSREF entry comes back per order. The first seal is the SHA-256 of that order's
            // file in uppercase hex, with BitConverter's dashes removed.
            var seals = Ok(Post("getseallist", Q(new { ids = new[] { 96011, 96012 }, guids = new[] { g1, g2 } })));
            var refs = seals.Value<JArray>("PDSREF");
            Assert.Equal(2, refs.Count);
            string expected;
            using (var sha = SHA256.Create())
                expected = BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(Path.Combine(folder, "order96011.xml")))).Replace("-", "");
            Assert.Equal(expected, (string)refs[0]["SEAL"]);
            // Sealing also locks both orders for the holder who asked.
            Assert.Equal(new[] { "96011", "96012" }, Ids("getlockedorderslist"));

            // Storing the signatures unlocks both orders. The order that needs one signature
            // reaches state 32, and the one that needs two stays at 2.
            Ok(Post("storesignaturelist", Q(new { ids = new[] { 96011, 96012 }, guids = new[] { g1, g2 }, signatures = new[] { "A1B2", "C3D4" }, secprottypes = new[] { "Ebics", "Ebics" } })));
            Assert.Empty(Ids("getlockedorderslist"));
            Assert.Equal(32, Convert.ToInt32(TestDb.Scalar("SELECT CNTR_TFI FROM S_TFI WHERE REF_TFI=96011")));
            Assert.Equal(2, Convert.ToInt32(TestDb.Scalar("SELECT CNTR_TFI FROM S_TFI WHERE REF_TFI=96012")));

            // Sending the fully signed order moves it to the archived list.
            Ok(Post("send", Q(new { ids = new[] { 96011 }, guids = new[] { g1 } })));
            Assert.Equal(new[] { "96011" }, Ids("getarchivedorderslist"));
        }

        [Fact]
        public void UnlockReleasesTheOrdersOfTheHolder()
        {
            string g1 = Order(96021);
            // Sealing locks the order, and unlock with only the ids releases it.
            Ok(Post("getseallist", Q(new { ids = new[] { 96021 }, guids = new[] { g1 } })));
            Assert.Equal(new[] { "96021" }, Ids("getlockedorderslist"));
            Ok(Post("unlock", Q(new { ids = new[] { 96021 } })));
            Assert.Empty(Ids("getlockedorderslist"));
        }

        [Fact]
        public void SignerContextIsAnswered()
        {
            string g1 = Order(96031);
            var holder = Ok(Post("getholderinfo", Q()));
            // The holder has a password row from the constructor, and getholderinfo reports it as
            // initialized.
            Assert.True((bool)holder["initialized"]);
            Assert.Empty(Ok(Post("getcertprovtypes", Q())).Value<JArray>("types"));
            Assert.Equal(2, (int)Ok(Post("getdecimals", Q()))["decimals"]["EUR"]);
            // getusers answers a bare JSON array, so it is parsed directly instead of going
            // through Ok. Both holders of the entity are listed.
            var users = JArray.Parse(Post("getusers", Q()).Content.ReadAsStringAsync().Result);
            Assert.Equal(new[] { Holder, Other }, users.Select(u => (string)u["code"]).OrderBy(c => c));
            string hash;
            // The hash of "x" matches no stored file, so exist answers false for it.
            using (var sha = SHA256.Create())
                hash = BitConverter.ToString(sha.ComputeHash(Encoding.ASCII.GetBytes("x"))).Replace("-", "");
            var exist = Ok(Post("exist", Q(new { entity = Entity, service = "PDSSRV1", client = "PDSCLI1", hashlist = new[] { hash } })));
            Assert.Equal(new[] { false }, exist.Value<JArray>("exist").Select(e => (bool)e));
            var detail = Ok(Post("getremittanceasdetaillist", Q(new { id = 96031, guid = g1, isinternalsignature = false, linesperpage = 10 })));
            // PMT-A has two transfers and PMT-B one, which the recordnb values repeat.
            Assert.Equal(2, (int)detail["nbremise"]);
            Assert.Equal(new[] { "PMT-A", "PMT-B" }, detail.Value<JArray>("remlist").Select(r => (string)r["hp_ref"]));
            Assert.Equal(new[] { 2, 1 }, detail.Value<JArray>("remlist").Select(r => (int)r["recordnb"]));
            var trans = Ok(Post("getrefconsulttransactionlist", Q(new { id = 96031, guid = g1, isinternalsignature = false, linesperpage = 10 })));
            Assert.Equal(2, (int)trans["nbremise"]);
            Assert.Equal(0, (int)trans["nbrefremise"]);
        }

        [Fact]
        public void UpdateRulesSignsTheOrdersThatHaveTheirSignatures()
        {
            Order(96061);
            // Four cases: 96061 has RAN_TFI set to 1, 96062 needs two signatures, 96063 points at
            // a file that isn't there, and 96069 has no row.
            TestDb.Exec("UPDATE S_TFI SET RAN_TFI=1 WHERE REF_TFI=96061");
            Order(96062, nbptr: 2);
            Order(96063);
            TestDb.Exec("UPDATE S_TFI SET FILN_TFI='/tmp/pds/lost.xml' WHERE REF_TFI=96063");
            // updaterules is posted under v1/supea with the signer's default credentials.
            var result = Ok(TestDb.Post(client, "v1/supea/updaterules", Q(new { ids = new[] { 96061, 96062, 96063, 96069 } })));
            Assert.Equal(new[] { "96061", "96062" }, result.Value<JArray>("ids").Select(i => (string)i));
            // Paths are answered relative to the PDS workspace.
            Assert.Equal(new[] { "Order 96063: file lost.xml not found", "Order 96069 not found" }, result.Value<JArray>("errorlist").Select(e => (string)e));
            // With entries in the error list, enderrcode is answered as the string "1", while the
            // orders without errors still appear in ids.
            Assert.Equal("1", (string)result["enderrcode"]);
            // The order needing one signature reaches 32, and the one needing two stays at 2.
            Assert.Equal(32, Convert.ToInt32(TestDb.Scalar("SELECT CNTR_TFI FROM S_TFI WHERE REF_TFI=96061")));
            Assert.Equal(2, Convert.ToInt32(TestDb.Scalar("SELECT CNTR_TFI FROM S_TFI WHERE REF_TFI=96062")));
        }

        [Fact]
        public void DelJobCancelsAnOrderStillInTheSignatureWorkflow()
        {
            // v1/comm/deljob is SfbOnly: over HTTP the licence refuses it; behind that check the SFB
            // logon (CodeID) whose holder belongs to the order's client cancels it.
            string g = Order(96071);
            // The job row is cleared first so the insert can run again. The job ties request id
            // PDS000096071 to order 96071 and the signer.
            TestDb.Exec("DELETE FROM SRVCOM_JOB WHERE REQUESTID='PDS000096071'");
            TestDb.Exec("INSERT INTO SRVCOM_JOB (REQUESTID,KIND,STATE,PERCENT,PTCRC,REF_TFI,USERNAME,DATETIME) VALUES ('PDS000096071','PDS','AddforRealSignature',0,0,96071,?,NOW())", Holder);
            // The SFB holder is placed in PDSCLI1, the client written on the order.
            TestDb.Holder("pdsea.sfb", "PDSSFB1", "PDSCLI1", null);
            Assert.Equal(HttpStatusCode.Forbidden, TestDb.Post(client, "v1/comm/deljob", new { id = "PDS000096071" }).StatusCode);
            // Behind sets the action arguments the pipeline would, with pdsea.sfb as CodeID and
            // UserName.
            var comm = Db.Behind(new Sage.Eb.SboApi.SfbcommController(), "pdsea.sfb");
            var job = new Sage.Eb.SboApi.SfbcommController.DeleteJob { id = "PDS000096071", comment = "not to be paid" };
            Assert.IsType<System.Web.Http.Results.OkResult>(comm.deljob(job));
            Assert.Null(TestDb.Scalar("SELECT REF_TFI FROM S_TFI WHERE REF_TFI=96071"));
            // Once gone, the reference matches no order of the logon's holders.
            Assert.IsType<System.Web.Http.Results.StatusCodeResult>(comm.deljob(job));
        }

        [Fact]
        public void HolderWithoutRightsIsForbiddenAndMissingFieldsAreRefused()
        {
            Order(96041, rejected: 1);
            // Other's logon and holder have no profile, so the route refuses them with 403.
            Assert.Equal(HttpStatusCode.Forbidden, Post("getrejectedorderslist", new { entitycode = Entity, holdercode = Other, fncode = Fn }, "pdsea.other").StatusCode);
            // The body leaves out holdercode, which is refused with 400.
            Assert.Equal(HttpStatusCode.BadRequest, Post("getrejectedorderslist", new { entitycode = Entity, fncode = Fn }).StatusCode);
            // The send body has guids but no ids, which is also refused with 400.
            Assert.Equal(HttpStatusCode.BadRequest, Post("send", Q(new { guids = new[] { Guid.NewGuid().ToString() } })).StatusCode);
        }

        [Fact]
        public void OrdersAreSignedOnceByAHolderAndSentOnlyWhenFullySigned()
        {
            string g = Order(96051, nbptr: 2);
            // The order is sealed and signed once by Holder; it needs a second signature from
            // another holder.
            Ok(Post("getseallist", Q(new { ids = new[] { 96051 }, guids = new[] { g } })));
            Ok(Post("storesignaturelist", Q(new { ids = new[] { 96051 }, guids = new[] { g }, signatures = new[] { "A1" }, secprottypes = new[] { "Ebics" } })));
            // The same holder has nothing left to seal on it: the list answers no seal and unlocks.
            Assert.Equal("{}", Post("getseallist", Q(new { ids = new[] { 96051 }, guids = new[] { g } })).Content.ReadAsStringAsync().Result);
            // Sent with a fully signed order, neither goes: the signed one stays signed, both are unlocked.
            string gs = Order(96053, cntr: 32);
            // The batch mixes a fully signed order with one that has one of its two signatures.
            // The whole request is refused and names the order that blocks it.
            var send = Post("send", Q(new { ids = new[] { 96053, 96051 }, guids = new[] { gs, g } }));
            Assert.Equal(HttpStatusCode.BadRequest, send.StatusCode);
            Assert.Contains("Order 96051 is not fully signed", send.Content.ReadAsStringAsync().Result);
            Assert.Equal(32, Convert.ToInt32(TestDb.Scalar("SELECT CNTR_TFI FROM S_TFI WHERE REF_TFI=96053")));
            Assert.Empty(Ids("getlockedorderslist"));
            // An order locked by another holder can't be sealed.
            string g2 = Order(96052, lockedBy: Other);
            // The seal is refused with 400, and the message names the holder holding the lock.
            var seal = Post("getseallist", Q(new { ids = new[] { 96052 }, guids = new[] { g2 } }));
            Assert.Equal(HttpStatusCode.BadRequest, seal.StatusCode);
            Assert.Contains("locked by " + Other, seal.Content.ReadAsStringAsync().Result);
        }
    }
}
