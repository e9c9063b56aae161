/*
 * Tests the v1/admin provisioning routes in two ways: over HTTP through the host fixture, and by
 * calling SAdminController directly with the action arguments Db.Behind sets. Db reaches the same
 * MariaDB through MySqlConnector with @a, @b… parameters. It also writes the Dsn and install path
 * into MyConfig's private cache, so direct calls read the test database. Http sends Basic-auth
 * JSON posts and checks their status. The tests create holdings, agencies, enterprises, accounts,
 * EBICS banks, contracts, signature rules, users and signers, then read back the rows or check the
 * refusal message.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Results;
using MySqlConnector;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>The project's MariaDB (scripts/db.sh, db/db.env) as the tests reach it, and the
    /// action arguments the request pipeline sets before an action runs.</summary>
    static class Db
    {
        /// <summary>
        /// DB_PORT overrides the default port 3307, as in the other test files.
        /// </summary>
        public static readonly string Port = System.Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
        /// <summary>
        /// OLE DB form of the same database, which UseAsDsn writes as the Dsn setting and Behind
        /// gives as the connection string.
        /// </summary>
        public static readonly string Dsn = "Provider=SQLOLEDB;Data Source=127.0.0.1," + Port + ";Initial Catalog=backend;User ID=backend;Password=backend";

        public static object Scalar(string sql, params object[] values)
        {
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + Port + ";Database=backend;User ID=backend;Password=backend"))
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                cnx.Open();
                // Values bind to @a, @b, @c… in order, so the SQL must name them that way; a 27th
                // value would get the character after z.
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + (char)('a' + i), values[i]);
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Runs the statement through Scalar and drops the result.
        /// </summary>
        public static void Exec(string sql, params object[] values) { Scalar(sql, values); }

        /// <summary>The default tenant's Dsn setting and the InstallPath of the tools (the service's
        /// folder), as the settings would give them.</summary>
        public static void UseAsDsn()
        {
            // Reads MyConfig's private static _cache by reflection and writes the two keys
            // straight into it, so settings lookups of :Dsn and :InstallPath get these values.
            var cache = (System.Collections.Concurrent.ConcurrentDictionary<string, string>)typeof(MyConfig)
                .GetField("_cache", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
            cache[":Dsn"] = Dsn;
            // The install path is the folder of the assembly that holds MyConfig.
            cache[":InstallPath"] = System.IO.Path.GetDirectoryName(typeof(MyConfig).Assembly.Location);
        }

        /// <summary>
        /// Dsn is set first. Tenant is null, and CodeID and UserName both carry the logon,
        /// admin@bank unless a test names another.
        /// </summary>
        public static T Behind<T>(T controller, string user = "admin@bank") where T : ApiController
        {
            UseAsDsn();
            controller.ActionContext = new HttpActionContext();
            controller.ActionContext.ActionArguments["Tenant"] = null;
            controller.ActionContext.ActionArguments["ConnectionString"] = Dsn;
            controller.ActionContext.ActionArguments["CodeID"] = user;
            controller.ActionContext.ActionArguments["UserName"] = user;
            controller.ActionContext.ActionArguments["ComComputerName"] = "localhost";
            return controller;
        }

        public static T Ok<T>(IHttpActionResult r)
        {
            // On failure the message is the refusal text when there is one, otherwise the name of
            // the result's type.
            Assert.True(r is OkNegotiatedContentResult<T>, (r as BadRequestErrorMessageResult)?.Message ?? r.GetType().Name);
            return ((OkNegotiatedContentResult<T>)r).Content;
        }

        /// <summary>
        /// Fails unless the action refused with a message, and returns that message for comparison.
        /// </summary>
        public static string Refused(IHttpActionResult r) { return Assert.IsType<BadRequestErrorMessageResult>(r).Message; }

        /// <summary>Asks again, as a client polls, while a background job still runs.</summary>
        public static T Polled<T>(System.Func<T> ask, System.Func<T, bool> running)
        {
            T r = ask();
            // Asks at most 100 more times, 100 ms apart, so about ten seconds. The last answer is
            // returned even if it still counts as running.
            for (int i = 0; running(r) && i < 100; i++) { System.Threading.Thread.Sleep(100); r = ask(); }
            return r;
        }
    }

    /// <summary>Calls to the service the host fixture runs, signed in as a user of the UMAPI stand-in.</summary>
    static class Http
    {
        public static HttpResponseMessage Send(HostFixture host, string path, object body, string user = "admin", bool redirect = true)
        {
            var req = new HttpRequestMessage(HttpMethod.Post, path) { Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json") };
            // The password sent is the user name itself.
            req.Headers.Authorization = new AuthenticationHeaderValue("Basic", System.Convert.ToBase64String(Encoding.ASCII.GetBytes(user + ":" + user)));
            if (redirect)
                return host.Client.SendAsync(req).Result;
            // With redirect off, a separate client that doesn't follow redirects sends the
            // request, so the caller sees the 3xx answer and its Location header.
            using (var client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { BaseAddress = host.Client.BaseAddress })
                return client.SendAsync(req).Result;
        }

        /// <summary>The JSON answer of a call that must give the status expected.</summary>
        public static JToken Post(HostFixture host, string path, object body, HttpStatusCode expected = HttpStatusCode.OK)
        {
            var resp = Send(host, path, body);
            string text = resp.Content.ReadAsStringAsync().Result;
            // The failure message names the path, the status and the body.
            Assert.True(resp.StatusCode == expected, path + ": " + resp.StatusCode + " " + text);
            // An empty body gives null rather than a parse error.
            return text.Length == 0 ? null : JToken.Parse(text);
        }
    }

    /// <summary>Provisioning through v1/admin on the provisioning server stand-in, over HTTP
    /// as an administrator; the rules behind the pipeline (tenant and connection set as it sets them).</summary>
    [Collection("host")]
    public class SAdminTests
    {
        readonly HostFixture host;
        /// <summary>
        /// The settings cache is filled before any direct controller call.
        /// </summary>
        public SAdminTests(HostFixture host) { this.host = host; Db.UseAsDsn(); }

        static SAdminController Admin() { return Db.Behind(new SAdminController()); }

        static string Holding(string name)
        {
            // Calls the action directly as admin@bank and returns the entity code from its
            // ProvResponse.
            return Db.Ok<SAdminController.ProvResponse>(Admin().ProvHolding(new SAdminController.ProvHoldingQuery { holdingname = name, town = "Lyon", isocountrycode = "FR" })).entitycode;
        }

        /// <summary>
        /// Posts to v1/admin/&lt;path&gt; and returns one string field of the answer, entitycode by
        /// default.
        /// </summary>
        string Code(string path, object body, string field = "entitycode") { return (string)Http.Post(host, "v1/admin/" + path, body)[field]; }

        /// <summary>An EBICS bank with its host id and a service offered to SaaS clients.</summary>
        static string EbicsBank(string code, string bic)
        {
            // Seeds a bank directly: an entity of partner type 1, its BIC, a protocol row, an
            // EBICSUSERS_DEM row with HOST<code> as host id, and the RELEVES service with a URL
            // made from the lower-cased code.
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,VALIDITE_CONTRAT) VALUES (@a,@b,1,0)", code, "Banque " + code);
            Db.Exec("INSERT INTO SIGN_ENT(VPNAME,IDBIC,CODEPAYS) VALUES (@a,@b,'FR')", code, bic);
            Db.Exec("INSERT INTO PTC(VPNAME,TYPE) VALUES (@a,268435456)", code);
            Db.Exec("INSERT INTO EBICSUSERS_DEM(VPNAME,ALIAS,HOSTID) VALUES (@a,@a,@b)", code, "HOST" + code);
            Db.Exec("INSERT INTO EBICSMD(VPNAME,VXNAME,VCNAME,URL) VALUES (@a,'RELEVES','$AA$',@b)", code, "https://ebics." + code.ToLower() + ".example/ebics");
            return code;
        }

        [Fact]
        public void J23_HoldingAgencyAccountEnterpriseSubsidiary()
        {
            string holding = Code("provholding", new { holdingname = "Banque du Rhone", town = "Lyon", isocountrycode = "FR" });
            // The holding's code starts with BANQUE, the first word of its name in capitals, and
            // its entity has partner type 2.
            Assert.StartsWith("BANQUE", holding);
            Assert.Equal(2, System.Convert.ToInt32(Db.Scalar("SELECT TYPE_PARTENAIRE FROM ENTITE WHERE VPNAME=@a", holding)));

            string agency = Code("creatagency", new { bankcode = holding, agencyname = "Lyon Part-Dieu", biccode = "BDRHFRPP", otheridtype = "SIREN", otherid = "552100554", isocountrycode = "FR" }, "agencycode");
            // The agency keeps the type of its other identifier under its own code and the
            // holding's.
            Assert.Equal("SIREN", Db.Scalar("SELECT TYPE_AUTRE_IDENT FROM AGENCE WHERE CODEAGENCE=@a AND VPNAME=@b", agency, holding));

            string enterprise = Code("proventerprise", new { enterprisename = "Acme Industrie", isocountrycode = "FR" });
            string subsidiary = Code("provsubsidiary", new { entitycode = enterprise, subsidiaryname = "Acme Sud", isocountrycode = "FR" });
            // The subsidiary's entity row points at the enterprise through ATTACH_ENTITY.
            Assert.Equal(enterprise, Db.Scalar("SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME=@a", subsidiary));

            var account = new { entitycode = subsidiary, agencycode = agency, accountname = "Courant", accountnumber = "00012345678", currencycode = "EUR", isocountrycode = "FR" };
            Http.Post(host, "v1/admin/createaccount", account);
            // The account belongs to the subsidiary and is filed under the agency.
            Assert.Equal(subsidiary, Db.Scalar("SELECT VPNAME FROM CPTE WHERE CODEAGENCE=@a AND COMPTE='00012345678'", agency));
            // The same account number in the same agency is not created a second time.
            Assert.Equal("account number not created", (string)Http.Post(host, "v1/admin/createaccount", account, HttpStatusCode.BadRequest)["Message"]);
        }

        [Fact]
        public void EmptyFieldIsRefusedBeforeTheServerIsAsked()
        {
            // Validation refuses the empty name before the action runs. The error is reported
            // under the action parameter's name, oQuery, and no entity with an empty name is
            // written.
            var state = Http.Post(host, "v1/admin/provholding", new { holdingname = "", isocountrycode = "FR" }, HttpStatusCode.BadRequest)["ModelState"];
            Assert.NotNull(state["oQuery.holdingname"]);
            Assert.Null(Db.Scalar("SELECT VPNAME FROM ENTITE WHERE NOM=''"));
            // An unknown user is refused with 401 before any check of the body.
            Assert.Equal(HttpStatusCode.Unauthorized, Http.Send(host, "v1/admin/provholding", new { holdingname = "X", isocountrycode = "FR" }, "nobody").StatusCode);
        }

        [Fact]
        public void SameNameGivesAnotherCodeAndUnknownParentIsRefused()
        {
            // Two holdings with the same name get different codes that share their first six
            // characters.
            string first = Holding("Credit Alpin Savoie");
            string second = Holding("Credit Alpin Savoie");
            Assert.NotEqual(first, second);
            Assert.StartsWith(first.Substring(0, 6), second);
            Assert.Equal("parent entity not exist", Db.Refused(Admin().ProvSubsidiary(new SAdminController.ProvSubsidiaryQuery { entitycode = "NOSUCH", subsidiaryname = "Orphan", isocountrycode = "FR" })));
        }

        [Fact]
        public void J24_BankListsContractsAndSignatureRules()
        {
            string bank = EbicsBank("BKEBICS1", "EBICFRPP");
            string client = Code("proventerprise", new { enterprisename = "Client Ebics", isocountrycode = "FR" });

            // banklist answers each bank with its code, BIC and country.
            Assert.Contains(Http.Post(host, "v1/admin/banklist", new { protocol = "Ebics" }),
                b => (string)b["entitycode"] == bank && (string)b["bic"] == "EBICFRPP" && (string)b["isocountrycode"] == "FR");
            // contractbanklist answers the bank's RELEVES service with the URL seeded for it.
            Assert.Contains(Http.Post(host, "v1/admin/contractbanklist", new { protocol = "Ebics" }),
                u => (string)u["entitycode"] == bank && (string)u["servicecode"] == "RELEVES" && (string)u["url"] == "https://ebics.bkebics1.example/ebics");

            // The same signature and transmission flags go into all four contract requests.
            var flags = new { internalsignature = true, realsignature = false, autotransmission = false, maxamountmode = 0, maxamount = 0 };
            var ebics = new { entitycode = client, bankcode = bank, servicecode = "RELEVES", ebicsformat = "camt.053", ebicspartnerid = "P1", ebicsuserid = "U1", ebicstestmode = false,
                flags.internalsignature, flags.realsignature, flags.autotransmission, flags.maxamountmode, flags.maxamount };
            Http.Post(host, "v1/admin/createebicscontract", ebics);
            Http.Post(host, "v1/admin/createftpcontract", new { entitycode = client, bankcode = bank, servicecode = "VIREMENT", userid = "u", password = "p", account = "a",
                flags.internalsignature, flags.realsignature, flags.autotransmission, flags.maxamountmode, flags.maxamount });
            Http.Post(host, "v1/admin/createsftpcontract", new { entitycode = client, bankcode = bank, servicecode = "VIREMENT", userid = "u", password = "p",
                flags.internalsignature, flags.realsignature, flags.autotransmission, flags.maxamountmode, flags.maxamount });
            Http.Post(host, "v1/admin/createswiftcontract", new { entitycode = client, bankcode = bank, servicecode = "MT940", requestordn = "o=bank", requesttype = "pacs", fileinfo = "x",
                flags.internalsignature, flags.realsignature, flags.autotransmission, flags.maxamountmode, flags.maxamount });
            // One contract per protocol gives four rows. MariaDB answers COUNT(*) as a long, hence
            // 4L.
            Assert.Equal(4L, Db.Scalar("SELECT COUNT(*) FROM WMCONTRACT WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            // A second EBICS contract for the same bank, client and service is refused.
            Assert.Equal("already exist", (string)Http.Post(host, "v1/admin/createebicscontract", ebics, HttpStatusCode.BadRequest)["Message"]);

            var none = new string[0];
            // The rules mix the three list forms: a single *, two entries, and empty lists, plus
            // one rank-one right of 500 with detail.
            Http.Post(host, "v1/admin/signaturerules", new
            {
                entitycode = client, bankcode = bank, servicecode = "RELEVES", protocol = "Ebics", rankinternalsig = 1, rankrealsig = 2,
                internalvisurights = new[] { "*" }, realvisurights = new[] { "A1", "B2" }, realarchiverights = none,
                internalrank1rights = new[] { new { usercode = "U1", amount = 500, detail = true } }, internalrank2rights = none, realrank1rights = none, realrank2rights = none,
                notifyinternalsig = true, joinfileinternalsig = false, notifyrealsig = false, joinfilerealsig = false, internalparaph = false, realparaph = false, autotranmission = true, detailsession = false
            });
            // The lists as the server takes them: * gives type 3, a list type 1 with each entry and
            // ':', an empty one type 2; rank rights are user;amount;detail entries.
            Assert.Equal("3|", Db.Scalar("SELECT VISU_INTERNE FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("1|A1:B2:", Db.Scalar("SELECT VISU_REEL FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("2|", Db.Scalar("SELECT ARCHIVE_REEL FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("1|U1;500;1:|0|", Db.Scalar("SELECT RANG_INTERNE FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            // notifyinternalsig and autotranmission are the only true flags in this request;
            // OPTIONS is the string the server stores for the whole set.
            Assert.Equal("10000010", Db.Scalar("SELECT OPTIONS FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
        }

        [Fact]
        public void EbicsContractNeedsHostIdAndRulesNeedAContract()
        {
            // The bank has no EBICSUSERS_DEM row, so it has no host id.
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,VALIDITE_CONTRAT) VALUES ('BKNOHOST','Sans host',1,0)");
            string client = Holding("Client Sans Host");
            Assert.Equal("hostid not exist", Db.Refused(Admin().CreateEbicsContract(new SAdminController.CreatEbicsContractQuery { entitycode = client, bankcode = "BKNOHOST", servicecode = "RELEVES", ebicsformat = "x", ebicspartnerid = "P", ebicsuserid = "U" })));
            var rules = new SAdminController.SignatureRulesQuery
            {
                entitycode = client, bankcode = "BKNOHOST", servicecode = "RELEVES", protocol = Protocol.Ebics,
                internalvisurights = new List<string>(), realvisurights = new List<string>(), realarchiverights = new List<string>(),
                internalrank1rights = new List<SAdminController.rankright>(), internalrank2rights = new List<SAdminController.rankright>(),
                realrank1rights = new List<SAdminController.rankright>(), realrank2rights = new List<SAdminController.rankright>()
            };
            // No contract was created between this client and bank, so the rules are refused.
            Assert.Equal("contract not exist", Db.Refused(Admin().SignatureRules(rules)));
            // A list the query leaves out is taken as empty, so the server is still asked.
            rules.realrank2rights = null;
            Assert.Equal("contract not exist", Db.Refused(Admin().SignatureRules(rules)));
        }

        [Fact]
        public void J25_ProfilesUserSignerCertificateAndWelcomeMail()
        {
            string entity = Holding("Banque Profils");
            // Profile 901 is seeded for the entity, and profillist answers it with its id as a
            // string.
            Db.Exec("INSERT INTO PRF(IDPRF,PROFIL,VPNAME) VALUES (901,'Administrateur',@a)", entity);
            Assert.Contains(Http.Post(host, "v1/admin/profillist", new { entitycode = entity }), p => (string)p["id"] == "901" && (string)p["name"] == "Administrateur");

            string user = Code("createuser", new { entitycode = entity, lastname = "Martin", firstname = "Claire", email = "claire.martin@example.org", idprf = "901", lcid = 1036 }, "usercode");
            // The user code starts with the last name in capitals.
            Assert.StartsWith("MARTIN", user);
            Assert.Equal(901, System.Convert.ToInt32(Db.Scalar("SELECT IDPRF FROM PRU WHERE VUNAME=@a", user)));
            // Profile 999 was never seeded, so the user is refused.
            Assert.Equal("profil not exist", Db.Refused(Admin().CreateUser(new SAdminController.CreateUserQuery { entitycode = entity, lastname = "Autre", idprf = "999" })));

            string signer = Code("provsigner", new { entitycode = entity, email = "sig@example.org" }, "usercode");
            // The signer's code is written as a partner alias in S_PTR.
            Assert.Equal(signer, Db.Scalar("SELECT ALI_PTR FROM S_PTR WHERE ALI_PTR=@a", signer));

            // The administrator's identity holds the signer and may add its certificates (function SIGNER@CERT).
            Db.Exec("INSERT INTO IUT(ID_UTIL,VUNAME) VALUES ('admin',@a)", signer);
            Db.Exec("INSERT INTO PRU(VUNAME,IDPRF,ACTIF) VALUES (@a,902,1)", signer);
            Db.Exec("INSERT INTO PRF_FN(IDPRF,VXNAME,FNNAME) VALUES (902,'SIGNER','CERT')");
            var add = new { entitycode = entity, holdercode = signer, fncode = "SIGNER@CERT", certid = "CN=Signer;hash=AB12" };
            // The first add answers the signer's code and stores the certificate name.
            Assert.Equal(signer, Code("addcertsigner", add, "usercode"));
            Assert.Equal("CN=Signer;hash=AB12", Db.Scalar("SELECT CERTNAME FROM S_CERT WHERE ALI_PTR=@a", signer));
            // Adding the same certificate again answers an empty usercode.
            Assert.Equal("", Code("addcertsigner", add, "usercode"));

            Http.Post(host, "v1/admin/sendmailuser", new { usercode = user });
            // The notification server stand-in delivers the mail as an .eml file in the tenant's mail folder.
            string folder = Path.Combine(System.Environment.GetEnvironmentVariable("SERVERCOM_ROOT") ?? Path.Combine(Path.GetTempPath(), "servercom"), "default", "mail");
            // Among the mails addressed to Claire, the last one by file name is read.
            string eml = Directory.GetFiles(folder, "*.eml").Where(f => File.ReadAllText(f).StartsWith("To: claire.martin@example.org\r\n")).OrderBy(f => f).Last();
            // The headers end at the first blank line, and the body after it is Base64 of UTF-8
            // text.
            string body = Encoding.UTF8.GetString(System.Convert.FromBase64String(File.ReadAllText(eml).Split(new[] { "\r\n\r\n" }, 2, System.StringSplitOptions.None)[1]));
            Assert.Contains("Claire Martin", body);
            Assert.Contains(user, body);
        }

        [Fact]
        public void J26_UrlOfTheLegacyPage()
        {
            // Without frame, the URL for an agency page carries FRAMEMODE=NONE.
            Assert.Equal("http://127.0.0.1/p5/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=AFAGENCE&FRAMEMODE=NONE", (string)Http.Post(host, "v1/admin/geturlwkpage", new { type = "agency" })["url"]);
            // With redirectresult, the answer is a 302 whose Location is the page URL; redirects
            // are turned off so the test sees it.
            var redirect = Http.Send(host, "v1/admin/geturlwkpage", new { type = "contract", frame = true, mode = "redirectresult" }, redirect: false);
            Assert.Equal(HttpStatusCode.Redirect, redirect.StatusCode);
            Assert.Equal("http://127.0.0.1/p5/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=AFCONTRA", redirect.Headers.Location.ToString());
        }
    }
}
