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
        const string Holder = "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
        static readonly string Out = Path.Combine(Root, "default", "out");
        readonly HostFixture host;

        public ComHostJobTests(HostFixture host)
        {
            this.host = host;
            SupervisionTests.Sql("SELECT 1");
        }

        HttpResponseMessage Call(string route, string body)
        {
            using (var client = new HttpClient { BaseAddress = host.Client.BaseAddress })
            {
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes("admin:admin")));
                return client.PostAsync(route, new StringContent("{" + body + "}", Encoding.UTF8, "application/json")).Result;
            }
        }

        JToken Post(string route, string body)
        {
            var r = Call(route, body);
            string text = r.Content.ReadAsStringAsync().Result;
            Assert.True(r.StatusCode == HttpStatusCode.OK, route + ": " + r.StatusCode + " " + text);
            return text.Length == 0 ? null : JToken.Parse(text);
        }

        string Refused(string route, string body)
        {
            var r = Call(route, body);
            Assert.Equal(HttpStatusCode.BadRequest, r.StatusCode);
            return (string)JObject.Parse(r.Content.ReadAsStringAsync().Result).GetValue("message", StringComparison.OrdinalIgnoreCase);
        }

        static string Data(string text) => Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
        static string Pdf(JToken r) => Encoding.ASCII.GetString(Convert.FromBase64String((string)r["filedata"]));

        [Fact]
        public void J03_J07_FilesSentOverHttpAreDeliveredAndTheirJobsFollowed()
        {
            string entity = Unique("HS");
            var a = Post("v1/commsa/sendfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"a.xml\",\"filedata\":\"{Data("a")}\"");
            var b = Post("v1/supea/sendfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"b.xml\",\"filedata\":\"{Data("b")}\"");
            Assert.Equal(new[] { "a", "b" }, Directory.GetFiles(Path.Combine(Out, entity, "PAY")).Select(File.ReadAllText).OrderBy(s => s));

            foreach (var job in new[] { a, b })
                Assert.Equal("Terminated", (string)Post("v1/commsa/getstatus", $"\"id\":\"{job["id"]}\"")["state"]);
            Assert.Contains("b.xml", Pdf(Post("v1/commsa/getremittanceslip", $"\"job\":{{\"id\":\"{b["id"]}\"}}")));
            Assert.Equal("Unknown job X1", Refused("v1/commsa/getstatus", "\"id\":\"X1\""));
        }

        [Fact]
        public void J22_FilesPutIntoTheSignatureWorkflowAreFollowed()
        {
            string entity = Unique("HW"), bic = "W" + entity.Substring(2) + "FRPPX";
            Scalar("INSERT INTO SIGN_ENT (VPNAME, IDBIC) VALUES (?, ?)", entity, bic);
            var a = Post("v1/pdssa/addfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"useinternalworkflow\":true,\"filename\":\"a.xml\",\"filedata\":\"{Data("pay a")}\"");
            var b = Post("v1/pdssa/addfilebybic", $"\"biccode\":\"{bic}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"b.xml\",\"filedata\":\"{Data("pay b")}\"");

            Assert.Equal("AddforInternalSignature", (string)Post("v1/pdssa/getstatus", $"\"id\":\"{a["id"]}\"")["state"]);
            var list = Post("v1/pdssa/getstatuslist", $"\"id\":\"{b["id"]}\"")["jobstatus"].Single();
            Assert.Equal(("AddforRealSignature", "admin"), ((string)list["state"], (string)list["holdername"]));
            Assert.Contains("b.xml", Pdf(Post("v1/pdssa/getticket", $"\"job\":{{\"id\":\"{b["id"]}\"}},\"detailed\":true")));
            Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM S_TFI WHERE VPS_TFI=?", entity)));
            Assert.StartsWith("Duplicate file", Refused("v1/pdssa/addfile", $"\"entitycode\":\"{entity}\",\"servicecode\":\"PAY\",\"clientcode\":\"CLI\",\"protocol\":\"Ftp\",\"filename\":\"a.xml\",\"filedata\":\"{Data("pay a")}\""));
        }

        [Fact]
        public void J18_KeysMadeFromATemplateReachTheKeyVault()
        {
            string cn = Unique("Key");
            var made = Enumerable.Range(1, 2).Select(i => (string)Post("v1/commaa/ebicsgeneratekey",
                $"\"cn\":\"{cn}{i}\",\"o\":\"Bank\",\"countrycode\":\"FR\",\"validityperiod\":1,\"keymodel\":\"ebics-3-aut\"")["certid"]).ToArray();
            var listed = Post("v1/commaa/ebicsgetx509list", "\"keymodel\":\"ebics-3-aut\"")["certid"].Select(c => (string)c).ToList();
            Assert.Subset(listed.ToHashSet(), made.ToHashSet());

            Scalar("DELETE FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + made[0] + "%");
            string id = (string)Post("v1/supea/updatekeyvaultasync", Holder)["id"];
            var result = Post("v1/supea/getkeyvaultupdateasyncresult", Holder + $",\"id\":\"{id}\"");
            Assert.True((bool)result["done"]);
            Assert.Contains(made[0], (string)result["output"]);
            Assert.NotNull(Scalar("SELECT LINK FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + made[0] + ";hash=%"));
            Assert.Equal("id", Refused("v1/supea/getkeyvaultupdateasyncresult", Holder + $",\"id\":\"{id}\""));
        }
    }
}
