/*
 * Drives the supervision routes over HTTP against the running host with Basic authentication, then
 * checks the JSON that comes back. The static constructor resets user ADMIN, signed in as "admin",
 * and gives it profile 900 with function SUPE on $AA$ and ENT1. Every request body starts with
 * Holder, which names that entity, holder and function. Sql writes straight to MariaDB, not
 * through the service, so each test first deletes and then inserts its own rows, keyed by SUP…
 * codes and ids in the 7000, 800 and 9000 ranges. Call wraps a body fragment in braces, Ok demands
 * 200 and parses the reply, and Filter builds a one-clause filter.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using MySqlConnector;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>
    /// The supervision routes (v1/supea) called over HTTP through the service's own host, signed in
    /// as the UMAPI stand-in's users, on rows the tests put in MariaDB. The user "admin" may
    /// supervise all entities ($AA$) and ENT1 under function SUPE; "simple" lacks ExtendedApi.
    /// </summary>
    [Collection("host")]
    public class SupervisionTests
    {
        /// <summary>
        /// A JSON fragment without braces: Call adds them, and the fragments appended after it
        /// begin with a comma.
        /// </summary>
        const string Holder = "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
        readonly HostFixture host;

        static SupervisionTests()
        {
            // Deletes before inserting, so a database kept from an earlier run does not hit
            // duplicate keys. The two PRF_FN rows grant SUPE alone and SUPE with SIG, which J31
            // uses as "SUPE@SIG".
            Sql("DELETE FROM IUT WHERE VUNAME='ADMIN'; DELETE FROM UTILS WHERE VUNAME='ADMIN'; DELETE FROM PRU WHERE VUNAME='ADMIN'; DELETE FROM PRF_FN WHERE IDPRF=900;" +
                "INSERT INTO IUT(ID_UTIL,VUNAME) VALUES('admin','ADMIN');" +
                "INSERT INTO UTILS(VUNAME,VPNAME,LCID,EMAIL_UTIL) VALUES('ADMIN','$AA$',1033,'admin@bank'),('ADMIN','ENT1',1033,'admin@bank');" +
                "INSERT INTO PRU(VUNAME,IDPRF,ACTIF) VALUES('ADMIN',900,1);" +
                "INSERT INTO PRF_FN(IDPRF,VXNAME,FNNAME) VALUES(900,'SUPE',''),(900,'SUPE','SIG');");
        }

        public SupervisionTests(HostFixture host) { this.host = host; }

        /// <summary>
        /// Runs the whole text as one command, so several statements separated by semicolons go in
        /// a single call.
        /// </summary>
        internal static void Sql(string sql)
        {
            // The port comes from DB_PORT and defaults to 3307.
            string port = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + port + ";Database=backend;User ID=backend;Password=backend;AllowUserVariables=true"))
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                cnx.Open();
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// A null user sends no Authorization header, which is how the 401 case is produced; any
        /// other user or password is sent as Basic credentials.
        /// </summary>
        HttpResponseMessage Call(string route, string body, string user = "admin", string password = "admin")
        {
            using (var client = new HttpClient { BaseAddress = host.Client.BaseAddress })
            {
                if (user != null)
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(user + ":" + password)));
                // Blocks on .Result; the body fragment becomes a JSON object posted under
                // v1/supea/.
                return client.PostAsync("v1/supea/" + route, new StringContent("{" + body + "}", Encoding.UTF8, "application/json")).Result;
            }
        }

        JToken Ok(string route, string body)
        {
            var r = Call(route, body);
            string text = r.Content.ReadAsStringAsync().Result;
            // The failure message carries the route, status and body for diagnosis.
            Assert.True(r.StatusCode == HttpStatusCode.OK, route + ": " + r.StatusCode + " " + text);
            // Routes that answer with an empty body, such as deletemodel, yield null.
            return text.Length == 0 ? null : JToken.Parse(text);
        }

        /// <summary>
        /// Only the values go through JsonConvert, so they are quoted and escaped; field and op are
        /// inserted raw. The result starts with a comma and ends with "]", and tests add a second
        /// clause by trimming that "]" and appending their own.
        /// </summary>
        static string Filter(string field, string op, params string[] values)
        {
            return ",\"filter\":[{\"field\":\"" + field + "\",\"op\":\"" + op + "\",\"values\":" + JsonConvert.SerializeObject(values) + "}]";
        }

        [Fact]
        public void J11_AuditEventsOfAFile()
        {
            // 9001 and 9002 mention file 4711, in one case written ":4711", while 9003 is about
            // 4712.
            Sql("DELETE FROM EVENT WHERE AUDITID BETWEEN 9001 AND 9003;" +
                "INSERT INTO EVENT(AUDITID,DATETIME_EVT,TYPE_EVT,NOMDOM,NOMMODULE,NOMUTILISATEUR,LIBELLE1,LIBELLE2) VALUES" +
                "(9001,NOW(),0,'DOM','P5CPDS','admin','File 4711 ','signed')," +
                "(9002,NOW(),2,'DOM','P5CPDS','bob','File :4711 ','refused')," +
                "(9003,NOW(),1,'DOM','P5CPDS','bob','File 4712 ',NULL);");

            var events = (JArray)Ok("geteventdata", Holder + ",\"id\":4711");
            // detail is LIBELLE1 followed by LIBELLE2, for example "File 4711 " plus "signed"
            // gives "File 4711 signed". 9003 is excluded even though its LIBELLE2 is NULL.
            Assert.Equal(new[] { "File 4711 signed", "File :4711 refused" }, new[] { (string)events[0]["detail"], (string)events[1]["detail"] });
            Assert.True((bool)Ok("geteventcount", Holder + ",\"id\":4711")["iseventexist"]);

            // The Error filter keeps 9002 and drops 9001; the two rows differ in TYPE_EVT.
            var errors = (JArray)Ok("getauditlog", Holder + Filter("type", "eq", "Error"));
            Assert.Contains(errors, e => (int)e["id"] == 9002);
            Assert.DoesNotContain(errors, e => (int)e["id"] == 9001);
            // A startswith filter that matches no event gives an empty array, not an error.
            Assert.Empty((JArray)Ok("getauditlog", Holder + Filter("detail", "startswith", "No such file")));
        }

        /// <summary>
        /// Projects one field of each array item to a string, "id" by default.
        /// </summary>
        static string[] Ids(JToken list, string name = "id")
        {
            return ((JArray)list).Select(x => (string)x[name]).ToArray();
        }

        [Fact]
        public void J11_SignatureOrdersStatusLocksAndLifeCycle()
        {
            // Orders 7001 and 7002 belong to SUPENT1. 7002 is locked by ADMIN with type 16, and
            // its lock history has that lock followed by an empty row. Only 7001 has a workflow
            // status row.
            Sql("DELETE FROM S_TFI WHERE REF_TFI IN (7001,7002); DELETE FROM S_TFI_HSTLOCK WHERE REF=7002; DELETE FROM WMSTATUS_S_TFI WHERE REF_TFI=7001;" +
                "DELETE FROM WMFILEDE WHERE REFTFI IN (7001,7002); DELETE FROM ENTITE WHERE VPNAME IN ('SUPENT1','SUPCLI1'); DELETE FROM SRVC WHERE VXNAME='SUPSRV1';" +
                "INSERT INTO ENTITE(VPNAME,NOM) VALUES('SUPENT1','Entity one'),('SUPCLI1','Client one'); INSERT INTO SRVC(VXNAME,LIBELLE) VALUES('SUPSRV1','Service one');" +
                "INSERT INTO S_TFI(REF_TFI,REFANT_TFI,VPS_TFI,VFS_TFI,VC_TFI,PROL_TFI,ISA_TFI,SIGNINT_TFI,PRED_TFI,PRET_TFI,PRD_TFI,PRT_TFI,NBPTR_TFI,RAN_TFI,FILN_TFI,TOT_TFI,AMOUNTDEV_TFI,CNTR_TFI,USRLCK_TFI,REJET_TFI,REFUS_TFI,AF_REJECT_TFI,REFEXT_TFI,S1A_TFI,S1D_TFI,S1T_TFI,PNA_TFI,S2D_TFI,S2T_TFI,LOCKTYPE_TFI,LOCKDESC_TFI,PARAPH_SEAL_TFI,CUT_TFI,GUID_TFI,PARAPH_OPE_UNIT_ACC_TFI) VALUES" +
                "(7001,0,'SUPENT1','SUPSRV1','SUPCLI1',268435456,0,0,2461000,3600,2461000,3600,2,1,'pay1.xml',1500.50,'1500.50',2,NULL,0,0,0,'EXT1','',0,0,'',0,0,0,NULL,0,0,'g1',0)," +
                "(7002,0,'SUPENT1','SUPSRV1','SUPCLI1',128,0,0,2461001,3600,2461001,3600,1,0,'pay2.xml',20,'20',2,'ADMIN',0,0,0,'EXT2','',0,0,'',0,0,16,'signing',0,0,'g2',0);" +
                "INSERT INTO S_TFI_HSTLOCK(REF,LOCKTYPE,DATE_REC,USRLCK,LOCKDESC) VALUES(7002,16,NOW(),'ADMIN','signing'),(7002,0,NOW(),'','');" +
                "INSERT INTO WMSTATUS_S_TFI(REF_TFI,STATUS,STATUS_DATE,STATUS_VUNAME) VALUES(7001,3,NOW(),'ADMIN');" +
                "INSERT INTO WMFILEDE(CORRID,REFTFI,IDFIC,STATUS_DATE,STATUS,VPNAME,TYPEPTC,VXNAME,VCNAME,REFEXT,AMOUNT,NBR_TRANS,DEVREF,CONTRACTMODE,SENS) VALUES" +
                "(1,7001,501,NOW(),3,'SUPENT1',268435456,'SUPSRV1','SUPCLI1','EXT1',1500.5,3,'EUR',0,0),(2,7002,502,NOW(),1,'SUPENT1',128,'SUPSRV1','SUPCLI1','EXT2',20,1,'EUR',0,0);");
            string mine = Filter("entitycode", "eq", "SUPENT1");

            // The expected order puts 7002 before 7001.
            Assert.Equal(new[] { "7002", "7001" }, Ids(Ok("getstatusorderslist", Holder + mine)));
            // Clauses are combined, so adding a protocol clause to the entity clause keeps only
            // one order.
            Assert.Equal(new[] { "7001" }, Ids(Ok("getstatusorderslist", Holder + mine.TrimEnd(']') + ",{\"field\":\"protocol\",\"op\":\"eq\",\"values\":[\"Ebics\"]}]")));
            Assert.Equal(new[] { "7002", "7001" }, Ids(Ok("gettransmittedfile", Holder + mine)));
            Assert.Equal(new[] { "7002" }, Ids(Ok("gettransmittedfile", Holder + mine.TrimEnd(']') + ",{\"field\":\"protocol\",\"op\":\"eq\",\"values\":[\"Ftp\",\"Sftp\"]}]")));
            // Both WMFILEDE rows are dated NOW(), so none is older than 2020, while the keyword
            // "today" matches both.
            Assert.Empty(Ids(Ok("gettransmittedfile", Holder + mine.TrimEnd(']') + ",{\"field\":\"statusdate\",\"op\":\"lt\",\"values\":[\"2020-01-01\"]}]")));
            Assert.Equal(new[] { "7002", "7001" }, Ids(Ok("gettransmittedfile", Holder + mine.TrimEnd(']') + ",{\"field\":\"statusdate\",\"op\":\"eq\",\"values\":[\"today\"]}]")));

            Assert.Equal(new[] { "7002", "7001" }, Ids(Ok("getbeingsignedfile", Holder + mine)));
            // The amount is given with a thousands separator; 1500.50 passes gte 1,500.50 and 20
            // does not.
            Assert.Equal(new[] { "7001" }, Ids(Ok("getbeingsignedfile", Holder + mine.TrimEnd(']') + ",{\"field\":\"vtotamount\",\"op\":\"gte\",\"values\":[\"1,500.50\"]}]")));
            var locked = (JArray)Ok("getlockedorderslist", Holder + mine);
            Assert.Equal(new[] { "7002" }, Ids(locked));
            // holdercodelock is the USRLCK_TFI of the locked order.
            Assert.Equal("ADMIN", (string)locked[0]["holdercodelock"]);
            // The empty lock type with no holder is reported as an unlock.
            Assert.Equal(new[] { 16, 17 }, ((JArray)Ok("getorderslockhst", Holder + ",\"id\":7002")).Select(x => (int)x["locktype"]).ToArray());
            // The life cycle of 7001 includes a status entry carrying its own id.
            Assert.Contains((JArray)Ok("getfilelifecycle", Holder + ",\"id\":7001")["filestatus"], x => (int)x["id"] == 7001);
        }

        [Fact]
        public void J13_ReferenceListsForTheScreens()
        {
            // SUPENT2 gets one contract on the emit-only service and two on the readable
            // receive-only service, one of them with client $AA$ and CONTRACTMODE 1.
            Sql("DELETE FROM ENTITE WHERE VPNAME IN ('SUPENT2','SUPCLI2'); DELETE FROM SRVC WHERE VXNAME IN ('SUPSRVE','SUPSRVR'); DELETE FROM INFSFIC WHERE VXNAME IN ('SUPSRVE','SUPSRVR');" +
                "DELETE FROM WMCONTRACT WHERE VPNAME='SUPENT2'; DELETE FROM EVENT WHERE NOMMODULE='SUPTEST';" +
                "INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE) VALUES('SUPENT2','Entity two',2),('SUPCLI2','Client two',3);" +
                "INSERT INTO SRVC(VXNAME,LIBELLE,TYPE_SERVICE) VALUES('SUPSRVE','Emission',0),('SUPSRVR','Reception',0);" +
                "INSERT INTO INFSFIC(VXNAME,EMITONLY,RECEPTONLY,ACCES_LECT_OK) VALUES('SUPSRVE',1,0,0),('SUPSRVR',0,1,1);" +
                "INSERT INTO WMCONTRACT(VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES('SUPENT2','SUPSRVE','SUPCLI2',268435456,0),('SUPENT2','SUPSRVR','SUPCLI2',128,0),('SUPENT2','SUPSRVR','$AA$',128,1);" +
                "INSERT INTO EVENT(AUDITID,DATETIME_EVT,TYPE_EVT,NOMMODULE) VALUES(9010,NOW(),0,'SUPTEST');");

            // In the Send direction SUPENT2 has exactly one protocol, Ebics, holding only SUPSRVE.
            JToken send = ((JArray)Ok("getcontractlist", Holder + ",\"dir\":\"Send\"")["contracts"]).Single(c => (string)c["code"] == "SUPENT2");
            Assert.Equal("Ebics", (string)send["ptc"].Single()["code"]);
            Assert.Equal("SUPSRVE", (string)send["ptc"][0]["svc"].Single()["code"]);
            JToken recv = ((JArray)Ok("getcontractlist", Holder + ",\"dir\":\"Recv\"")["contracts"]).Single(c => (string)c["code"] == "SUPENT2");
            // The two receive contracts on SUPSRVR appear as one protocol with one service.
            Assert.Equal("SUPSRVR", (string)recv["ptc"].Single()["svc"].Single()["code"]);

            var values = Ok("getfiltervalues", Holder);
            // The module list includes SUPTEST, taken from event 9010.
            Assert.Contains("SUPTEST", values["modules"].Select(m => (string)m));
            Assert.Contains("SUPENT2", Ids(values["entitytable"]));
            Assert.Contains("SUPENT2", Ids(Ok("getentityuserlist", Holder)["entities"], "code"));
            // Server contracts: those of readable services only.
            Assert.Equal(new[] { "SUPSRVR" }, ((JArray)Ok("getsrvcontractlist", Holder)["contracts"]).Single(c => (string)c["code"] == "SUPENT2")["svc"].Select(x => (string)x).ToArray());
            // xUnit's Subset checks that its second set lies within the first, so both test
            // services must appear in the service list.
            Assert.Subset(new System.Collections.Generic.HashSet<string>(Ids(Ok("getservicelist", Holder), "code")), new System.Collections.Generic.HashSet<string> { "SUPSRVE", "SUPSRVR" });
        }

        [Fact]
        public void J14_SavedViewsAndPreferences()
        {
            // A fresh GUID per run; replies are matched ignoring case because the stored id may
            // come back in another case.
            string id = Guid.NewGuid().ToString();
            string type = ",\"type\":\"sup-sig-status\"";
            // filter and pattern are JSON texts nested as strings, and getmodellist returns them
            // parsed, as saved["filter"] and saved["take"] show.
            var model = new JObject
            {
                ["type"] = "sup-sig-status", ["id"] = id, ["label"] = "My view", ["shared"] = false,
                ["filter"] = "{\"filter\":[{\"field\":\"protocol\",\"op\":\"eq\",\"values\":[\"Ebics\"]}]}",
                ["pattern"] = "{\"columns\":[{\"f\":\"id\",\"i\":0,\"w\":80}],\"take\":50,\"sort\":[{\"field\":\"id\",\"dir\":\"Desc\"}]}"
            }.ToString(Formatting.None);
            // Deleting an id that was never saved still answers 200.
            Ok("deletemodel", Holder + ",\"id\":\"" + id + "\"");
            // Removes the model's outer braces so its members join the Holder body.
            Ok("savemodel", Holder + "," + model.Substring(1, model.Length - 2));
            JToken saved = ((JArray)Ok("getmodellist", Holder + type)["models"]).Single(m => ((string)m["id"]).Equals(id, StringComparison.OrdinalIgnoreCase));
            Assert.Equal("Ebics", (string)saved["filter"][0]["values"][0]);
            Assert.Equal(50, (int)saved["take"]);
            // A newly saved model is not selected until selectmodel is called.
            Assert.False((bool)saved["selected"]);
            Ok("selectmodel", Holder + type + ",\"id\":\"" + id + "\"");
            Assert.True((bool)((JArray)Ok("getmodellist", Holder + type)["models"]).Single(m => ((string)m["id"]).Equals(id, StringComparison.OrdinalIgnoreCase))["selected"]);
            Ok("deletemodel", Holder + ",\"id\":\"" + id + "\"");
            Assert.DoesNotContain((JArray)Ok("getmodellist", Holder + type)["models"], m => ((string)m["id"]).Equals(id, StringComparison.OrdinalIgnoreCase));
            // another holder's model stays theirs
            string theirs = Guid.NewGuid().ToString().ToUpper();
            // The other holder's model is tied to its FILTERPAY row through LAST_INSERT_ID().
            Sql("INSERT INTO FILTERPAY(VUNAME,VPNAME,TYPE,UTILISATION) VALUES('OTHER','ENT1',150,0); INSERT INTO MODEL_SETTINGS(IDMODEL,IDFILTER,PID,LABEL) VALUES('" + theirs + "',LAST_INSERT_ID(),0,'Theirs');");
            Assert.Equal(HttpStatusCode.Forbidden, Call("deletemodel", Holder + ",\"id\":\"" + theirs + "\"").StatusCode);

            // The preferences go in as an escaped JSON string and getpreferences returns them as
            // an object.
            Ok("savepreferences", Holder + ",\"preferences\":\"{\\\"theme\\\":\\\"dark\\\"}\"");
            Assert.Equal("dark", (string)Ok("getpreferences", Holder)["theme"]);
        }

        [Fact]
        public void J15_SupervisorRightsOnContracts()
        {
            // Right rows 801 and 802 exist for SUPENT3, and all of SUPV1's user rights are
            // cleared, so both start unselected.
            Sql("DELETE FROM WMRIGHTENTITY WHERE WMREID IN (801,802); DELETE FROM WMRIGHTUSER WHERE VUNAME='SUPV1';" +
                "INSERT INTO WMRIGHTENTITY(WMREID,WMVPNAME,VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES(801,'SUPENT3','SUPENT3','SRVA','CLIA',268435456,0),(802,'SUPENT3','SUPENT3','SRVB','CLIA',128,0);");
            string sup = ",\"sup_entitycode\":\"SUPENT3\",\"sup_usercode\":\"SUPV1\"";
            Assert.Equal(new[] { false, false }, ((JArray)Ok("getaccesscontractsup", Holder + sup)).Select(c => (bool)c["selected"]).ToArray());
            // Saving only 802 answers SuccessSave; afterwards the rights come back ordered 801
            // then 802, with only 802 selected.
            Assert.Equal("SuccessSave", (string)Ok("savecontractsups", Holder + sup + ",\"selids\":[802]")["issue"]);
            var rights = (JArray)Ok("getaccesscontractsup", Holder + sup);
            Assert.Equal(new[] { "801", "802" }, Ids(rights));
            Assert.Equal(new[] { false, true }, rights.Select(c => (bool)c["selected"]).ToArray());
            // The supervisor's user code is required.
            Assert.Equal(HttpStatusCode.BadRequest, Call("savecontractsups", Holder + ",\"sup_entitycode\":\"SUPENT3\",\"selids\":[801]").StatusCode);
        }

        [Fact]
        public void J16_EbicsBankDirectory()
        {
            // Clears every table a saved bank touches and creates the BANQUES folder only if it is
            // absent.
            Sql("DELETE FROM ENTITE WHERE VPNAME IN ('SUPBNK1','SUPBNK2'); DELETE FROM EBICSMD WHERE VPNAME IN ('SUPBNK1','SUPBNK2'); DELETE FROM EBICSUSERS_DEM WHERE VPNAME IN ('SUPBNK1','SUPBNK2');" +
                "DELETE FROM LIEN_NTW WHERE VPNAME IN ('SUPBNK1','SUPBNK2'); DELETE FROM TCPIP WHERE VPNAME IN ('SUPBNK1','SUPBNK2'); DELETE FROM SIGN_ENT WHERE VPNAME IN ('SUPBNK1','SUPBNK2');" +
                "DELETE FROM SRVC WHERE VXNAME='SUPSRVB'; DELETE FROM INFSFIC WHERE VXNAME='SUPSRVB'; INSERT INTO SRVC(VXNAME,LIBELLE) VALUES('SUPSRVB','Statements'); INSERT INTO INFSFIC(VXNAME,EMITONLY,RECEPTONLY) VALUES('SUPSRVB',0,1);" +
                "INSERT INTO GRP_ENT(FOLDER,NUM_FOLDER) SELECT 'BANQUES',77 FROM DUAL WHERE NOT EXISTS(SELECT 1 FROM GRP_ENT WHERE FOLDER='BANQUES');");
            Ok("saveebicsbank", Holder + ",\"bankcode\":\"SUPBNK1\",\"biccode\":\"SUPAFRPP\",\"bankname\":\"Bank One\",\"url\":\"https://ebics.one.example:443/ebics\",\"hostid\":\"HOSTONE\",\"version\":\"3.0\",\"suspended\":false,\"services\":[\"SUPSRVB\"]");
            Ok("saveebicsbank", Holder + ",\"bankcode\":\"SUPBNK2\",\"biccode\":\"SUPBFRPP\",\"bankname\":\"Bank Two\",\"url\":\"https://ebics.two.example/ebics\",\"hostid\":\"HOSTTWO\",\"version\":\"2.5\",\"suspended\":true,\"services\":[\"SUPSRVB\"]");
            // The filter array is left open, and each call closes it with "]" or adds a second
            // clause first.
            string mine = ",\"filter\":[{\"field\":\"code\",\"op\":\"startswith\",\"values\":[\"SUPBNK\"]}";

            var banks = (JArray)Ok("getebicsbanklist", Holder + mine + "]");
            Assert.Equal(new[] { "SUPBNK1", "SUPBNK2" }, Ids(banks, "code"));
            Assert.Equal(new[] { "https://ebics.one.example/ebics", "3.0" }, new[] { (string)banks[0]["url"], (string)banks[0]["version"] });
            Assert.Equal(new[] { "SUPBNK1" }, Ids(Ok("getebicsbanklist", Holder + mine + ",{\"field\":\"version\",\"op\":\"eq\",\"values\":[\"3.0\"]}]"), "code"));
            // Booleans are filtered as the string "true".
            Assert.Equal(new[] { "SUPBNK2" }, Ids(Ok("getebicsbanklist", Holder + mine + ",{\"field\":\"suspended\",\"op\":\"eq\",\"values\":[\"true\"]}]"), "code"));
            Assert.Equal(new[] { "SUPSRVB" }, Ids(Ok("getebicsbanksvclist", Holder + ",\"bankcode\":\"SUPBNK1\""), "code"));
            // A BIC held by another bank is refused.
            Assert.Equal(HttpStatusCode.BadRequest, Call("saveebicsbank", Holder + ",\"bankcode\":\"SUPBNK3\",\"biccode\":\"SUPAFRPP\",\"bankname\":\"Bank Three\",\"url\":\"https://x.example/e\",\"services\":[]").StatusCode);
        }

        [Fact]
        public void J31_UsageReportIsLogged()
        {
            string session = Guid.NewGuid().ToString();
            // The same holder under function SUPE@SIG, which profile 900 grants.
            Ok("setreport", Holder.Replace("SUPE@", "SUPE@SIG") + ",\"level\":\"Info\",\"idsession\":\"" + session + "\",\"nbtrn\":3,\"amount\":12.5,\"description\":\"three signed\",\"idsignature\":\"S1\"");
            string log = System.IO.File.ReadAllText(MyConfig.AppSettings("LogFile"));
            // The log line joins session, entity, holder, function, count, amount, description and
            // signature in that order.
            Assert.Contains("session " + session + " entity $AA$ holder ADMIN function SUPE@SIG transactions 3 amount 12.5 three signed signature S1", log);
        }

        [Fact]
        public void TheShippedDsnSettingReadsBackAsTheConnectionString()
        {
            // Climbs from the test assembly folder to the shipped settings values.xml.
            string values = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(SupervisionTests).Assembly.Location),
                "../../../../../011_CalneZo/settings/registry/LocalMachine/software/raldevio/smp_p5/values.xml");
            string scrambled = System.Xml.Linq.XDocument.Load(values).Root.Elements("value")
                .Single(v => (string)v.Attribute("name") == "Pilot 5 ODBC Connection string for decisional database").Value;
            // StringExtensions of the service itself (p5bam and p5wcert compile in their own copies).
            var decrypt = typeof(MyConfig).Assembly.GetType("CalneZo.StringExtensions").GetMethod("DecryptFromb64", new[] { typeof(string), typeof(MyConfig).Assembly.GetType("CalneZo.StringExtensions+Scrambling") });
            // The decrypted value must equal the connection string given here.
            Assert.Equal("Provider=SQLOLEDB;Data Source=127.0.0.1,3307;Initial Catalog=backend;User ID=backend;Password=backend",
                decrypt.Invoke(null, new object[] { scrambled, -2 }));
        }

        [Fact]
        public void RequestsAreRefusedWithoutSignInRightsOrFields()
        {
            // Missing credentials and a wrong password both answer 401, before any right is
            // checked.
            Assert.Equal(HttpStatusCode.Unauthorized, Call("geteventcount", Holder + ",\"id\":1", user: null).StatusCode);
            Assert.Equal(HttpStatusCode.Unauthorized, Call("geteventcount", Holder + ",\"id\":1", password: "wrong").StatusCode);
            // SimpleApi only: the supervision API asks for ExtendedApi.
            Assert.Equal(HttpStatusCode.Forbidden, Call("geteventcount", Holder + ",\"id\":1", "simple", "simple").StatusCode);
            // No rights on the entity, to read its events or to save supervisor rights on it.
            string other = "\"entitycode\":\"OTHER\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
            Assert.Equal(HttpStatusCode.Forbidden, Call("geteventdata", other + ",\"id\":1").StatusCode);
            Assert.Equal(HttpStatusCode.Forbidden, Call("geteventcount", other + ",\"id\":1").StatusCode);
            Assert.Equal(HttpStatusCode.Forbidden, Call("savecontractsups", other + ",\"sup_entitycode\":\"SUPENT3\",\"sup_usercode\":\"SUPV1\",\"selids\":[]").StatusCode);
            // The function code is required.
            Assert.Equal(HttpStatusCode.BadRequest, Call("geteventcount", "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"id\":1").StatusCode);
            // An unknown filter field.
            Assert.Equal(HttpStatusCode.BadRequest, Call("getauditlog", Holder + Filter("nosuchfield", "eq", "x")).StatusCode);
        }
    }
}
