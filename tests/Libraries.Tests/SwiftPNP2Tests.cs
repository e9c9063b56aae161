/*
 * Exercises SwiftPNP2 packaging and LAU signing. ToXmlV2 turns outgoing FIN and FileAct files into
 * a zip holding the signed .cpn, plus the .dat for FileAct. Received .cpn files are parsed by
 * FromXmlV2 and read through GetXmlValue, and Signature and PreDataPDU are checked directly for
 * changed bytes, wrong keys and key padding. Each test works in its own temp folder, and failures
 * are reported through LastException, which the assertions print.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Sage.Eb.SwiftPNP2;
using Xunit;

namespace Libraries.Tests
{
    public class SwiftPNP2Tests : IDisposable
    {
        /// <summary>
        /// A 16-character left half of the LAU key; Signature.GetKeyBytes pads each half with
        /// spaces to 16, giving 32 bytes in all.
        /// </summary>
        private const string Lau = "Abcdefgh12345678";
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "spnp2-" + Guid.NewGuid().ToString("N"));

        public SwiftPNP2Tests() { Directory.CreateDirectory(_dir); }
        public void Dispose() { Directory.Delete(_dir, true); }

        /// <summary>
        /// Takes name/value pairs. A value "a|b" gives element text a and default b, and a value
        /// without '|' is used for both. Worked: "|logical.xml" has empty text and default
        /// logical.xml, and the .cpn shows logical.xml.
        /// </summary>
        private static string Params(params string[] nv)
        {
            var sb = new StringBuilder("<swiftpnp2>");
            for (int i = 0; i < nv.Length; i += 2)
                sb.AppendFormat("<parameter name=\"{0}\" default=\"{1}\">{2}</parameter>", nv[i], nv[i + 1].Split('|').Last(), nv[i + 1].Split('|')[0]);
            return sb.Append("</swiftpnp2>").ToString();
        }

        /// <summary>
        /// Single throws unless exactly one entry's name ends with the suffix, so a missing or
        /// repeated .dat or .cpn fails the test.
        /// </summary>
        private static string Entry(string zip, string suffix)
        {
            using (var z = ZipFile.OpenRead(zip))
            using (var r = new StreamReader(z.Entries.Single(e => e.Name.EndsWith(suffix)).Open()))
                return r.ReadToEnd();
        }

        private string Write(string name, string content) { string p = Path.Combine(_dir, name); File.WriteAllText(p, content); return p; }

        // L07: a FIN message goes out as a zip holding the .cpn: LAU header, the MT base64 in the body, block 3's user reference
        [Fact]
        public void L07_Fin_file_is_zipped_signed_and_carries_the_MT()
        {
            // Block 3 carries 108:UREF42 while the UserReference parameter is empty; the later
            // assertion shows the value is taken from block 3.
            string fin = Write("pay.fin", "{1:F01BANKFRPPAXXX0000000000}{2:I101BANKDEFFXXXXN}{3:{108:UREF42}}{4:\r\n:20:REF1\r\n-}");
            var pnp = new SwiftPNP2 { ServiceType = SwiftNetServiceType.Fin, ProfilType = SwiftNetProfilType.EuroInformation, LAULeft = Lau };
            Assert.True(pnp.ToXmlV2(Params("Revision", "2.0.6", "SenderBIC", "BANKFRPP", "SenderBIC12", "BANKFRPPAXXX", "ReceiverBIC12", "BANKDEFFXXXX",
                "Format", "MT", "UserReference", ""), fin, null), pnp.LastException);

            // The zip name is FIN_, the 8-character sender BIC, two underscores, 16 digits and
            // .zip.
            Assert.Matches(@"^FIN_BANKFRPP__\d{16}\.zip$", Path.GetFileName(pnp.ZipFilename));
            string cpn = Path.Combine(_dir, "out.cpn");
            using (var z = ZipFile.OpenRead(pnp.ZipFilename))
                z.Entries.Single().ExtractToFile(cpn);
            // The extracted .cpn verifies with the same LAULeft that signed it.
            Assert.True(pnp.VerifXmlv2LauSignature(cpn), pnp.LastException);
            string xml = File.ReadAllText(cpn);
            Assert.Contains("<BIC12>BANKFRPPAXXX</BIC12>", xml);
            // BIC12 gets the 12-character parameter and X1 the 8-character SenderBIC.
            Assert.Contains("<X1>BANKFRPP</X1>", xml);
            Assert.Contains("<UserReference>UREF42</UserReference>", xml);
            // The Body text runs up to the next '<'; decoded from base64 it ends with the MT's
            // last field line.
            string body = xml.Substring(xml.IndexOf("<Body>") + 6).Split('<')[0];
            Assert.EndsWith(":20:REF1", Encoding.UTF8.GetString(Convert.FromBase64String(body)));
        }

        // L07: a FileAct file goes out as a zip with the .dat and the .cpn naming it, its SHA-256 digest inside
        [Fact]
        public void L07_FileAct_file_is_zipped_with_its_data_and_digest()
        {
            string data = Write("pain.xml", "<Document/>");
            var pnp = new SwiftPNP2 { ServiceType = SwiftNetServiceType.FileAct, ProfilType = SwiftNetProfilType.Sal2, LAULeft = Lau };
            // For FileAct the third argument becomes the Body text; the FIN call above passes
            // null.
            Assert.True(pnp.ToXmlV2(Params("Revision", "2.0.6", "SenderDN", "o=bankfrpp,o=swift", "ReceiverDN", "o=bankdeff,o=swift", "FileLogicalName", "|logical.xml"), data, "FAT_X"), pnp.LastException);

            Assert.Equal("<Document/>", Entry(pnp.ZipFilename, ".dat"));
            string xml = Entry(pnp.ZipFilename, ".cpn");
            // The expected digest is the base64 SHA-256 of the raw data file bytes, as the .dat
            // stores them.
            string digest = Convert.ToBase64String(SHA256.Create().ComputeHash(File.ReadAllBytes(data)));
            Assert.Contains("<FileDigestValue>" + digest + "</FileDigestValue>", xml);
            Assert.Contains("<Network>SWIFTNet</Network>", xml);
            Assert.Contains("<DN>o=bankdeff,o=swift</DN>", xml);
            Assert.Contains("<FileLogicalName>logical.xml</FileLogicalName>", xml);
            Assert.Contains("<Body>FAT_X</Body>", xml);
        }

        // L08: a received delivery notification is read back with its values
        [Fact]
        public void L08_Delivery_notification_is_read()
        {
            string xml = Write("dn.xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?><DataPDU xmlns=\"urn:swift:saa:xsd:saa.2.0\"><Revision>2.0.6</Revision><Header>"
                + "<DeliveryNotification><MessageIdentifier>fin.101</MessageIdentifier><Receiver><BIC12>BANKDEFFXXXX</BIC12><FullName><X1>BANKDEFF</X1></FullName></Receiver>"
                + "<ReceiverDeliveryStatus>RcvAborted</ReceiverDeliveryStatus><InterfaceInfo><UserReference>UREF42</UserReference></InterfaceInfo>"
                + "</DeliveryNotification></Header></DataPDU>");
            string cpn = Path.Combine(_dir, "dn.cpn");
            // Signs the XML into a .cpn with the left half only, as a received file would arrive.
            Signature.Compute(Lau, null, xml, cpn);
            var pnp = new SwiftPNP2 { LAULeft = Lau };
            string nature = null;

            Assert.True(pnp.FromXmlV2(cpn, ref nature), pnp.LastException);
            Assert.Equal("DN", nature);
            Assert.Equal("RcvAborted", pnp.GetXmlValue("Status"));
            Assert.Equal("BANKDEFF", pnp.GetXmlValue("ReceiverBIC"));
            // FileFormat reads the MessageIdentifier and ReceiverBIC reads X1, not BIC12. A known
            // name with no value gives "", while an unknown name gives null.
            Assert.Equal("fin.101", pnp.GetXmlValue("FileFormat"));
            Assert.Equal("UREF42", pnp.GetXmlValue("UserReference"));
            Assert.Equal("", pnp.GetXmlValue("SenderBIC"));
            Assert.Null(pnp.GetXmlValue("Unknown"));
            Assert.True(pnp.VerifXmlv2LauSignature(cpn), pnp.LastException);
        }

        [Fact]
        public void FromXmlV2_refuses_a_file_without_the_header_marker()
        {
            string bad = Write("bad.cpn", "<?xml version=\"1.0\"?><DataPDU xmlns=\"urn:swift:saa:xsd:saa.2.0\"/>");
            var pnp = new SwiftPNP2();
            string nature = null;
            Assert.False(pnp.FromXmlV2(bad, ref nature));
            // A file without the expected header is refused, and the error text carries 0x1f.
            Assert.Contains("0x1f", pnp.LastException);
        }

        [Fact]
        public void XmlV2_LAU_fails_on_changed_payload_wrong_key_or_missing_signature()
        {
            string xml = Write("p.xml", "<DataPDU/>"), signed = Path.Combine(_dir, "s.cpn"), unsigned = Path.Combine(_dir, "u.cpn");
            Signature.Compute(Lau, null, xml, signed);
            Signature.Compute(null, null, xml, unsigned);
            byte[] b = File.ReadAllBytes(signed);
            // Flipping the low bit of the second-to-last byte changes the signed payload, so the
            // stored signature no longer matches.
            b[b.Length - 2] ^= 1;
            string tampered = Path.Combine(_dir, "t.cpn");
            File.WriteAllBytes(tampered, b);

            Assert.True(new SwiftPNP2 { LAULeft = Lau }.VerifXmlv2LauSignature(signed));
            Assert.False(new SwiftPNP2 { LAULeft = Lau }.VerifXmlv2LauSignature(tampered));
            Assert.False(new SwiftPNP2 { LAULeft = "OtherKey12345678" }.VerifXmlv2LauSignature(signed));
            // A verifier with a key rejects a file that has no signature; one without a key,
            // below, accepts it.
            Assert.False(new SwiftPNP2 { LAULeft = Lau }.VerifXmlv2LauSignature(unsigned));
            Assert.True(new SwiftPNP2().VerifXmlv2LauSignature(unsigned));
        }

        [Fact]
        public void Two_half_LAU_key_is_padded_to_32_and_checked_by_Verify()
        {
            // Worked: "ABC" and "DEF" are each padded with spaces to 16 characters and joined into
            // 32 ASCII bytes.
            Assert.Equal("ABC             DEF             ", Encoding.ASCII.GetString(Signature.GetKeyBytes("ABC", "DEF")));
            string xml = Write("p.xml", "<DataPDU/>"), signed = Path.Combine(_dir, "s.cpn");
            Signature.Compute("ABC", "DEF", xml, signed);
            // The first 31 bytes form the header that PreDataPDU parses; its Signature verifies
            // with both halves but not with the left half alone.
            byte[] header = File.ReadAllBytes(signed).Take(31).ToArray();
            byte[] stored = new PreDataPDU(header).Signature;
            Assert.True(Signature.Verify("ABC", "DEF", stored, xml));
            Assert.False(Signature.Verify("ABC", null, stored, xml));
        }

        [Fact]
        public void FIN_LAU_checks_the_hash_against_the_file_and_key()
        {
            string fin = Write("r.fin", "{1:F01BANKFRPPAXXX}{4:\r\n:20:X\r\n-}");
            string b64;
            // FIN LAU is an HMAC-SHA256 keyed with the ASCII bytes of LAULeft over all the file's
            // bytes, then base64-encoded, so appending one character breaks it.
            using (var h = new HMACSHA256(Encoding.ASCII.GetBytes(Lau)))
                b64 = Convert.ToBase64String(h.ComputeHash(File.ReadAllBytes(fin)));

            Assert.True(new SwiftPNP2 { LAULeft = Lau }.VerifFinLauSignature(b64, fin));
            Assert.False(new SwiftPNP2 { LAULeft = "OtherKey12345678" }.VerifFinLauSignature(b64, fin));
            File.AppendAllText(fin, "x");
            Assert.False(new SwiftPNP2 { LAULeft = Lau }.VerifFinLauSignature(b64, fin));
        }
    }
}
