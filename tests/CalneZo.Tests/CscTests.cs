/*
 * Integration tests for the cloud signature endpoints under csc/v1, run against a shared host and
 * a real test certificate. The CscCertificate fixture creates one self-signed certificate in the
 * user's My store for the whole class and removes it at the end. Each test's constructor writes a
 * signer, two credential rows and a scrambled PIN to the test database, and Dispose deletes them
 * again. The tests then walk the flow from info to login, credential list and info, authorize,
 * extendTransaction and signHash, and check the error descriptions for bad PINs, credentials and
 * SADs.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;

namespace CalneZo.Tests
{
    /// <summary>
    /// A test signing certificate with its key in the CurrentUser\My store (Mono keeps it under
    /// ~/.config/.mono), made with openssl and imported with Mono's certmgr, removed afterwards.
    /// </summary>
    public class CscCertificate : IDisposable
    {
        public readonly X509Certificate2 Certificate;
        /// <summary>
        /// A random eight-hex-character suffix keeps each run's subject distinct, so a store entry
        /// left by an earlier run cannot be mistaken for this one.
        /// </summary>
        public readonly string Subject = "CSC Test " + Guid.NewGuid().ToString("N").Substring(0, 8);

        public CscCertificate()
        {
            string dir = Path.Combine(Path.GetTempPath(), "csc-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            string p12 = Path.Combine(dir, "signer.p12");
            // Creates a self-signed RSA 2048 certificate valid for 30 days with an unencrypted key
            // (-nodes), so the next step needs no key passphrase.
            Run("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 30 -subj \"/CN={Subject}\" -keyout {dir}/k.pem -out {dir}/c.pem");
            // Packs certificate and key into a PKCS#12 file with password "test", the same
            // password passed to certmgr and to the X509Certificate2 constructor below.
            Run("openssl", $"pkcs12 -export -legacy -in {dir}/c.pem -inkey {dir}/k.pem -out {p12} -passout pass:test");
            Run("certmgr", $"-add -c -p test My {p12}");
            // The certificate must be loaded from the .p12 before the temporary directory is
            // deleted on the next line.
            Certificate = new X509Certificate2(p12, "test");
            Directory.Delete(dir, true);
        }

        static void Run(string exe, string args)
        {
            // Both output streams are redirected and then read to the end before waiting, so the
            // child process is not left with unread output; a non-zero exit code throws with the
            // full command line.
            var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            p.StandardOutput.ReadToEnd();
            p.StandardError.ReadToEnd();
            p.WaitForExit();
            if (p.ExitCode != 0)
                throw new Exception(exe + " " + args + " failed");
        }

        public void Dispose()
        {
            // Removes the certificate imported by the constructor from the same CurrentUser My
            // store.
            var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Remove(Certificate);
            store.Close();
        }
    }

    /// <summary>
    /// The "host" collection supplies the shared HostFixture. xUnit builds a new instance of this
    /// class for each test, so the constructor and Dispose run around every test, while
    /// CscCertificate is created once for the class.
    /// </summary>
    [Collection("host")]
    public class CscTests : IClassFixture<CscCertificate>, IDisposable
    {
        const string Holder = "CSCSGN1", Logon = "csc.signer", Pin = "4321";
        readonly HttpClient client;
        readonly CscCertificate cert;
        readonly string[] credentials;

        public CscTests(HostFixture host, CscCertificate cert)
        {
            client = host.Client;
            this.cert = cert;
            TestDb.Holder(Logon, Holder, "CSCENT1", null);
            TestDb.Exec("DELETE FROM S_CERT WHERE ALI_PTR=?", Holder);
            // The first credential's CERTNAME is the subject plus ";hash=" plus the thumbprint of
            // the imported certificate. The second name matches no certificate in the store, and
            // the tests expect that one to report "Credential disabled".
            string name = cert.Subject + ";hash=" + cert.Certificate.Thumbprint;
            TestDb.Exec("INSERT INTO S_CERT (ALI_PTR,CERTNAME,CSC_API,CSC_PROVIDER) VALUES (?,?,1,'CSC:GARTAVAN Cloud Signature Services')", Holder, name);
            TestDb.Exec("INSERT INTO S_CERT (ALI_PTR,CERTNAME,CSC_API,CSC_PROVIDER) VALUES (?,?,1,'CSC:GARTAVAN Cloud Signature Services')", Holder, "CSC Absent Signer");
            // The IDCERT values are read back in insertion order and trimmed, so credentials[0] is
            // the signing credential and credentials[1] the absent one; the credentials/list
            // assertion relies on this order.
            credentials = new[] { name, "CSC Absent Signer" }
                .Select(n => Convert.ToString(TestDb.Scalar("SELECT IDCERT FROM S_CERT WHERE ALI_PTR=? AND CERTNAME=?", Holder, n)).Trim()).ToArray();
            // The PIN is stored scrambled (default scrambling, ANSI text), as the holder's password.
            var scrambling = typeof(Program).Assembly.GetType("CalneZo.StringExtensions");
            // StringExtensions.Encrypt and its Scrambling enum are reached by reflection, with
            // DefaultScrambling as the mode.
            string scrambled = (string)scrambling.GetMethod("Encrypt").Invoke(null, new object[] { Pin, Enum.Parse(scrambling.GetNestedType("Scrambling"), "DefaultScrambling") });
            // The scrambled text is turned into bytes with Encoding.Default and then
            // Base64-encoded before it is stored as the password.
            string stored = Convert.ToBase64String(Encoding.Default.GetBytes(scrambled));
            TestDb.Exec("DELETE FROM S_PTR_PWD WHERE ALI_PTR=?", Holder);
            TestDb.Exec("INSERT INTO S_PTR_PWD (ALI_PTR,PWD_PTR_PWD,REC_PTR_PWD,FAC_PTR_PWD) VALUES (?,?,0,0)", Holder, stored);
        }

        public void Dispose()
        {
            TestDb.Exec("DELETE FROM S_CERT WHERE ALI_PTR=?", Holder);
            TestDb.Exec("DELETE FROM S_PTR_PWD WHERE ALI_PTR=?", Holder);
            // Also clears IUT rows for the holder, which the TestDb.Holder call in the constructor
            // or the requests may have created.
            TestDb.Exec("DELETE FROM IUT WHERE VUNAME=?", Holder);
        }

        /// <summary>
        /// Prefixes the route with csc/v1/ and sends the request as Logon with the password
        /// "signer-pwd".
        /// </summary>
        HttpResponseMessage Post(string route, object body) => TestDb.Post(client, "csc/v1/" + route, body, Logon, "signer-pwd");

        static JObject Ok(HttpResponseMessage r)
        {
            string body = r.Content.ReadAsStringAsync().Result;
            // The response body is included in the assertion message, so a failure shows the
            // server's reason.
            Assert.True(r.StatusCode == HttpStatusCode.OK, r.StatusCode + " " + body);
            return JObject.Parse(body);
        }

        static string Error(HttpResponseMessage r)
        {
            string body = r.Content.ReadAsStringAsync().Result;
            // Error responses must be 400 with error "invalid_request"; only error_description
            // differs between cases, so that is what is returned.
            Assert.True(r.StatusCode == HttpStatusCode.BadRequest, r.StatusCode + " " + body);
            var o = JObject.Parse(body);
            Assert.Equal("invalid_request", (string)o["error"]);
            return (string)o["error_description"];
        }

        /// <summary>
        /// numSignatures is set to the hash count, which the server checks against the hash array,
        /// as the numSignatures = 2 case in the next test shows.
        /// </summary>
        string Authorize(params string[] hashes) =>
            (string)Ok(Post("credentials/authorize", new { credentialID = credentials[0], numSignatures = hashes.Length, hash = hashes, PIN = Pin }))["SAD"];

        /// <summary>
        /// Base64 of a 32-byte SHA-256 digest of the UTF-8 text; every result is 44 characters
        /// long, since 32 bytes make 11 three-byte groups of 4 characters each.
        /// </summary>
        static string Hash(string text)
        {
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(text)));
        }

        [Fact]
        public void RemoteSignatureRunsFromInfoToSignedHashes()
        {
            // info is posted straight through the client, without Post's login, and must still
            // answer.
            var info = JObject.Parse(client.PostAsync("csc/v1/info", new StringContent("{}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result);
            Assert.Equal("GARTAVAN Cloud Signature Services", (string)info["name"]);
            Assert.Contains("signatures/signHash", info.Value<JArray>("methods").Select(m => (string)m));
            Assert.NotNull(info["authType"]);
            Assert.Equal(HttpStatusCode.OK, Post("auth/login", new { rememberMe = false }).StatusCode);

            var list = Ok(Post("credentials/list", new { }));
            Assert.Equal(credentials, list.Value<JArray>("credentialIDs").Select(c => (string)c));

            var credential = Ok(Post("credentials/info", new { credentialID = credentials[0], certInfo = true, authInfo = true }));
            Assert.Equal(cert.Certificate.SerialNumber, (string)credential["cert"]["serialNumber"]);
            // The first entry of the certificate chain must be the DER bytes of the imported
            // certificate.
            Assert.Equal(Convert.ToBase64String(cert.Certificate.RawData), (string)credential["cert"]["certificates"][0]);
            Assert.Equal("enabled", (string)credential["key"]["status"]);
            Assert.Equal("true", (string)credential["PIN"]["presence"]);

            string[] hashes = { Hash("first document"), Hash("second document") };
            string sad = Authorize(hashes);
            var extended = Ok(Post("credentials/extendTransaction", new { credentialID = credentials[0], hash = hashes, SAD = sad }));
            // Extending returns a fresh SAD valid for 60 seconds, and the signing below uses that
            // SAD, not the one from authorize.
            Assert.Equal(60, (int)extended["expiresIn"]);
            var signed = Ok(Post("signatures/signHash", new { credentialID = credentials[0], SAD = (string)extended["SAD"], hash = hashes, hashAlgo = "2.16.840.1.101.3.4.2.1", signAlgo = "1.2.840.113549.1.1.1" }));
            var signatures = signed.Value<JArray>("signatures").Select(s => Convert.FromBase64String((string)s)).ToArray();
            Assert.Equal(2, signatures.Length);
            var key = cert.Certificate.GetRSAPublicKey();
            // Signature i must verify against hash i with the certificate's public key, using
            // SHA-256 and PKCS#1 padding, so the order of the returned signatures matches the
            // order of the hashes.
            for (int i = 0; i < 2; i++)
                Assert.True(key.VerifyHash(Convert.FromBase64String(hashes[i]), signatures[i], HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
        }

        [Fact]
        public void AuthorizationNeedsTheHoldersPinAndAnAvailableCertificate()
        {
            string[] hashes = { Hash("a") };
            Assert.Equal("PIN invalid", Error(Post("credentials/authorize", new { credentialID = credentials[0], numSignatures = 1, hash = hashes, PIN = "1234" })));
            Assert.Equal("oQuery.PIN empty", Error(Post("credentials/authorize", new { credentialID = credentials[0], numSignatures = 1, hash = hashes })));
            // The PIN is correct here, but numSignatures is 2 while only one hash is sent, so the
            // hash check is what fails.
            Assert.Equal("oQuery.hash empty or invalid", Error(Post("credentials/authorize", new { credentialID = credentials[0], numSignatures = 2, hash = hashes, PIN = Pin })));
            Assert.Equal("Credential disabled", Error(Post("credentials/authorize", new { credentialID = credentials[1], numSignatures = 1, hash = hashes, PIN = Pin })));
            Assert.Equal("Credential not found", Error(Post("credentials/info", new { credentialID = "999999" })));
            // Without any credentialID the call must still fail with invalid_request; the
            // description is not checked.
            Error(Post("credentials/info", new { }));
        }

        [Fact]
        public void ASadServesOnceAndExtendingReplacesIt()
        {
            string[] hashes = { Hash("b") };
            object Sign(string sad) => new { credentialID = credentials[0], SAD = sad, hash = hashes, hashAlgo = "2.16.840.1.101.3.4.2.1", signAlgo = "1.2.840.113549.1.1.1" };
            string sad1 = Authorize(hashes);
            // Extending with the SAD alone replaces sad1, which is refused in the next line.
            string sad2 = (string)Ok(Post("credentials/extendTransaction", new { SAD = sad1 }))["SAD"];
            Assert.Equal("oQuery.SAD invalid or expired", Error(Post("signatures/signHash", Sign(sad1))));
            Ok(Post("signatures/signHash", Sign(sad2)));
            // A SAD is used up by one successful signHash.
            Assert.Equal("oQuery.SAD invalid or expired", Error(Post("signatures/signHash", Sign(sad2))));
            Assert.Equal("oQuery.SAD invalid or expired", Error(Post("credentials/extendTransaction", new { SAD = Guid.NewGuid().ToString() })));
            // a SAD signs only the credential and hashes it was authorized for
            Assert.Equal("oQuery.SAD invalid or expired", Error(Post("signatures/signHash", new { credentialID = credentials[0], SAD = Authorize(hashes), hash = new[] { Hash("c") }, hashAlgo = "2.16.840.1.101.3.4.2.1", signAlgo = "1.2.840.113549.1.1.1" })));
            string sad3 = Authorize(hashes);
            // sad3 is a fresh SAD for the same hashes, so the refusal comes only from the
            // unsupported hashAlgo "1.2.3".
            Assert.Equal("oQuery.hashAlgo not supported", Error(Post("signatures/signHash", new { credentialID = credentials[0], SAD = sad3, hash = hashes, hashAlgo = "1.2.3", signAlgo = "1.2.840.113549.1.1.1" })));
        }
    }
}
