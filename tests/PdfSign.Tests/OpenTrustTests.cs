/*
 * Runs the OpenTrust signing client end to end against certificates produced by a shell script and
 * a file URI connector. Each test builds a client through Client and calls Send, which returns a
 * status and stores the session token and operation ids on that client. GetResult then takes the
 * operation id, fills the status by ref and writes the signed file. The tests cover a completed
 * run, a run aborted by an empty phone number, and how failures surface as ApplicationException or
 * CryptographicException.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using Sage.Eb.Mandate.Sign;
using Xunit;

namespace PdfSign.Tests
{
    public class OpenTrustTests
    {
        private static string CertDir()
        {
            string dir = Path.GetDirectoryName(typeof(OpenTrustTests).Assembly.Location);
            // Walks up from the test assembly folder until an ancestor holds
            // scripts/mdtecertif.sh, so the tests can run from any build output depth.
            while (!File.Exists(Path.Combine(dir, "scripts", "mdtecertif.sh")))
                dir = Path.GetDirectoryName(dir);
            // A fixed folder shared by every call, so the certificates are regenerated in the same
            // place for each client.
            string certs = Path.Combine(Path.GetTempPath(), "pdfsign-certs");
            // Passes the output folder and the password "pw" to the script; both paths are quoted
            // so that spaces in them survive bash argument splitting.
            var p = Process.Start(new ProcessStartInfo("bash", "\"" + Path.Combine(dir, "scripts", "mdtecertif.sh") + "\" \"" + certs + "\" pw") { UseShellExecute = false });
            p.WaitForExit();
            // A failing script stops the test here, before a client is pointed at missing .p12
            // files.
            Assert.Equal(0, p.ExitCode);
            return certs;
        }

        /// <summary>
        /// Initialised once for the class: a file URI for a "psm" entry under a fresh temp
        /// directory, used as the connector address by every client.
        /// </summary>
        private static readonly string s_connector = new Uri(Path.Combine(PdfFormTests.TempDir(), "psm")).AbsoluteUri;

        private static OpenTrust Client(string pdf, string phone = "+33600000000")
        {
            string certs = CertDir();
            // Both .p12 passwords must match the "pw" given to the script; SIGN_X to SIGN_H place
            // the signature box on the page.
            return new OpenTrust
            {
                P12_AUTHENT_PATH = Path.Combine(certs, "authent.p12"),
                P12_AUTHENT_PWD = "pw",
                P12_SIGN_PATH = Path.Combine(certs, "sign.p12"),
                P12_SIGN_PWD = "pw",
                PSM_CONNECTOR_URL = s_connector,
                WORKSPACE = "ws",
                APPID = "app",
                SERVID = "srv",
                OTP_SMS_PHONE = phone,
                OTP_SMS_TEXT = "Your code:",
                SIGN_FILE_NAME = "mandate.pdf",
                SIGN_FILE_PATH = pdf,
                SIGN_X = 10, SIGN_Y = 10, SIGN_W = 100, SIGN_H = 40
            };
        }

        private static string Pdf()
        {
            string dir = PdfFormTests.TempDir();
            // A one-field form named varRUM, written as form.pdf in its own temp directory.
            string form = PdfFormTests.MakeForm(dir, "varRUM");
            return form;
        }

        [Fact]
        public void Send_then_GetResult_writes_the_signed_pdf()
        {
            string pdf = Pdf();
            OpenTrust ot = Client(pdf);

            int status = ot.Send();

            Assert.Equal((int)PSMClient.Messages.OperationStatus.COMPLETED, status);
            Assert.False(string.IsNullOrEmpty(ot.SESSION_TOKENID));
            Assert.False(string.IsNullOrEmpty(ot.SESSION_OPERATIONID));

            string signed = Path.Combine(PdfFormTests.TempDir(), "signed.pdf");
            // date starts as "kept" so the test can check that GetResult leaves it untouched on
            // this path.
            string st = "", date = "kept";
            // A fresh client is used, so GetResult gets the operation id only and none of ot's
            // session fields.
            Client(pdf).GetResult(signed, ot.SESSION_OPERATIONID, ref st, ref date);
            Assert.Equal("COMPLETED", st);
            Assert.Equal("kept", date);
            Assert.True(File.Exists(signed));
        }

        [Fact]
        public void An_aborted_operation_raises_the_service_error_and_writes_no_file()
        {
            string pdf = Pdf();
            // An empty phone number makes the operation end as ABORTED.
            OpenTrust ot = Client(pdf, phone: "");
            Assert.Equal((int)PSMClient.Messages.OperationStatus.ABORTED, ot.Send());

            string signed = Path.Combine(PdfFormTests.TempDir(), "signed.pdf");
            string st = "", date = "";
            var e = Assert.Throws<ApplicationException>(() => ot.GetResult(signed, ot.SESSION_OPERATIONID, ref st, ref date));
            Assert.Contains("Operation was not successful", e.Message);
            // The status is filled in even though GetResult throws.
            Assert.Equal("ABORTED", st);
            Assert.False(File.Exists(signed));
        }

        [Fact]
        public void Service_errors_become_application_exceptions()
        {
            string notPdf = Path.Combine(PdfFormTests.TempDir(), "x.pdf");
            // Plain text under a .pdf name makes Send fail inside the service.
            File.WriteAllText(notPdf, "hello");
            var e = Assert.Throws<ApplicationException>(() => Client(notPdf).Send());
            Assert.StartsWith("PS Exception : ", e.Message);

            string st = "", date = "";
            e = Assert.Throws<ApplicationException>(() => Client(Pdf()).GetResult("x.pdf", "unknown", ref st, ref date));
            Assert.Contains("UNKNOWN_OPERATION", e.Message);
            // For an unknown operation the status is never assigned and stays empty.
            Assert.Equal("", st);

            OpenTrust bad = Client(Pdf());
            bad.P12_SIGN_PWD = "wrong";
            // A wrong signing password is not wrapped; ThrowsAny also accepts subclasses of
            // CryptographicException.
            Assert.ThrowsAny<CryptographicException>(() => bad.Send());
        }
    }
}
