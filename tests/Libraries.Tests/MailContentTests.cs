/*
 * Drives MailContent end to end: each test builds a mail with recipients and a placeholder value,
 * has CreateHtmlFormattedBody write an .eml file into a per-test temp folder, then reloads it with
 * MimeKit to check headers, HTML body, linked image and attachments. The signing tests make a
 * self-signed RSA certificate with BouncyCastle and load it into an X509Certificate2Collection.
 * They pin the collection with a GCHandle and pass the handle's address, with a "name;hash="
 * selector, to AddCmsSigner. Other tests cover duplicate placeholder keys, a JSON template without
 * htmlbody, and template encoding detection through FileHelper.GetEncoding.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using MailContentHelper;
using MimeKit;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto.Prng;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

namespace Libraries.Tests
{
    public class MailContentTests : IDisposable
    {
        /// <summary>
        /// The GUID keeps folders apart; xUnit creates a new instance per test, so each test gets
        /// its own folder, which Dispose removes recursively.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "mail-" + Guid.NewGuid().ToString("N"));

        public MailContentTests() { Directory.CreateDirectory(_dir); }
        public void Dispose() { Directory.Delete(_dir, true); }

        /// <summary>
        /// Defaults to UTF-8 without a BOM, so detection must work from content alone; callers pass
        /// another encoding to produce a BOM or Latin-1 bytes.
        /// </summary>
        private string Write(string name, string content, Encoding enc = null)
        {
            string p = Path.Combine(_dir, name);
            File.WriteAllText(p, content, enc ?? new UTF8Encoding(false));
            return p;
        }

        /// <summary>
        /// Sets one To, one CC and one Bcc recipient plus the "name" placeholder; the duplicate-key
        /// test depends on "name" already being set here.
        /// </summary>
        private static MailContent Mail()
        {
            var mail = new MailContent();
            mail.AddTo("Jeanne <jeanne@example.com>");
            mail.AddCC("cc@example.com");
            mail.AddBcc("bcc@example.com");
            mail.AddMetaData("name", "Jeanne");
            return mail;
        }

        // A self-signed signer in a PFX, as a caller's store holds it
        private static X509Certificate2Collection SignerStore()
        {
            var random = new SecureRandom(new CryptoApiRandomGenerator());
            var gen = new RsaKeyPairGenerator();
            gen.Init(new Org.BouncyCastle.Crypto.KeyGenerationParameters(random, 2048));
            var keys = gen.GenerateKeyPair();
            var name = new X509Name("CN=Mail Signer,E=signer@example.com");
            var cg = new X509V3CertificateGenerator();
            // The serial comes from the current tick count, so each call yields a different serial
            // number.
            cg.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
            cg.SetIssuerDN(name);
            cg.SetSubjectDN(name);
            cg.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            cg.SetNotAfter(DateTime.UtcNow.AddDays(30));
            cg.SetPublicKey(keys.Public);
            var cert = cg.Generate(new Asn1SignatureFactory("SHA256WITHRSA", keys.Private, random));
            // The key and certificate are saved into a PKCS#12 blob with password "pw" and
            // imported back, so the collection holds an X509Certificate2 that carries its private
            // key.
            var p12 = new Pkcs12StoreBuilder().Build();
            p12.SetKeyEntry("signer", new AsymmetricKeyEntry(keys.Private), new[] { new X509CertificateEntry(cert) });
            using (var ms = new MemoryStream())
            {
                p12.Save(ms, "pw".ToCharArray(), random);
                var store = new X509Certificate2Collection();
                store.Import(ms.ToArray(), "pw", X509KeyStorageFlags.Exportable);
                return store;
            }
        }

        // L06: an HTML mail from a JSON template: recipients, placeholders from the JSON and the caller,
        // the template's image as a linked resource, attachments from a file and from base64
        [Fact]
        public void L06_Html_mail_from_json_template_with_image_and_attachments()
        {
            // The img src is URL-encoded ("%20") while the file on disk has a space; the later cid
            // assertion shows the image is still found and its src rewritten.
            Write("body.html", "<html><body><img src=\"my%20logo.svg\" alt=x><p>Hello {name}, {product}</p></body></html>");
            Write("my logo.svg", "<svg xmlns=\"http://www.w3.org/2000/svg\"/>");
            // The JSON names the HTML file under "htmlbody" and supplies "product", while "name"
            // comes from AddMetaData, so both sources fill placeholders.
            string json = Write("t.json", "{\"htmlbody\":\"body.html\",\"product\":\"Back end\"}");
            string att = Write("a.txt", "file attachment");
            var mail = Mail();
            // The file holds plain text, but the display name "terms.pdf" decides both the
            // attachment's file name and, as asserted, its application/pdf type.
            mail.AddAttachment(att, "terms.pdf");
            mail.AddAttachmentFromBase64tring(Convert.ToBase64String(Encoding.ASCII.GetBytes("b64")), "data.csv");
            string eml = Path.Combine(_dir, "m.eml");

            mail.CreateHtmlFormattedBody(json, "Sender <noreply@example.com>", "Welcome", eml);

            var msg = MimeMessage.Load(eml);
            Assert.Equal("Welcome", msg.Subject);
            Assert.Equal("jeanne@example.com", msg.To.Mailboxes.Single().Address);
            Assert.Equal("cc@example.com", msg.Cc.Mailboxes.Single().Address);
            Assert.Equal("bcc@example.com", msg.Bcc.Mailboxes.Single().Address);
            Assert.Contains("<p>Hello Jeanne, Back end</p>", msg.HtmlBody);
            var image = msg.BodyParts.OfType<MimePart>().Single(p => p.ContentType.MimeType == "image/svg+xml");
            Assert.Contains("src='cid:" + image.ContentId + "'", msg.HtmlBody);
            var atts = msg.Attachments.OfType<MimePart>().ToDictionary(p => p.FileName);
            Assert.Equal("application/pdf", atts["terms.pdf"].ContentType.MimeType);
            // The base64 attachment is stored decoded: its content reads back as the three ASCII
            // characters encoded above.
            Assert.Equal("b64", new StreamReader(atts["data.csv"].Content.Open()).ReadToEnd());
        }

        // L06 signed: the signer is found in the caller's store by its SHA-1 hash and the mail is S/MIME signed
        [Fact]
        public void L06_Mail_signed_with_certificate_found_by_sha1_hash()
        {
            X509Certificate2Collection store = SignerStore();
            string thumbprint = store[0].Thumbprint;
            // GCHandle.Alloc keeps the collection reachable and yields an IntPtr. That value is
            // widened through Int64 to the ulong AddCmsSigner takes, and the handle is freed only
            // after the mail has been written.
            GCHandle handle = GCHandle.Alloc(store);
            string eml = Path.Combine(_dir, "s.eml");
            try
            {
                var mail = Mail();
                // The thumbprint is lower-cased in the selector while X509Certificate2.Thumbprint
                // is upper-case hex, so the lookup must ignore case to find the signer.
                mail.AddCmsSigner((ulong)GCHandle.ToIntPtr(handle).ToInt64(), "Mail Signer;hash=" + thumbprint.ToLowerInvariant());
                mail.CreateHtmlFormattedBody(null, "noreply@example.com", "Signed", eml);
            }
            finally { handle.Free(); }

            // The whole body is an application/pkcs7-mime part of SignedData type, so the signed
            // content is embedded and must be decoded out of the CMS.
            var part = (MimeKit.Cryptography.ApplicationPkcs7Mime)MimeMessage.Load(eml).Body;
            Assert.Equal(MimeKit.Cryptography.SecureMimeType.SignedData, part.SecureMimeType);
            var cms = new SignedCms();
            using (var ms = new MemoryStream()) { part.Content.DecodeTo(ms); cms.Decode(ms.ToArray()); }
            // Passing true checks the signature only and skips chain building, which a self-signed
            // certificate would fail.
            cms.CheckSignature(true);
            Assert.Equal(thumbprint, cms.SignerInfos[0].Certificate.Thumbprint);
            // With a null template the HTML is a pre block whose placeholder stays as written.
            Assert.Contains("<pre>{body}</pre>", Encoding.UTF8.GetString(cms.ContentInfo.Content));
        }

        [Fact]
        public void Unknown_sha1_hash_leaves_the_mail_unsigned()
        {
            X509Certificate2Collection store = SignerStore();
            GCHandle handle = GCHandle.Alloc(store);
            string eml = Path.Combine(_dir, "u.eml");
            try
            {
                var mail = Mail();
                mail.AddCmsSigner((ulong)GCHandle.ToIntPtr(handle).ToInt64(), "Mail Signer;hash=" + new string('0', 40));
                mail.CreateHtmlFormattedBody(null, "noreply@example.com", "Plain", eml);
            }
            finally { handle.Free(); }
            // When no certificate matches the hash, the mail is still written, only without the
            // S/MIME wrapper.
            Assert.IsNotType<MimeKit.Cryptography.ApplicationPkcs7Mime>(MimeMessage.Load(eml).Body);
        }

        [Fact]
        public void Placeholder_errors_duplicate_keys_and_missing_body()
        {
            var mail = Mail();
            // A second AddMetaData with an existing key throws at once, with "same key" in the
            // message.
            var ex = Assert.Throws<ApplicationException>(() => mail.AddMetaData("name", "again"));
            Assert.Contains("same key", ex.Message);

            // A JSON key the caller already set is a duplicate too; the failed call leaves no mail behind
            string json = Write("t.json", "{\"htmlbody\":\"b.html\",\"name\":\"Other\"}");
            Write("b.html", "<p>{name}</p>");
            string eml = Path.Combine(_dir, "d.eml");
            // Mail() already set "name", so the JSON's "name" collides with it during
            // CreateHtmlFormattedBody.
            Assert.Throws<ApplicationException>(() => Mail().CreateHtmlFormattedBody(json, "a@example.com", "s", eml));
            Assert.False(File.Exists(eml));

            // State is cleared after each call: the next mail may set "name" again, from the JSON alone
            mail = new MailContent();
            // A fresh MailContent has no metadata, so "Other" from the JSON fills {name} without a
            // clash.
            mail.CreateHtmlFormattedBody(json, "a@example.com", "s", eml);
            Assert.Contains("<p>Other</p>", MimeMessage.Load(eml).HtmlBody);

            string noBody = Write("n.json", "{\"product\":\"x\"}");
            // Without "htmlbody" there is no body file to load, and the call throws.
            Assert.Throws<ApplicationException>(() => new MailContent().CreateHtmlFormattedBody(noBody, "a@example.com", "s", eml));
        }

        [Fact]
        public void Template_encoding_is_detected_from_bom_or_content()
        {
            // Encoding.Unicode and BigEndianUnicode write a BOM, so these two are recognised from
            // it; the UTF-8 case has no BOM and must be recognised from its bytes.
            Assert.Equal(Encoding.Unicode.WebName, MailContent.FileHelper.GetEncoding(Write("u16.html", "é", Encoding.Unicode)).WebName);
            Assert.Equal(Encoding.BigEndianUnicode.WebName, MailContent.FileHelper.GetEncoding(Write("be.html", "é", Encoding.BigEndianUnicode)).WebName);
            Assert.Equal("utf-8", MailContent.FileHelper.GetEncoding(Write("u8.html", "é")).WebName);
            // Latin-1 bytes for an accented letter are not valid UTF-8, so detection must fall
            // back to iso-8859-1.
            Assert.Equal("iso-8859-1", MailContent.FileHelper.GetEncoding(Write("l1.html", "Accès", Encoding.GetEncoding("iso-8859-1"))).WebName);

            // A Latin-1 template keeps its accents in the mail
            string tpl = Write("latin.html", "<p>Accès {name}</p>", Encoding.GetEncoding("iso-8859-1"));
            string eml = Path.Combine(_dir, "l.eml");
            // Here the template argument is an HTML file rather than JSON, and it is used directly
            // as the body.
            Mail().CreateHtmlFormattedBody(tpl, "a@example.com", "s", eml);
            Assert.Contains("<p>Accès Jeanne</p>", MimeMessage.Load(eml).HtmlBody);
        }
    }
}
