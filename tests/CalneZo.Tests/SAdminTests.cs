using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Results;
using MySqlConnector;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>The project's MariaDB (scripts/db.sh, db/db.env) as the tests reach it, and the
    /// action arguments the request pipeline sets before an action runs.</summary>
    static class Db
    {
        public static readonly string Port = System.Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
        public static readonly string Dsn = "Provider=SQLOLEDB;Data Source=127.0.0.1," + Port + ";Initial Catalog=backend;User ID=backend;Password=backend";

        public static object Scalar(string sql, params object[] values)
        {
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + Port + ";Database=backend;User ID=backend;Password=backend"))
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                cnx.Open();
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + (char)('a' + i), values[i]);
                return cmd.ExecuteScalar();
            }
        }

        public static void Exec(string sql, params object[] values) { Scalar(sql, values); }

        /// <summary>The default tenant's Dsn setting and the InstallPath of the tools (the service's
        /// folder), as the settings would give them.</summary>
        public static void UseAsDsn()
        {
            var cache = (System.Collections.Concurrent.ConcurrentDictionary<string, string>)typeof(MyConfig)
                .GetField("_cache", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
            cache[":Dsn"] = Dsn;
            cache[":InstallPath"] = System.IO.Path.GetDirectoryName(typeof(MyConfig).Assembly.Location);
        }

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
            Assert.True(r is OkNegotiatedContentResult<T>, (r as BadRequestErrorMessageResult)?.Message ?? r.GetType().Name);
            return ((OkNegotiatedContentResult<T>)r).Content;
        }

        public static string Refused(IHttpActionResult r) { return Assert.IsType<BadRequestErrorMessageResult>(r).Message; }
    }

    /// <summary>J23-J26: provisioning through v1/admin on the provisioning server stand-in, started
    /// behind the pipeline (tenant and connection set as it sets them).</summary>
    public class SAdminTests
    {
        static SAdminController Admin() { return Db.Behind(new SAdminController()); }

        static string Holding(string name)
        {
            return Db.Ok<SAdminController.ProvResponse>(Admin().ProvHolding(new SAdminController.ProvHoldingQuery { holdingname = name, town = "Lyon", isocountrycode = "FR" })).entitycode;
        }

        /// <summary>An EBICS bank with its host id and a service offered to SaaS clients.</summary>
        static string EbicsBank(string code, string bic)
        {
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
            string holding = Holding("Banque du Rhone");
            Assert.StartsWith("BANQUE", holding);
            Assert.Equal(2, System.Convert.ToInt32(Db.Scalar("SELECT TYPE_PARTENAIRE FROM ENTITE WHERE VPNAME=@a", holding)));

            string agency = Db.Ok<SAdminController.CreateAgencyResponse>(Admin().CreatAgency(new SAdminController.CreateAgencyQuery
            { bankcode = holding, agencyname = "Lyon Part-Dieu", biccode = "BDRHFRPP", otheridtype = OtherID.SIREN, otherid = "552100554", isocountrycode = "FR" })).agencycode;
            Assert.Equal("SIREN", Db.Scalar("SELECT TYPE_AUTRE_IDENT FROM AGENCE WHERE CODEAGENCE=@a AND VPNAME=@b", agency, holding));

            string enterprise = Db.Ok<SAdminController.ProvResponse>(Admin().ProvEnterprise(new SAdminController.ProvEnterpriseQuery { enterprisename = "Acme Industrie", isocountrycode = "FR" })).entitycode;
            string subsidiary = Db.Ok<SAdminController.ProvResponse>(Admin().ProvSubsidiary(new SAdminController.ProvSubsidiaryQuery { entitycode = enterprise, subsidiaryname = "Acme Sud", isocountrycode = "FR" })).entitycode;
            Assert.Equal(enterprise, Db.Scalar("SELECT ATTACH_ENTITY FROM ENTITE WHERE VPNAME=@a", subsidiary));

            Db.Ok<SAdminController.CreateAccountResponse>(Admin().CreateAccount(new SAdminController.CreateAccountQuery
            { entitycode = subsidiary, agencycode = agency, accountname = "Courant", accountnumber = "00012345678", currencycode = "EUR", isocountrycode = "FR" }));
            Assert.Equal(subsidiary, Db.Scalar("SELECT VPNAME FROM CPTE WHERE CODEAGENCE=@a AND COMPTE='00012345678'", agency));

            // The same account number in the same agency is not created a second time.
            Assert.Equal("account number not created", Db.Refused(Admin().CreateAccount(new SAdminController.CreateAccountQuery
            { entitycode = subsidiary, agencycode = agency, accountname = "Courant", accountnumber = "00012345678", currencycode = "EUR", isocountrycode = "FR" })));
        }

        [Fact]
        public void SameNameGivesAnotherCodeAndUnknownParentIsRefused()
        {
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
            string client = Db.Ok<SAdminController.ProvResponse>(Admin().ProvEnterprise(new SAdminController.ProvEnterpriseQuery { enterprisename = "Client Ebics", isocountrycode = "FR" })).entitycode;

            var banks = Db.Ok<List<SAdminController.BankListResponse>>(Admin().BankList(new SAdminController.BankListQuery { protocol = Protocol.Ebics }));
            Assert.Contains(banks, b => b.entitycode == bank && b.bic == "EBICFRPP" && b.isocountrycode == "FR");
            var urls = Db.Ok<List<SAdminController.ContractBankListResponse>>(Admin().ContractBankList(new SAdminController.ContractBankListQuery { protocol = Protocol.Ebics }));
            Assert.Contains(urls, u => u.entitycode == bank && u.servicecode == "RELEVES" && u.url == "https://ebics.bkebics1.example/ebics");

            var ebics = new SAdminController.CreatEbicsContractQuery { entitycode = client, bankcode = bank, servicecode = "RELEVES", ebicsformat = "camt.053", ebicspartnerid = "P1", ebicsuserid = "U1" };
            Db.Ok<SAdminController.CreatEbicsContractResponse>(Admin().CreateEbicsContract(ebics));
            Db.Ok<SAdminController.CreatFtpContractResponse>(Admin().CreateFtpContract(new SAdminController.CreatFtpContractQuery { entitycode = client, bankcode = bank, servicecode = "VIREMENT", userid = "u", password = "p", account = "a" }));
            Db.Ok<SAdminController.CreatSftpContractResponse>(Admin().CreateSftpContract(new SAdminController.CreatSftpContractQuery { entitycode = client, bankcode = bank, servicecode = "VIREMENT", userid = "u", password = "p" }));
            Db.Ok<SAdminController.CreatSwiftContractResponse>(Admin().CreateSwiftContract(new SAdminController.CreatSwiftContractQuery { entitycode = client, bankcode = bank, servicecode = "MT940", requestordn = "o=bank", requesttype = "pacs", fileinfo = "x" }));
            Assert.Equal(4L, Db.Scalar("SELECT COUNT(*) FROM WMCONTRACT WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("already exist", Db.Refused(Admin().CreateEbicsContract(ebics)));

            var rules = new SAdminController.SignatureRulesQuery
            {
                entitycode = client, bankcode = bank, servicecode = "RELEVES", protocol = Protocol.Ebics, rankinternalsig = 1, rankrealsig = 2,
                internalvisurights = new List<string> { "*" }, realvisurights = new List<string> { "A1", "B2" }, realarchiverights = new List<string>(),
                internalrank1rights = new List<SAdminController.rankright> { new SAdminController.rankright { usercode = "U1", amount = 500, detail = true } },
                internalrank2rights = new List<SAdminController.rankright>(), realrank1rights = new List<SAdminController.rankright>(), realrank2rights = new List<SAdminController.rankright>()
            };
            Db.Ok<SAdminController.SignatureRulesResponse>(Admin().SignatureRules(rules));
            Assert.Equal("3|", Db.Scalar("SELECT VISU_INTERNE FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("1|A1:B2:", Db.Scalar("SELECT VISU_REEL FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("2|", Db.Scalar("SELECT ARCHIVE_REEL FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
            Assert.Equal("1|U1;500;1:|0|", Db.Scalar("SELECT RANG_INTERNE FROM CONTRACTRULES WHERE VPNAME=@a AND VCNAME=@b", bank, client));
        }

        [Fact]
        public void EbicsContractNeedsHostIdAndRulesNeedAContract()
        {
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
            Assert.Equal("contract not exist", Db.Refused(Admin().SignatureRules(rules)));
            // Lists the query leaves out are refused before the server is asked.
            rules.realrank2rights = null;
            Assert.IsType<BadRequestErrorMessageResult>(Admin().SignatureRules(rules));
        }

        [Fact]
        public void J25_ProfilesUserSignerCertificateAndWelcomeMail()
        {
            string entity = Holding("Banque Profils");
            Db.Exec("INSERT INTO PRF(IDPRF,PROFIL,VPNAME) VALUES (901,'Administrateur',@a)", entity);
            var profils = Db.Ok<List<SAdminController.ProfilListResponse>>(Admin().ProfilList(new SAdminController.ProfilListQuery { entitycode = entity }));
            Assert.Contains(profils, p => p.id == "901" && p.name == "Administrateur");

            string user = Db.Ok<SAdminController.CreateUserResponse>(Admin().CreateUser(new SAdminController.CreateUserQuery
            { entitycode = entity, lastname = "Martin", firstname = "Claire", email = "claire.martin@example.org", idprf = "901", lcid = 1036 })).usercode;
            Assert.StartsWith("MARTIN", user);
            Assert.Equal(901, System.Convert.ToInt32(Db.Scalar("SELECT IDPRF FROM PRU WHERE VUNAME=@a", user)));
            Assert.Equal("profil not exist", Db.Refused(Admin().CreateUser(new SAdminController.CreateUserQuery { entitycode = entity, lastname = "Autre", idprf = "999" })));

            string signer = Db.Ok<SAdminController.ProvSignerResponse>(Admin().ProvSigner(new SAdminController.ProvSignerQuery { entitycode = entity, email = "sig@example.org" })).usercode;
            Assert.Equal(signer, Db.Scalar("SELECT ALI_PTR FROM S_PTR WHERE ALI_PTR=@a", signer));

            // The signer signs in with his mail and may add certificates (function SIGNER@CERT).
            Db.Exec("INSERT INTO PRU(VUNAME,IDPRF,ACTIF) VALUES (@a,902,1)", signer);
            Db.Exec("INSERT INTO PRF_FN(IDPRF,VXNAME,FNNAME) VALUES (902,'SIGNER','CERT')");
            var add = new Requests.Common.AddCertSigner.AddCertSignerQuery { entitycode = entity, holdercode = signer, fncode = "SIGNER@CERT", certid = "CN=Signer;hash=AB12" };
            Assert.Equal(signer, Db.Ok<Requests.Common.AddCertSigner.Response>(Db.Behind(new SAdminController(), "sig@example.org").AddCertSigner(add)).usercode);
            Assert.Equal("", Db.Ok<Requests.Common.AddCertSigner.Response>(Db.Behind(new SAdminController(), "sig@example.org").AddCertSigner(add)).usercode);

            Db.Ok<SAdminController.SendMailUserResponse>(Admin().SendMailUser(new SAdminController.SendMailUserQuery { usercode = user }));
            // The notification server stand-in delivers the mail as an .eml file in the tenant's mail folder.
            string folder = Path.Combine(System.Environment.GetEnvironmentVariable("SERVERCOM_ROOT") ?? Path.Combine(Path.GetTempPath(), "servercom"), "default", "mail");
            string eml = Directory.GetFiles(folder, "*.eml").Where(f => File.ReadAllText(f).StartsWith("To: claire.martin@example.org\r\n")).OrderBy(f => f).Last();
            string body = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(File.ReadAllText(eml).Split(new[] { "\r\n\r\n" }, 2, System.StringSplitOptions.None)[1]));
            Assert.Contains("Claire Martin", body);
            Assert.Contains(user, body);
        }

        [Fact]
        public void J26_UrlOfTheLegacyPage()
        {
            var res = Db.Ok<SAdminController.UrlWkPageAdmfonaaResponse>(Admin().geturlwkpage(new SAdminController.UrlWkPageAdmFonPdsaaQuery { type = SAdminController.wkpageadmfontype.agency }));
            Assert.Equal("http://127.0.0.1/p5/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=AFAGENCE&FRAMEMODE=NONE", res.url);
            var redirect = Assert.IsType<RedirectResult>(Admin().geturlwkpage(new SAdminController.UrlWkPageAdmFonPdsaaQuery { type = SAdminController.wkpageadmfontype.contract, frame = true, mode = urlcallbackmode.redirectresult }));
            Assert.EndsWith("REDIRECT_SERVICE=AFCONTRA", redirect.Location.ToString());
        }
    }
}
