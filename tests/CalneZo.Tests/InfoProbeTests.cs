/*
 * Calls the probe and info routes on the shared host, without any Authorization header.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CalneZo.Tests
{
    [Collection("host")]
    public class InfoProbeTests
    {
        readonly HttpClient client;
        public InfoProbeTests(HostFixture host) { client = host.Client; }

        [Fact]
        public void ProbeAnswersGetAndPostWithoutSignIn()
        {
            // Both the GET and the POST go out without credentials and must still get 200.
            Assert.Equal(HttpStatusCode.OK, client.GetAsync("probe").Result.StatusCode);
            Assert.Equal(HttpStatusCode.OK, client.PostAsync("probe", new ByteArrayContent(new byte[0])).Result.StatusCode);
        }

        [Fact]
        public void InfoGivesTheFileVersionAndPlatform()
        {
            var body = JObject.Parse(client.GetStringAsync("info").Result);
            // The expected version is the file version of the assembly that holds Program.
            string version = FileVersionInfo.GetVersionInfo(typeof(Program).Assembly.Location).FileVersion;
            Assert.Equal(version, (string)body["version"]);
            Assert.Equal("windows", (string)body["platform"]);
        }
    }
}
