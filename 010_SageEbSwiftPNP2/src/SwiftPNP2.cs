using System;
using System.CodeDom.Compiler;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace Sage.Eb.SwiftPNP2
{
    [ComVisible(true)]
    public interface ISwiftPNP2
    {
        SwiftNetServiceType ServiceType { get; set; }
        SwiftNetProfilType ProfilType { get; set; }
        string LAULeft { get; set; }
        string LAURight { get; set; }
        string CpnFilename { get; set; }
        string ZipFilename { get; set; }
        bool NoZipOption { get; set; }
        string NoZipExtension { get; set; }

        bool ToXmlV2(
          string xmlValues,
          string OriginalFilename,
          string pnp2name);

        bool FromXmlV2(string XmlV2Filename, ref string nature);

        bool ExtractMessage(
          string xmlV2Filename,
          string outFilename);

        bool VerifFinLauSignature(string b6Hash, string FinFileName);

        bool VerifXmlv2LauSignature(string XmlV2Filename);

        string GetXmlValue(string item);

        string LastException { get; }
    }

    [ComVisible(true)]
    public class SwiftPNP2 : ISwiftPNP2
    {
        private string _LastException = "";

        private Hashtable _xml = new Hashtable();

        public SwiftNetServiceType ServiceType { get; set; }
        public SwiftNetProfilType ProfilType { get; set; }
        public string PNP2Name { get; set; }
        public string ZipFilename { get; set; }
        public string LAULeft { get; set; }
        public string LAURight { get; set; }
        public string CpnFilename { get; set; }
        public bool NoZipOption { get; set; }
        public string NoZipExtension { get; set; }

        public SwiftPNP2()
        {
            this.NoZipOption = false;
            this.NoZipExtension = "fa";
        }

        /// <summary>
        /// Récupère la valeur l'élément demandé après appel de la fonction FromXmlV2
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public string GetXmlValue(string item)
        {
            if (!this._xml.ContainsKey(item))
                return null;
            return this._xml[item] == null ? "" : this._xml[item].ToString();
        }

        /// <summary>
        /// Dernier message d'erreur listé
        /// </summary>
        public string LastException
        { get => this._LastException; }

        /// <summary>
        /// Génère les fichier au format SwiftNet V2 à partir des params et du fichier
        /// </summary>
        /// <param name="xmlValues">Paramètres du fichier</param>
        /// <param name="OriginalFilename">Fichier MT ou Batch à réduire</param>
        /// <param name="pnp2name">Nom du fichier PNP2</param>
        /// <returns></returns>
        public bool ToXmlV2(
          string xmlValues,
          string OriginalFilename,
          string pnp2name)
        {
            try
            {
                if (string.IsNullOrEmpty(OriginalFilename))
                    throw new InvalidDataException("No data file specified");
                SwiftPNP2Params swiftPnP2Params = new SwiftPNP2Params(xmlValues);
                if (this.ProfilType == SwiftNetProfilType.Sal2)
                {
                    if (string.IsNullOrEmpty(pnp2name))
                        throw new InvalidDataException("No filename specified");
                }
                else
                    pnp2name = this.GetRootName(this.ServiceType, swiftPnP2Params.GetValue("SenderBIC"));
                string basePath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(OriginalFilename)), pnp2name);
                string xmlPath = basePath + ".xml";
                string destFile;
                if (this.NoZipOption)
                {
                    this.NoZipExtension = this.ServiceType == SwiftNetServiceType.Fin ? "fin" : "fa";
                    if (this.ProfilType == SwiftNetProfilType.Sal2)
                        destFile = basePath + "." + this.NoZipExtension;
                    else
                        destFile = basePath + ".dat." + this.NoZipExtension;
                    this.CpnFilename = destFile;
                }
                else
                    destFile = basePath + ".cpn";
                bool mtExtracted = false;
                if (this.ServiceType == SwiftNetServiceType.Fin)
                {
                    string format = swiftPnP2Params.GetValue("Format");
                    if (string.IsNullOrEmpty(format))
                    {
                        format = "MT";
                        swiftPnP2Params.SetValue("Format", format);
                    }
                    if (format.ToUpper() == "MT")
                    {
                        string path = basePath + ".mt";

                        mtExtracted = ExtractMessageFromFIN(OriginalFilename, path, swiftPnP2Params);

                    }
                }
                SwiftPNP2ContentWriter contentWriter = null;
                if (this.ProfilType == SwiftNetProfilType.Sal2)
                    contentWriter = new SwiftPNP2ContentWriter(this.ServiceType, this.ProfilType, swiftPnP2Params, OriginalFilename, pnp2name);
                else
                    contentWriter = new SwiftPNP2ContentWriter(this.ServiceType, this.ProfilType, swiftPnP2Params, OriginalFilename, pnp2name + ".dat");
                string xml = contentWriter.GetXml();
                File.WriteAllText(xmlPath, xml);
                if (this.ServiceType == SwiftNetServiceType.Fin)
                {
                    if (mtExtracted)
                    {
                        string xmlFilename = basePath + ".mt";

                        this.AppendBase64DataToCpn(xmlFilename, xmlPath);

                        File.Delete(xmlFilename);
                    }
                    else
                        this.AppendBase64DataToCpn(OriginalFilename, xmlPath);
                }
                Signature.Compute(this.LAULeft, this.LAURight, xmlPath, destFile);
                File.Delete(xmlPath);
                if (this.NoZipOption)
                {
                    if (this.ProfilType == SwiftNetProfilType.Sal2)
                        this.ZipFilename = pnp2name;
                    else
                        this.ZipFilename = pnp2name + ".dat";
                }
                else
                {
                    this.ZipFilename = basePath + ".zip";
                    using (ZipStorer zip = ZipStorer.Create(this.ZipFilename, ""))
                    {
                        if (this.ServiceType == SwiftNetServiceType.FileAct)
                            zip.AddFile(ZipStorer.Compression.Deflate, OriginalFilename, pnp2name + ".dat", "");
                        zip.AddFile(ZipStorer.Compression.Deflate, destFile, pnp2name + ".cpn", "");
                        File.Delete(destFile);
                    }
                }
            }
            catch (Exception ex)
            {
                this._LastException = ex.Message;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Opens an existing Swift PNP2 xmlV2 file and reads its values
        /// </summary>
        /// <param name="XmlV2Filename"></param>
        /// <param name="nature"></param>
        /// <returns></returns>          
        public bool FromXmlV2(string XmlV2Filename, ref string nature)
        {
            string path = null;
            this._xml.Clear();
            try
            {
                path = Path.GetTempFileName();
                this.ParseCpnFile(XmlV2Filename, path);
                SwiftPNP2ContentReader contentReader = new SwiftPNP2ContentReader();

                contentReader.LoadXml(path);
                nature = contentReader.Nature;
                this._xml.Add("Status", contentReader.Status);
                this._xml.Add("SenderReference", contentReader.SenderReference);
                this._xml.Add("FileFormat", contentReader.FileFormat);
                this._xml.Add("SenderBIC", contentReader.SenderBIC);
                this._xml.Add("ReceiverBIC", contentReader.ReceiverBIC);
                this._xml.Add("UserReference", contentReader.UserReference);
            }
            catch (Exception ex)
            {
                this._LastException = ex.ToString();
                return false;
            }
            finally
            {
                File.Delete(path);
            }
            return true;
        }

        public bool ExtractMessage(string xmlV2Filename, string outFilename)
        {
            return true;
        }

        public bool VerifFinLauSignature(string b6Hash, string FinFileName)
        {
            try
            {
                Signature.VerifyFinLau(this.LAULeft, b6Hash, FinFileName);
            }
            catch (Exception ex)
            {
                this._LastException = ex.ToString();
                return false;
            }
            return true;
        }

        public bool VerifXmlv2LauSignature(string XmlV2Filename)
        {
            try
            {
                Signature.VerifyXmlV2Lau(this.LAULeft, XmlV2Filename);
            }
            catch (Exception ex)
            {
                this._LastException = ex.ToString();
                return false;
            }
            return true;
        }

        private void ParseCpnFile(string filenameCpn, string xmlFilename)
        {
            byte[] header = new byte[31];
            using (FileStream input = new FileStream(filenameCpn, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                using (BinaryReader binaryReader = new BinaryReader(input))
                {
                    int length = binaryReader.Read(header, 0, 31);
                    if (length != 31)
                        throw new Exception("invalid file: header length too small");
                    new PreDataPDU(header);
                    byte[] buffer = new byte[16384];
                    using (FileStream output = new FileStream(xmlFilename, FileMode.Create))
                    {
                        while ((length = binaryReader.Read(buffer, 0, buffer.Length)) > 0)
                            output.Write(buffer, 0, length);
                    }
                }
            }
        }

        private void GetPropertiesFromName(string filename)
        {
            this.PNP2Name = Path.GetFileNameWithoutExtension(filename);
            string[] nameParts = this.PNP2Name.Split('_');
            if (nameParts.Length != 4)
                throw new Exception("Règle de nommage de fichier PNP2 non respecté");
            this.ServiceType = !(nameParts[0] == "FIN") ? SwiftNetServiceType.FileAct : SwiftNetServiceType.Fin;
        }

        private string Decompress()
        {
            string xmlPath = null;
            using (ZipStorer zip = ZipStorer.Open(this.ZipFilename, FileAccess.Read))
            {
                List<ZipStorer.ZipFileEntry> zipFileEntryList = zip.ReadCentralDir();
                string folder = Path.GetTempPath();
                bool isFirst = true;
                foreach (ZipStorer.ZipFileEntry entry in zipFileEntryList)
                {
                    if (entry.FilenameInZip.Contains(".cpn") || entry.FilenameInZip.Contains(".dat"))
                    {
                        if (isFirst)
                        {
                            this.GetPropertiesFromName(entry.FilenameInZip);
                            folder = Path.Combine(folder, this.PNP2Name);
                            isFirst = false;
                        }
                        string destFile = Path.Combine(folder, entry.FilenameInZip);
                        zip.ExtractFile(entry, destFile);
                        if (Path.GetExtension(entry.FilenameInZip) == ".cpn")
                        {
                            xmlPath = Path.Combine(folder, this.PNP2Name + ".xml");
                            this.ParseCpnFile(destFile, xmlPath);
                        }
                    }
                }
                zip.Close();
            }
            return xmlPath;
        }

        private string GetUTCDate()
        {
            DateTime utcNow = DateTime.UtcNow;
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendFormat("{0}{1}{2}", utcNow.ToString("yy"), utcNow.DayOfYear.ToString("D3"), utcNow.ToString("hhmmss"));
            return stringBuilder.ToString();
        }

        private string GetRootName(SwiftNetServiceType messageType, string senderBic)
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendFormat("{0}_{1}_{2}_{3}{4}", (messageType == SwiftNetServiceType.Fin ? "FIN" : "FAT"), senderBic, "", this.GetUTCDate(), new Random().Next(10000, 99999));
            return stringBuilder.ToString().ToUpper();
        }

        /// <summary>
        /// Extract a base64 binary data from a SAG xmlV2 file to a binary one.
        /// </summary>
        /// <param name="xmlFilename">.xml filename data to parse</param>
        /// <returns>Always 0</returns>
        private int ExtractFinBase64Body(string xmlFilename)
        {
            int retVal = 0;
            int buffer_size = 16384;

            string destFilename = Path.GetFileNameWithoutExtension(xmlFilename) + ".dat";
            string folder = Path.GetDirectoryName(xmlFilename);
            
            using (FileStream fsSrc = new FileStream(xmlFilename, FileMode.Open, FileAccess.Read, FileShare.Read)) //original file
            using (FileStream fsDst = new FileStream(Path.Combine(folder, destFilename), FileMode.Create))
            {
                if (fsSrc != null)
                {
                    byte[] buffer = new byte[buffer_size];
                    char[] tag = { 'B', 'O', 'D', 'Y', '>' };

                    fsSrc.Position = 0;
                    int nRead = -1;
                    bool found = false;

                    while (!found && fsSrc.Position < fsSrc.Length)
                    {

                        // tries to parse tag
                        int ich = fsSrc.ReadByte();
                        int w = 0;

                        for (; w < tag.Length; w++)
                        {
                            if (tag[w] != Char.ToUpperInvariant(Convert.ToChar(ich)))
                            {
                                break;
                            }
                            ich = fsSrc.ReadByte();
                        }
                        if (w == tag.Length)
                        {
                            found = true;
                        }
                    }

                    if (found)
                    {
                        string gutsContent = string.Empty;
                        fsSrc.Seek(-1, SeekOrigin.Current);

                        // keeps this position to update source stream at the end.
                        long loseStreamPosition = fsSrc.Position;
                        int posEnd = 0;

                        while ((nRead = fsSrc.Read(buffer, 0, buffer_size)) > 0)
                        {
                            // searches the '<' character beginning the end tag
                            int indexOfEndTag = Array.IndexOf(buffer, (byte)'<');
                            byte[] decoded;
                            if (indexOfEndTag >= 0)
                            {
                                posEnd = indexOfEndTag;
                                byte[] trailerBuffer = new byte[buffer_size];
                                gutsContent = Encoding.UTF8.GetString(buffer, indexOfEndTag, nRead - indexOfEndTag);

                                while ((nRead = fsSrc.Read(trailerBuffer, 0, buffer_size)) > 0)
                                {
                                    gutsContent += Encoding.UTF8.GetString(trailerBuffer, 0, nRead);
                                }
                            }
                            else
                            {
                                posEnd = nRead;
                            }

                            // decodes and saves to new binary file
                            decoded = Convert.FromBase64String(Encoding.ASCII.GetString(buffer, 0, posEnd));

                            fsDst.Write(decoded, 0, decoded.Length);
                            fsDst.Flush();
                        }

                        fsDst.Close();

                        // removes the base64 body
                        fsSrc.SetLength(loseStreamPosition);

                        byte[] trailerDatas = Encoding.UTF8.GetBytes(gutsContent);
                        fsSrc.Write(trailerDatas, 0, trailerDatas.Length);

                        fsSrc.Flush();
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Extract source MT from a SAG Fin body file to a plain file.
        /// </summary>
        /// <param name="srcFile">Source file name where we extract the MT</param>
        /// <param name="destFile">Filename where to save the read MT</param>
        private bool ExtractMessageFromFIN(string srcFile, string destFile, SwiftPNP2Params p)
        {
            bool hasMessage = false;

            // loads file content
            var finFileDatas = File.ReadAllText(srcFile, Encoding.Default);

            // matches the beginning of every block
            Regex r = new Regex(@"\{([\d]+):");

            int offset = 0;

            var m = r.Match(finFileDatas, offset);

            while (m.Success)
            {
                // be sure it's a header block (block 3 aka '3')
                if (m.Groups[1].Value == "3")
                {
                    Regex r2 = new Regex(@"\}\}");

                    offset = m.Index + m.Length;

                    m = r2.Match(finFileDatas, offset);

                    if (m.Success)
                    {
                        string blockDatas = finFileDatas.Substring(offset, m.Index - offset + 1);
                        offset = m.Index + m.Length;

                        // decodes subblocks of block 3.

                        Regex r3 = new Regex(@"\{([\d]+):([^\}]+)\}");

                        int offset2 = 0;

                        m = r3.Match(blockDatas, offset2);

                        while (m.Success)
                        {
                            // only retrieves the block '108' : User Reference

                            if (m.Groups[1].Value == "108")
                            {
                                string userReference = m.Groups[2].Value;
                                if (userReference != string.Empty)
                                    p.SetValue("UserReference", userReference);
                            }
                            offset2 = m.Index + m.Length;
                            m = r3.Match(blockDatas, offset2);
                        }
                    }
                }
                else if (m.Groups[1].Value == "4")
                {
                    // begins to extract the plain MT into new file
                    offset = m.Index + m.Length;

                    Regex r4 = new Regex(@"\r\n-\}");

                    m = r4.Match(finFileDatas, offset);

                    if (m.Success)
                    {
                        File.WriteAllText(destFile, finFileDatas.Substring(offset, m.Index - offset), Encoding.Default);
                        hasMessage = true;
                    }
                }
                else
                    offset = m.Index + m.Length;

                m = r.Match(finFileDatas, offset);
            }

            return hasMessage;
        }

        /// <summary>
        /// Construit le fichier cpn en ajoutant le binaire encodé à base64 comme 
        /// le client Alliance avec un NoZip
        /// </summary>
        /// <param name="srcFile">Fichier binaire à insérer dans le cpn</param>
        /// <param name="destFile">Fichier xml dans lequel ecrire les données binaires</param>
        /// <returns>Longueur des données base64 écrites</returns>
        private int AppendBase64DataToCpn(string srcFile, string destFile)
        {
            int retVal = 0;
            int buffer_size = 49152;

            using (FileStream fsSrc = new FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read))
            using (FileStream fsDst = new FileStream(destFile, FileMode.Open))
            {
                if (fsDst != null)
                {
                    byte[] buffer = new byte[buffer_size];
                    char[] tag = { '<', '/', 'H', 'E', 'A', 'D', 'E', 'R', '>' };

                    fsSrc.Position = 0;
                    int nRead = -1;
                    bool found = false;

                    while (!found && fsDst.Position < fsDst.Length)
                    {
                        // tries to parse <tag> tag
                        int ich = fsDst.ReadByte();

                        int w = 0;
                        for (; w < tag.Length; w++)
                        {
                            if (tag[w] != Char.ToUpperInvariant(Convert.ToChar(ich)))
                                break;
                            ich = fsDst.ReadByte();
                        }
                        if (w == tag.Length)
                        {
                            found = true;
                        }
                    }

                    byte[] line = System.Text.Encoding.UTF8.GetBytes("\r\n<Body>");
                    fsDst.Write(line, 0, line.Length);

                    fsDst.Flush();

                    while ((nRead = fsSrc.Read(buffer, 0, buffer_size)) > 0)
                    {
                        string s = Convert.ToBase64String(buffer, 0, nRead);
                        retVal += s.Length;
                        byte[] b = Encoding.UTF8.GetBytes(s);

                        fsDst.Write(b, 0, b.Length);

                        fsDst.Flush();
                    }

                    byte[] endTag = Encoding.UTF8.GetBytes("</Body>\r\n</DataPDU>");

                    fsDst.Write(endTag, 0, endTag.Length);
                    fsDst.Flush();

                    fsDst.Close();
                }
            }

            return retVal;
        }
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum ChecksumResult
    {
        Success,
        Failed,
    }

    public enum FileAccessWrite
    {
        WriteAndClose,
        WriteAndStayOpen,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum FileDigestAlgorithm
    {
        [XmlEnum("SHA-1")]
        SHA1,
        [XmlEnum("SHA-256")]
        SHA256,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum HistoryIntvCategory
    {
        TransmissionReport,
        DeliveryReport,
        TransmissionResponse,
        Security,
        Routing,
        MesgAsTransmitted,
        MesgAsReceived,
        MesgModified,
        Other,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum IntvCategory
    {
        TransmissionReport,
        DeliveryReport,
        TransmissionResponse,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0", IncludeInSchema = false)]
    [ComVisible(false)]
    public enum ItemChoiceType
    {
        BIC12,
        DN,
        Nickname,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0", IncludeInSchema = false)]
    [ComVisible(false)]
    public enum ItemsChoiceType
    {
        PDE,
        PDM,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum MACPACResult
    {
        Success,
        SuccessFuture,
        SuccessOld,
        Bypassed,
        NoKey,
        Failed,
        InvalidDigest,
        InvalidSignerDN,
        InvalidCertPolicyID,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum MessageContext
    {
        Original,
        Copy,
        Report,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum MessageCreator
    {
        ApplicationInterface,
        SWIFTNetInterface,
        FINInterface,
        Workstation,
        Messenger,
        Other,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum MessageFields
    {
        NoOriginal,
        MinimumInfo,
        HeaderOnly,
        HeaderAndBody,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum MessageNature
    {
        Financial,
        Text,
        Network,
        Security,
        Service,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum NRType
    {
        SvcOpt,
        SvcMand,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum Network
    {
        Application,
        SWIFTNet,
        FIN,
        Other,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum NetworkDeliveryStatus
    {
        NetworkAcked,
        NetworkNacked,
        NetworkRejectedLocally,
        NetworkAborted,
        NetworkTimedOut,
        NetworkWaitingAck,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum Priority
    {
        Normal,
        Urgent,
        System,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum RMAResult
    {
        Success,
        Bypassed,
        NoRecord,
        NotEnabled,
        InvalidPeriod,
        Unauthorised,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum ReceiverDeliveryStatus
    {
        RcvDelivered,
        RcvAborted,
        RcvDelayedNak,
        RcvFCPReleased,
        RcvOverdue,
        RcvUnknown,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum ReportingApplication
    {
        ApplicationInterface,
        SWIFTNetInterface,
        FINInterface,
        TrafficReconciliation,
        Other,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum RoutingFunction
    {
        Route,
        DisposeToRoutingStep,
        DisposeToRoutingPoint,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum RoutingStep
    {
        Verify,
        Authorise,
        Modify,
        ReadyToSend,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum SessionDirection
    {
        ToMessagePartner,
        FromMessagePartner,
        ToAndFromMessagePartner,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum SignatureResult
    {
        Success,
        Bypassed,
        Failed,
    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum SubFormat
    {
        Input,
        Output,
    }

    [ComVisible(true)]
    public enum SwiftNetServiceType
    {
        Fin,
        FileAct,

    }

    [ComVisible(true)]
    public enum SwiftNetProfilType
    {
        Sal2,
        EuroInformation,
        Bred,

    }

    [GeneratedCode("xsd", "4.0.30319.17929")]
    [Serializable]
    [XmlType(Namespace = "urn:swift:saa:xsd:saa.2.0")]
    [ComVisible(false)]
    public enum ValidationLevel
    {
        None,
        Minimum,
        Intermediate,
        Maximum,
    }
}
