using System;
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
        const string Holder = "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\"";
        readonly HostFixture host;

        static SupervisionTests()
        {
            Sql("DELETE FROM IUT WHERE VUNAME='ADMIN'; DELETE FROM UTILS WHERE VUNAME='ADMIN'; DELETE FROM PRU WHERE VUNAME='ADMIN'; DELETE FROM PRF_FN WHERE IDPRF=900;" +
                "INSERT INTO IUT(ID_UTIL,VUNAME) VALUES('admin','ADMIN');" +
                "INSERT INTO UTILS(VUNAME,VPNAME,LCID,EMAIL_UTIL) VALUES('ADMIN','$AA$',1033,'admin@bank'),('ADMIN','ENT1',1033,'admin@bank');" +
                "INSERT INTO PRU(VUNAME,IDPRF,ACTIF) VALUES('ADMIN',900,1);" +
                "INSERT INTO PRF_FN(IDPRF,VXNAME,FNNAME) VALUES(900,'SUPE','');");
        }

        public SupervisionTests(HostFixture host) { this.host = host; }

        internal static void Sql(string sql)
        {
            string port = Environment.GetEnvironmentVariable("DB_PORT") ?? "3307";
            using (var cnx = new MySqlConnection("Server=127.0.0.1;Port=" + port + ";Database=backend;User ID=backend;Password=backend;AllowUserVariables=true"))
            using (var cmd = new MySqlCommand(sql, cnx))
            {
                cnx.Open();
                cmd.ExecuteNonQuery();
            }
        }

        HttpResponseMessage Call(string route, string body, string user = "admin", string password = "admin")
        {
            using (var client = new HttpClient { BaseAddress = host.Client.BaseAddress })
            {
                if (user != null)
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes(user + ":" + password)));
                return client.PostAsync("v1/supea/" + route, new StringContent("{" + body + "}", Encoding.UTF8, "application/json")).Result;
            }
        }

        JToken Ok(string route, string body)
        {
            var r = Call(route, body);
            string text = r.Content.ReadAsStringAsync().Result;
            Assert.True(r.StatusCode == HttpStatusCode.OK, route + ": " + r.StatusCode + " " + text);
            return JToken.Parse(text);
        }

        static string Filter(string field, string op, params string[] values)
        {
            return ",\"filter\":[{\"field\":\"" + field + "\",\"op\":\"" + op + "\",\"values\":" + JsonConvert.SerializeObject(values) + "}]";
        }

        [Fact]
        public void J11_AuditEventsOfAFile()
        {
            Sql("DELETE FROM EVENT WHERE AUDITID BETWEEN 9001 AND 9003;" +
                "INSERT INTO EVENT(AUDITID,DATETIME_EVT,TYPE_EVT,NOMDOM,NOMMODULE,NOMUTILISATEUR,LIBELLE1,LIBELLE2) VALUES" +
                "(9001,NOW(),0,'DOM','P5CPDS','admin','File 4711 ','signed')," +
                "(9002,NOW(),2,'DOM','P5CPDS','bob','File :4711 ','refused')," +
                "(9003,NOW(),1,'DOM','P5CPDS','bob','File 4712 ',NULL);");

            var events = (JArray)Ok("geteventdata", Holder + ",\"id\":4711");
            Assert.Equal(new[] { "File 4711 signed", "File :4711 refused" }, new[] { (string)events[0]["detail"], (string)events[1]["detail"] });
            Assert.True((bool)Ok("geteventcount", Holder + ",\"id\":4711")["iseventexist"]);

            var errors = (JArray)Ok("getauditlog", Holder + Filter("type", "eq", "Error"));
            Assert.Contains(errors, e => (int)e["id"] == 9002);
            Assert.DoesNotContain(errors, e => (int)e["id"] == 9001);
            Assert.Empty((JArray)Ok("getauditlog", Holder + Filter("detail", "startswith", "No such file")));
        }

        [Fact]
        public void RequestsAreRefusedWithoutSignInRightsOrFields()
        {
            Assert.Equal(HttpStatusCode.Unauthorized, Call("geteventcount", Holder + ",\"id\":1", user: null).StatusCode);
            Assert.Equal(HttpStatusCode.Unauthorized, Call("geteventcount", Holder + ",\"id\":1", password: "wrong").StatusCode);
            // SimpleApi only: the supervision API asks for ExtendedApi.
            Assert.Equal(HttpStatusCode.Forbidden, Call("geteventcount", Holder + ",\"id\":1", "simple", "simple").StatusCode);
            // No rights on the entity.
            Assert.Equal(HttpStatusCode.Forbidden, Call("geteventdata", "\"entitycode\":\"OTHER\",\"holdercode\":\"ADMIN\",\"fncode\":\"SUPE@\",\"id\":1").StatusCode);
            // The function code is required.
            Assert.Equal(HttpStatusCode.BadRequest, Call("geteventcount", "\"entitycode\":\"$AA$\",\"holdercode\":\"ADMIN\",\"id\":1").StatusCode);
            // An unknown filter field.
            Assert.Equal(HttpStatusCode.BadRequest, Call("getauditlog", Holder + Filter("nosuchfield", "eq", "x")).StatusCode);
        }
    }
}
