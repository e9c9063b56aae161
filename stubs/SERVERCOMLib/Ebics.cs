// Stand-in for the product's EBICS server (COM class SERVERCOMLib.Ebics): the subscribers' keys and their
// life cycle. No bank can be reached, so an order (INI/HIA, key change HCS, revocation SPR) is taken as
// accepted at once and only its effect on the subscriber (EBICSUSERS_DEM) is kept. Certificates are made
// here (RSA 2048, self-signed, through BouncyCastle), kept as PFX files in the tenant's keys/ folder and
// listed in KEYVAULT (LINK 'PFX:<name>;hash=<sha-256 of the certificate>').
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using MySqlConnector;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace SERVERCOMLib
{
    public interface IEbics
    {
        string Dsn { get; set; }
        string ComputerName { get; set; }
        string DuplicataName { get; set; }
        string InstallPath { get; set; }
        string TempFileName { get; set; }
        string EntityName { get; set; }
        string ServiceName { get; set; }
        string ClientName { get; set; }
        string Alias { get; set; }
        string HostID { get; set; }
        string PartnerID { get; set; }
        string UserID { get; set; }
        string SigCert { get; set; }
        string AutCert { get; set; }
        string EncCert { get; set; }
        object InitCntr();
        object ChangeCntr(int Mode);
        object ResetCert();
        object GenInitLetter();
        object GenNewCert(int Mode);
        string GetCertListFromTemplate(Ebics_Key_Template Template);
        string GenCertFromTemplate(string cn, string email, string o, string ou1, string ou2, string ou3, string locality,
            string state, string countrycode, string extrafields, int validityperiod, Ebics_Key_Template Template);
    }

    public class Ebics : ServerObject, IEbics
    {
        public string DuplicataName { get; set; } = "";
        public string InstallPath { get; set; } = "";
        public string TempFileName { get; set; } = "";
        public string EntityName { get; set; } = "";
        public string ServiceName { get; set; } = "";
        public string ClientName { get; set; } = "";
        public string Alias { get; set; } = "";
        public string HostID { get; set; } = "";
        public string PartnerID { get; set; } = "";
        public string UserID { get; set; } = "";
        public string SigCert { get; set; } = "";
        public string AutCert { get; set; } = "";
        public string EncCert { get; set; } = "";

        protected override string Tenant => DuplicataName;

        private const int StateNew = 0, StateReady = 3, StateSuspended = 4;

        /// <summary>Initialisation (INI and HIA orders) of the subscriber: it must hold its three certificates.</summary>
        public object InitCntr()
        {
            using (var l_oConn = Open())
            {
                var l_aCerts = Subscriber(l_oConn);
                foreach (var l_strCert in l_aCerts) KeyVaultLink(l_oConn, l_strCert);
                Exec(l_oConn, "UPDATE EBICSUSERS_DEM SET STATE=?, INITDATE=? WHERE VPNAME=? AND ALIAS=? AND USERID=?",
                    StateReady, DateTime.Now, EntityName, Alias, UserID);
            }
            return true;
        }

        /// <summary>Key change (HCS order): the subscriber takes SigCert/AutCert/EncCert, which must be in the vault.</summary>
        public object ChangeCntr(int Mode)
        {
            using (var l_oConn = Open())
            {
                Subscriber(l_oConn);
                foreach (var l_strCert in new[] { SigCert, AutCert, EncCert }) KeyVaultLink(l_oConn, l_strCert);
                Exec(l_oConn, "UPDATE EBICSUSERS_DEM SET SIG_CERTIFICATE=?, AUT_CERTIFICATE=?, ENC_CERTIFICATE=? WHERE VPNAME=? AND ALIAS=? AND USERID=?",
                    SigCert, AutCert, EncCert, EntityName, Alias, UserID);
            }
            return true;
        }

        /// <summary>Revocation (SPR order): the subscriber is suspended until initialised again.</summary>
        public object ResetCert()
        {
            using (var l_oConn = Open())
            {
                Subscriber(l_oConn);
                Exec(l_oConn, "UPDATE EBICSUSERS_DEM SET STATE=?, INITDATE=NULL WHERE VPNAME=? AND ALIAS=? AND USERID=?",
                    StateSuspended, EntityName, Alias, UserID);
            }
            return true;
        }

        /// <summary>New signature, authentication and encryption certificates for the subscriber, set on
        /// SigCert/AutCert/EncCert; Mode 0 also gives them to the subscriber at once, otherwise ChangeCntr does.</summary>
        public object GenNewCert(int Mode)
        {
            using (var l_oConn = Open())
            {
                Subscriber(l_oConn);
                string l_strCn = $"{UserID}.{Alias}".Trim();
                SigCert = MakeCert(l_oConn, "SIG_" + l_strCn, "CN=" + l_strCn + " SIG", 5);
                AutCert = MakeCert(l_oConn, "AUT_" + l_strCn, "CN=" + l_strCn + " AUT", 5);
                EncCert = MakeCert(l_oConn, "ENC_" + l_strCn, "CN=" + l_strCn + " ENC", 5);
            }
            if (Mode == 0) ChangeCntr(Mode);
            return true;
        }

        /// <summary>The initialisation letter (INI/HIA) of HostID/PartnerID/UserID, written as PDF to
        /// TempFileName: each certificate's name and SHA-256 hash.</summary>
        public object GenInitLetter()
        {
            if (string.IsNullOrEmpty(TempFileName)) throw new InvalidOperationException("TempFileName is not set");
            var l_lstLines = new List<string> { "EBICS initialisation letter", $"Host {HostID}, partner {PartnerID}, user {UserID}", $"Bank {EntityName}, service {ServiceName}, client {ClientName}", $"Date {DateTime.Now:yyyy-MM-dd HH:mm}" };
            using (var l_oConn = Open())
            {
                foreach (var l_oCert in new[] { ("Signature", SigCert), ("Authentication", AutCert), ("Encryption", EncCert) })
                {
                    string l_strLink = KeyVaultLink(l_oConn, l_oCert.Item2);
                    l_lstLines.Add($"{l_oCert.Item1} certificate {l_oCert.Item2}");
                    l_lstLines.Add("  SHA-256 " + l_strLink.Substring(l_strLink.IndexOf(";hash=", StringComparison.Ordinal) + 6));
                }
            }
            WritePdf(TempFileName, l_lstLines);
            return true;
        }

        /// <summary>Names of the certificates made from a template (NONE: all), as a certlist.</summary>
        public string GetCertListFromTemplate(Ebics_Key_Template Template)
        {
            var l_sb = new System.Text.StringBuilder("<certlist>");
            using (var l_oConn = Open())
            using (var l_oCmd = Cmd(l_oConn, "SELECT LINK FROM KEYVAULT WHERE LINK LIKE ? ORDER BY DATE_REC, LINK",
                Template == Ebics_Key_Template.NONE ? "PFX:%" : "PFX:" + Template + "-%"))
            using (var l_oRd = l_oCmd.ExecuteReader())
                while (l_oRd.Read())
                {
                    string l_strName = ((string)l_oRd[0]).Substring(4).Split(';')[0];
                    l_sb.Append("<item><certid>").Append(SecurityElement.Escape(l_strName)).Append("</certid></item>");
                }
            return l_sb.Append("</certlist>").ToString();
        }

        /// <summary>A new certificate from a template for the subject given; its name is returned.</summary>
        public string GenCertFromTemplate(string cn, string email, string o, string ou1, string ou2, string ou3, string locality,
            string state, string countrycode, string extrafields, int validityperiod, Ebics_Key_Template Template)
        {
            if (string.IsNullOrWhiteSpace(cn)) throw new ArgumentException("cn is empty");
            if (Template == Ebics_Key_Template.NONE) throw new ArgumentException("No key template");
            var l_lstDn = new List<string> { "CN=" + cn };
            foreach (var l_o in new[] { ("E", email), ("O", o), ("OU", ou1), ("OU", ou2), ("OU", ou3), ("L", locality), ("ST", state), ("C", countrycode) })
                if (!string.IsNullOrEmpty(l_o.Item2)) l_lstDn.Add(l_o.Item1 + "=" + l_o.Item2.Replace(",", "\\,"));
            if (!string.IsNullOrEmpty(extrafields)) l_lstDn.Add(extrafields);
            using (var l_oConn = Open())
                return MakeCert(l_oConn, Template.ToString(), string.Join(",", l_lstDn), validityperiod);
        }

        // ---------------------------------------------------------------- helpers
        /// <summary>The subscriber EntityName/Alias/UserID and its three certificate names.</summary>
        private string[] Subscriber(MySqlConnection p_oConn)
        {
            using (var l_oCmd = Cmd(p_oConn, "SELECT SIG_CERTIFICATE,AUT_CERTIFICATE,ENC_CERTIFICATE FROM EBICSUSERS_DEM WHERE VPNAME=? AND ALIAS=? AND USERID=?",
                EntityName, Alias, UserID))
            using (var l_oRd = l_oCmd.ExecuteReader())
            {
                if (!l_oRd.Read()) throw new Exception($"Unknown EBICS subscriber {UserID} ({Alias}) of {EntityName}");
                return Enumerable.Range(0, 3).Select(i => l_oRd.IsDBNull(i) ? "" : l_oRd.GetString(i).Trim()).ToArray();
            }
        }

        private static string KeyVaultLink(MySqlConnection p_oConn, string p_strCert)
        {
            if (string.IsNullOrWhiteSpace(p_strCert)) throw new Exception("Certificate missing");
            return Scalar(p_oConn, "SELECT LINK FROM KEYVAULT WHERE LINK LIKE ?", "PFX:" + p_strCert.Trim() + ";hash=%") as string
                ?? throw new Exception("Unknown certificate " + p_strCert);
        }

        /// <summary>Makes an RSA 2048 self-signed certificate valid p_iYears years, keeps it as PFX in the
        /// keys/ folder and in KEYVAULT, under the name p_strPrefix-&lt;number&gt;.</summary>
        private string MakeCert(MySqlConnection p_oConn, string p_strPrefix, string p_strDn, int p_iYears)
        {
            if (p_iYears < 1 || p_iYears > 5) throw new ArgumentException("Validity period must be 1 to 5 years");
            int l_iNo = Convert.ToInt32(Scalar(p_oConn, "SELECT COUNT(*) FROM KEYVAULT")) + 1;
            string l_strName = $"{p_strPrefix}-{l_iNo:D6}";
            var l_oRandom = new SecureRandom();
            var l_oGen = new RsaKeyPairGenerator();
            l_oGen.Init(new KeyGenerationParameters(l_oRandom, 2048));
            AsymmetricCipherKeyPair l_oKeys = l_oGen.GenerateKeyPair();
            var l_oName = new X509Name(p_strDn);
            DateTime l_dtFrom = DateTime.UtcNow.Date, l_dtTo = l_dtFrom.AddYears(p_iYears);
            var l_oBuilder = new X509V3CertificateGenerator();
            l_oBuilder.SetSerialNumber(BigInteger.ValueOf(l_iNo));
            l_oBuilder.SetIssuerDN(l_oName);
            l_oBuilder.SetSubjectDN(l_oName);
            l_oBuilder.SetNotBefore(l_dtFrom);
            l_oBuilder.SetNotAfter(l_dtTo);
            l_oBuilder.SetPublicKey(l_oKeys.Public);
            var l_oCert = l_oBuilder.Generate(new Asn1SignatureFactory("SHA256WITHRSA", l_oKeys.Private, l_oRandom));
            var l_oStore = new Pkcs12StoreBuilder().Build();
            l_oStore.SetKeyEntry(l_strName, new AsymmetricKeyEntry(l_oKeys.Private), new[] { new X509CertificateEntry(l_oCert) });
            using (var l_oOut = System.IO.File.Create(Path.Combine(Folder("keys"), l_strName + ".pfx")))
                l_oStore.Save(l_oOut, new char[0], l_oRandom);
            string l_strHash = Hex(DigestUtilities.CalculateDigest("SHA-256", l_oCert.GetEncoded()));
            Exec(p_oConn, "INSERT INTO KEYVAULT (LINK,DATE_REC,DATE_EXP) VALUES (?,?,?)", $"PFX:{l_strName};hash={l_strHash}", DateTime.Now, l_dtTo);
            return l_strName;
        }

        private static string Hex(byte[] p_a) => string.Concat(p_a.Select(b => b.ToString("X2")));
    }

    /// <summary>The class name the type library gives the EBICS server.</summary>
    public class EbicsClass : Ebics { }
}
