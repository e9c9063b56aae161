using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Sage.Eb.SwiftPNP2;

// Does the caller's part of 010: writes a FIN and a FileAct file for SWIFT Alliance, reads back a
// delivery notification as the Alliance would drop it, and checks LAU signatures (good and tampered).
// Usage: SwiftPNP2Example.exe [work folder] [LAU key]
class Program
{
    static string Params(params string[] nameValues)
    {
        var sb = new StringBuilder("<swiftpnp2>");
        for (int i = 0; i < nameValues.Length; i += 2)
            sb.AppendFormat("<parameter name=\"{0}\" default=\"\">{1}</parameter>", nameValues[i], nameValues[i + 1]);
        return sb.Append("</swiftpnp2>").ToString();
    }

    static int Main(string[] args)
    {
        string dir = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "swiftpnp2-example"));
        string lau = args.Length > 1 ? args[1] : "Abcdefgh12345678";
        Directory.CreateDirectory(dir);
        int errors = 0;

        // 1. FIN: an MT101 with its user reference in block 3, written as a zip holding the signed .cpn
        string fin = Path.Combine(dir, "payment.fin");
        File.WriteAllText(fin, "{1:F01BANKFRPPAXXX0000000000}{2:I101BANKDEFFXXXXN}{3:{108:USERREF0001}}{4:\r\n:20:REF0001\r\n:28D:1/1\r\n:30:261215\r\n-}");
        var pnp = new SwiftPNP2 { ServiceType = SwiftNetServiceType.Fin, ProfilType = SwiftNetProfilType.EuroInformation, LAULeft = lau };
        string finParams = Params("Revision", "2.0.6", "SenderBIC", "BANKFRPP", "SenderBIC12", "BANKFRPPAXXX", "ReceiverBIC", "BANKDEFF",
            "ReceiverBIC12", "BANKDEFFXXXX", "MessageIdentifier", "fin.101", "Format", "MT", "SenderReference", "SREF0001", "UserReference", "",
            "Priority", "Normal", "MessageNature", "Financial");
        bool ok = pnp.ToXmlV2(finParams, fin, null);
        Console.WriteLine("FIN     ToXmlV2: {0} -> {1} {2}", ok, pnp.ZipFilename, pnp.LastException);
        errors += ok ? 0 : 1;

        // 2. FileAct: a payment file sent over SWIFTNet, as a zip with the .dat and the signed .cpn
        string data = Path.Combine(dir, "pain001.xml");
        File.WriteAllText(data, "<Document><CstmrCdtTrfInitn><GrpHdr><MsgId>MSG0001</MsgId></GrpHdr></CstmrCdtTrfInitn></Document>");
        var fa = new SwiftPNP2 { ServiceType = SwiftNetServiceType.FileAct, ProfilType = SwiftNetProfilType.Sal2, LAULeft = lau };
        string faParams = Params("Revision", "2.0.6", "SenderBIC", "BANKFRPP", "SenderDN", "o=bankfrpp,o=swift", "ReceiverDN", "o=bankdeff,o=swift",
            "MessageIdentifier", "pain.001.001.03", "Format", "File", "SenderReference", "SREF0002", "Service", "swift.corp.fa",
            "RequestType", "pain.xxx.payment", "SignerDN", "cn=signer,o=bankfrpp,o=swift", "IsNRRequested", "true");
        ok = fa.ToXmlV2(faParams, data, "FAT_BANKFRPP_EXAMPLE");
        Console.WriteLine("FileAct ToXmlV2: {0} -> {1} {2}", ok, fa.ZipFilename, fa.LastException);
        errors += ok ? 0 : 1;

        // 3. A delivery notification dropped by the Alliance: a signed .cpn that is read back
        string dnXml = Path.Combine(dir, "dn.xml"), dnCpn = Path.Combine(dir, "FIN_BANKFRPP_DN.cpn");
        File.WriteAllText(dnXml, "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<DataPDU xmlns=\"urn:swift:saa:xsd:saa.2.0\"><Revision>2.0.6</Revision><Header>"
            + "<DeliveryNotification><MessageIdentifier>fin.101</MessageIdentifier><Receiver><BIC12>BANKDEFFXXXX</BIC12><FullName><X1>BANKDEFF</X1></FullName></Receiver>"
            + "<ReceiverDeliveryStatus>RcvDelivered</ReceiverDeliveryStatus><InterfaceInfo><UserReference>USERREF0001</UserReference></InterfaceInfo>"
            + "</DeliveryNotification></Header></DataPDU>");
        Signature.Compute(lau, null, dnXml, dnCpn);
        var reader = new SwiftPNP2 { LAULeft = lau };
        string nature = null;
        ok = reader.FromXmlV2(dnCpn, ref nature);
        Console.WriteLine("Read    FromXmlV2: {0} nature={1} status={2} receiver={3} format={4} userref={5} {6}", ok, nature,
            reader.GetXmlValue("Status"), reader.GetXmlValue("ReceiverBIC"), reader.GetXmlValue("FileFormat"), reader.GetXmlValue("UserReference"), reader.LastException);
        errors += ok && nature == "DN" ? 0 : 1;

        // 4. LAU of the received XMLv2 file: good, then with one byte changed
        bool good = reader.VerifXmlv2LauSignature(dnCpn);
        byte[] bytes = File.ReadAllBytes(dnCpn);
        bytes[bytes.Length - 5] ^= 1;
        string tampered = Path.Combine(dir, "FIN_BANKFRPP_DN_tampered.cpn");
        File.WriteAllBytes(tampered, bytes);
        bool bad = reader.VerifXmlv2LauSignature(tampered);
        Console.WriteLine("XMLv2 LAU: good file {0}, tampered file {1}", good, bad);
        errors += good && !bad ? 0 : 1;

        // 5. LAU of a received FIN file, with the hash its correspondent sent along
        string b64;
        using (var hmac = new HMACSHA256(Encoding.ASCII.GetBytes(lau)))
            b64 = Convert.ToBase64String(hmac.ComputeHash(File.ReadAllBytes(fin)));
        good = reader.VerifFinLauSignature(b64, fin);
        File.AppendAllText(fin, " ");
        bad = reader.VerifFinLauSignature(b64, fin);
        Console.WriteLine("FIN LAU:   good file {0}, tampered file {1}", good, bad);
        errors += good && !bad ? 0 : 1;

        Console.WriteLine(errors == 0 ? "OK" : errors + " error(s)");
        return errors == 0 ? 0 : 1;
    }
}
