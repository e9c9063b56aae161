/*
 * Tests the store, communication and provisioning controllers by calling their actions directly,
 * plus one check over HTTP, where the licence check answers 403. The static constructor seeds one
 * bank with its BIC, one client company and a 'RELEVE' contract and service, and every test reads
 * these rows. StoreFile writes a temporary file and registers it under that bank, service and
 * client. List, Peek, Get and Mark then find it through the octaveid, socid and service triple.
 * The tests share the "host" collection and one database, so each picks its own file ids and
 * holding codes to stay apart.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Web.Http.Results;
using Sage.Eb.SboApi;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>The SFB controllers, [LicenceMode(SfbOnly)], started behind the licence check
    /// (the licence stand-in refuses, so over HTTP they answer the refusal).</summary>
    [Collection("host")]
    public class SfbTests
    {
        /// <summary>
        /// Given by the "host" xUnit collection; only the HTTP test uses it.
        /// </summary>
        readonly HostFixture host;
        public SfbTests(HostFixture host) { this.host = host; }

        const string Socid = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}";
        const string Bank = "SFBBANK1";
        const string Client = "SFBCLI01";

        /// <summary>
        /// A static constructor runs once, before the class is first used, so these rows are
        /// inserted once for all its tests.
        /// </summary>
        static SfbTests()
        {
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,VALIDITE_CONTRAT) VALUES (@a,'Banque SFB',1,0)", Bank);
            Db.Exec("INSERT INTO SIGN_ENT(VPNAME,IDBIC) VALUES (@a,'SFBKFRPP')", Bank);
            Db.Exec("INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,VALIDITE_CONTRAT) VALUES (@a,'Societe cliente',4,0)", Client);
            // The second identifier is Socid stripped of its braces and hyphens, which links
            // requests carrying Socid to Client.
            Db.Exec("INSERT INTO SIGN_ENT(VPNAME,TYPE_AUTRE_IDENT,ID_ENTREPRISE_OTHE) VALUES (@a,11,'6F9619FF8B86D011B42D00C04FC964FF')", Client);
            Db.Exec("INSERT INTO WMCONTRACT(VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES (@a,'RELEVE',@b,268435456,0)", Bank, Client);
            Db.Exec("INSERT INTO SRVC(VXNAME,LIBELLE,TYPE_SERVICE,CAT_SERVICE) VALUES ('RELEVE','Releves de compte',0,2)");
            // Marks RELEVE as receive-only; J28 expects it reported as a statement service and not
            // as a payment one.
            Db.Exec("INSERT INTO INFSFIC(VXNAME,RECEPTONLY,EMITONLY) VALUES ('RELEVE',1,0)");
        }

        /// <summary>
        /// Each call gets a fresh controller.
        /// </summary>
        static SfbstoreController Store() { return Db.Behind(new SfbstoreController()); }

        /// <summary>
        /// Writes the content as text to the temp folder and records its full path in NOMFICDEP.
        /// List later reports only the file name, for example "sfbstore-7101.txt" for id 7101.
        /// NBRACCACK starts at 0, and J27 shows the file leaving the list once it is read with Get
        /// or marked.
        /// </summary>
        static int StoreFile(int id, string content)
        {
            string path = Path.Combine(Path.GetTempPath(), "sfbstore-" + id + ".txt");
            System.IO.File.WriteAllText(path, content);
            Db.Exec("INSERT INTO TRF_FIC(ID_FIC,NOMFICDEP,VPNAMEFIC,VXNAMEFIC,VCNAMEFIC,NBRACCACK) VALUES (@a,@b,@c,'RELEVE',@d,0)", id, path, Bank, Client);
            return id;
        }

        /// <summary>
        /// fileid travels as a string, so the int id is converted here.
        /// </summary>
        static SfbstoreController.GetStoreQuery FileQuery(int id) { return new SfbstoreController.GetStoreQuery { octaveid = Bank, socid = Socid, service = "RELEVE", fileid = id.ToString() }; }

        /// <summary>
        /// Lists the files waiting for the seeded bank, company and RELEVE service.
        /// </summary>
        static List<SfbstoreController.ListStoreResponse> List()
        {
            return Db.Ok<List<SfbstoreController.ListStoreResponse>>(Store().List(new SfbstoreController.ListStoreQuery { octaveid = Bank, socid = Socid, service = "RELEVE" }));
        }

        [Fact]
        public void OverHttpTheLicenceRefuses()
        {
            // Both the store route and the provisioning route are refused before any action runs.
            Assert.Equal(HttpStatusCode.Forbidden, Http.Send(host, "v1/store/list", new { octaveid = Bank, socid = Socid, service = "RELEVE" }).StatusCode);
            Assert.Equal(HttpStatusCode.Forbidden, Http.Send(host, "v1/prov/createhld", new { octaveid = "HLDHTTP", holdingname = "x" }).StatusCode);
            // No ENTITE row proves that the refused createhld wrote nothing.
            Assert.Null(Db.Scalar("SELECT NOM FROM ENTITE WHERE VPNAME='HLDHTTP'"));
        }

        [Fact]
        public void J27_ListPeekGetAndMarkTheStore()
        {
            int a = StoreFile(7101, "statement A"), b = StoreFile(7102, "statement B");
            Assert.Contains(List(), f => f.fileid == a.ToString() && f.filename == "sfbstore-7101.txt");

            // filedata is base64 of the stored bytes, decoded here as UTF-8 back to the written
            // text.
            Assert.Equal("statement A", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(
                Db.Ok<SfbstoreController.PeekStoreResponse>(Store().Peek(new SfbstoreController.PeekStoreQuery { octaveid = Bank, socid = Socid, service = "RELEVE", fileid = a.ToString() })).filedata)));
            // Peek leaves the file in the list.
            Assert.Contains(List(), f => f.fileid == a.ToString());

            Assert.Equal("statement A", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Db.Ok<SfbstoreController.GetStoreResponse>(Store().Get(FileQuery(a))).filedata)));
            Db.Ok<SfbstoreController.MarkStoreResponse>(Store().Mark(new SfbstoreController.MarkStoreQuery { octaveid = Bank, socid = Socid, service = "RELEVE", fileid = b.ToString() }));
            // Get removes a read file, and Mark removes b even though b was never downloaded.
            Assert.DoesNotContain(List(), f => f.fileid == a.ToString() || f.fileid == b.ToString());
        }

        [Fact]
        public void FileOfAnotherCompanyOrUnknownIsNotFound()
        {
            int a = StoreFile(7201, "x");
            var other = FileQuery(a);
            // The file exists, but a random company GUID maps to no client, so the answer is 404
            // rather than the file.
            other.socid = Guid.NewGuid().ToString();
            Assert.Equal(HttpStatusCode.NotFound, Assert.IsType<StatusCodeResult>(Store().Get(other)).StatusCode);
            // Id 7299 was never stored.
            Assert.Equal(HttpStatusCode.NotFound, Assert.IsType<StatusCodeResult>(Store().Peek(new SfbstoreController.PeekStoreQuery { octaveid = Bank, socid = Socid, service = "RELEVE", fileid = "7299" })).StatusCode);
            // The refused Get did not consume the file.
            Assert.Contains(List(), f => f.fileid == a.ToString());
        }

        [Fact]
        public void J28_BanksServicesAndServicesOfABankCategory()
        {
            var banks = Db.Ok<List<SfbstoreController.BankDefinitionListResponse>>(Store().BankDefinitionList(new SfbstoreController.BankDefinitionListQuery { socid = Socid }));
            // The bank's BIC comes from SIGN_ENT and its name from ENTITE.
            Assert.Contains(banks, x => x.bic == "SFBKFRPP" && x.name == "Banque SFB");
            var services = Db.Ok<List<SfbstoreController.ServiceDefinitionListResponse>>(Store().ServiceDefinitionList());
            Assert.Contains(services, s => s.service == "RELEVE" && s.statement && !s.payment);
            var categ = Db.Ok<List<SfbstoreController.BankCategServiceListResponse>>(Store().BankCategServiceDefinitionList(new SfbstoreController.BankCategServiceListQuery
            { octaveid = Bank, socid = Socid, bic = "SFBKFRPP", category = vfsCategoryType.BankStatement }));
            Assert.Contains(categ, s => s.service == "RELEVE");
            // RELEVE falls under BankStatement only, so the DomesticTransfer category is empty.
            Assert.Empty(Db.Ok<List<SfbstoreController.BankCategServiceListResponse>>(Store().BankCategServiceDefinitionList(new SfbstoreController.BankCategServiceListQuery
            { octaveid = Bank, socid = Socid, bic = "SFBKFRPP", category = vfsCategoryType.DomesticTransfer })));
        }

        [Fact]
        public void J03_J07_SendAFileToTheBankOfTheBicThenFollowItsJob()
        {
            var comm = Db.Behind(new SfbcommController());
            // Sends a base64 file to the bank reached by the BIC and expects 201 with a job id in
            // the content.
            var sent = Assert.IsType<NegotiatedContentResult<SfbcommController.SendCommResponse>>(comm.Sendex(new SfbcommController.SendCommQuery
            {
                octaveid = Bank, socid = Socid, service = "VIRSEPA", bic = "SFBKFRPP", protocol = SfbcommController.SendCommQuery.SFBProtocol.Ebics,
                reference = "REF1", filename = "sepa.xml", filedata = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("<Document/>"))
            }));
            Assert.Equal(HttpStatusCode.Created, sent.StatusCode);
            // The stored transfer carries the client that the socid resolves to.
            Assert.Equal(Client, Db.Scalar("SELECT VCNAMEFIC FROM TRF_FIC WHERE VPNAMEFIC=@a AND VXNAMEFIC='VIRSEPA' AND NOMFICORG='sepa.xml'", Bank));
            var status = Db.Ok<SfbcommController.JobStatusResponse>(comm.getjobstatus(new SfbcommController.JobID { id = sent.Content.id }));
            Assert.Equal(SfbcommController.Jobstatus.Terminated, status.state);
            Assert.Equal(100, status.percent);
            // A transfer job is not in the signature workflow: its list is the job itself.
            var list = Db.Ok<SfbcommController.JobStatusListResponse>(comm.getjobstatuslist(new SfbcommController.JobID { id = sent.Content.id })).jobstatus;
            Assert.Equal(SfbcommController.Jobstatus.Terminated, Assert.Single(list).state);
            // The single list entry is the job itself, with the same state and time.
            Assert.Equal(status.timestate, list[0].timestate);
            // a job of the signature workflow of an entity the user is not of is not shown
            Db.Exec("INSERT INTO S_TFI(REF_TFI,VC_TFI) VALUES (990001,'SFBOTHER')");
            Db.Exec("INSERT INTO SRVCOM_JOB(REQUESTID,KIND,STATE,PERCENT,PTCRC,REF_TFI,DATETIME) VALUES ('PDS990001','PDS','AddforInternalSignature',0,0,990001,NOW())");
            Assert.Equal(HttpStatusCode.Forbidden, Assert.IsType<StatusCodeResult>(comm.getjobstatus(new SfbcommController.JobID { id = "PDS990001" })).StatusCode);
            Assert.Equal(HttpStatusCode.Forbidden, Assert.IsType<StatusCodeResult>(comm.getjobstatuslist(new SfbcommController.JobID { id = "PDS990001" })).StatusCode);
            // An all-zero company GUID is refused with a message that quotes the GUID back.
            Assert.Equal("unknown socid " + Guid.Empty, Db.Refused(comm.Sendex(new SfbcommController.SendCommQuery
            { octaveid = Bank, socid = Guid.Empty.ToString(), service = "VIRSEPA", bic = "SFBKFRPP", filename = "x", filedata = "eA==" })));
        }

        [Fact]
        public void J05_RetryASentJobSendsItsFileAgainUnderANewReference()
        {
            var comm = Db.Behind(new SfbcommController());
            string id = Assert.IsType<NegotiatedContentResult<SfbcommController.SendCommResponse>>(comm.Sendex(new SfbcommController.SendCommQuery
            {
                octaveid = Bank, socid = Socid, service = "VIRSEPA", bic = "SFBKFRPP", protocol = SfbcommController.SendCommQuery.SFBProtocol.Ebics,
                reference = "REF1", filename = "retry.xml", filedata = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("<Document>retry</Document>"))
            })).Content.id;
            // Retrying under REF2 returns 200 with no body.
            Assert.IsType<OkResult>(comm.retryjob(new SfbcommController.RetryJob { id = id, reference = "REF2" }));
            // a new transfer of the same file re-runs the job, under the new reference, and delivers the file again
            string again = (string)Db.Scalar("SELECT J.REQUESTID FROM SRVCOM_JOB J, HST_TRF H WHERE J.HSTID=H.HSTID AND H.NUMREQINT=@a AND H.NUMREQEX='REF2'", id);
            // The file is delivered again as <new job id>_<original file name> under the out
            // folder for the bank and service.
            Assert.Equal("<Document>retry</Document>", System.IO.File.ReadAllText(Path.Combine(TransferRulesTests.Root, "default", "out", Bank, "VIRSEPA", again + "_retry.xml")));
        }

        [Fact]
        public void RetryOfAnUnknownJobOrOfAnOrderNotSentIsRefused()
        {
            var comm = Db.Behind(new SfbcommController());
            // An unknown job is refused with a message naming it.
            Assert.Equal("Unknown job REQ999999999", Db.Refused(comm.retryjob(new SfbcommController.RetryJob { id = "REQ999999999" })));
            // a job of the signature workflow has a reference but no file sent under it
            Db.Exec("INSERT INTO SRVCOM_JOB (REQUESTID,KIND,STATE,PERCENT,PTCRC,REF_TFI,DATETIME) VALUES ('PDS000097001','PDS','AddforRealSignature',0,0,97001,NOW())");
            // The job exists but belongs to the signature workflow, so the retry answers 403
            // rather than a refusal message.
            Assert.Equal(HttpStatusCode.Forbidden, Assert.IsType<StatusCodeResult>(comm.retryjob(new SfbcommController.RetryJob { id = "PDS000097001" })).StatusCode);
        }

        [Fact]
        public void J29_CreateAHoldingOnceThenItExists()
        {
            var prov = Db.Behind(new SfbprovController());
            // Before creation the holding is 404; after it is created, lookups answer 200 and a
            // second create answers 409.
            Assert.Equal(HttpStatusCode.NotFound, Assert.IsType<StatusCodeResult>(prov.Existhld(new SfbprovController.ExistHoldingQuery { octaveid = "HLDSFB1" })).StatusCode);
            Assert.Equal(HttpStatusCode.Created, Assert.IsType<StatusCodeResult>(prov.Createhld(new SfbprovController.CreateHoldingQuery { octaveid = "HLDSFB1", holdingname = "Holding SFB" })).StatusCode);
            Assert.Equal("Holding SFB", Db.Scalar("SELECT NOM FROM ENTITE WHERE VPNAME='HLDSFB1'"));
            Assert.Equal(HttpStatusCode.OK, Assert.IsType<StatusCodeResult>(prov.Existhld(new SfbprovController.ExistHoldingQuery { octaveid = "HLDSFB1" })).StatusCode);
            Assert.Equal(HttpStatusCode.Conflict, Assert.IsType<StatusCodeResult>(prov.Createhld(new SfbprovController.CreateHoldingQuery { octaveid = "HLDSFB1", holdingname = "Holding SFB" })).StatusCode);
        }
    }
}
