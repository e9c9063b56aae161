/*
 * Builds an HTML e-mail as a MIME file from state gathered over several calls. Recipients,
 * attachments, {key} placeholder values and an optional signing certificate are staged first.
 * CreateHtmlFormattedBody then loads a template, embeds local images as linked resources, fills
 * placeholders, assembles a MailMessage, converts it to a MimeKit message, signs it with S/MIME
 * when a certificate was chosen, and writes it to disk. The recipient, attachment and metadata
 * collections are emptied after each build, whether it succeeds or fails, but the signing
 * certificate stays set. FileHelper picks the text encoding of template files.
 */
using MimeKit;
using MimeKit.Cryptography;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;
using System.Net.Mime;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace MailContentHelper
{
    /// <summary>
    /// The Add methods stage data that CreateHtmlFormattedBody then consumes.
    /// </summary>
    [ComVisible(true)]
    public interface IMailContent
    {
        void AddTo(string TO);
        void AddCC(string CC);
        void AddBcc(string Bcc);
        void AddAttachment(string filename, string name);
        void AddAttachmentFromBase64tring(string content, string name);

        void AddMetaData(string key, string value);
        void AddCmsSigner(UInt64 _X509StoreHandle, string name);
        void CreateHtmlFormattedBody(string mailTemplate, string from, string subject, string filename);
    }

    [ComVisible(true)]
    public class MailContent : IMailContent
    {
        /// <summary>
        /// Placeholder values keyed by name; each key matches the text {key} in the HTML body.
        /// </summary>
        Dictionary<string, string> m_metaData;
        List<Attachment> m_Attachments;
        MailAddressCollection m_TO;
        MailAddressCollection m_CC;
        MailAddressCollection m_Bcc;
        /// <summary>
        /// Null until AddCmsSigner finds a certificate; it is not reset after a build, so later
        /// messages are signed with it too.
        /// </summary>
        X509Certificate2 m_CmsSigner;


        public MailContent(){
            m_CmsSigner = null;
            m_metaData = new Dictionary<string, string>();
            m_Attachments = new List<Attachment>();
            m_TO = new MailAddressCollection();
            m_CC = new MailAddressCollection();
            m_Bcc = new MailAddressCollection();
        }

        
        /// <summary>
        /// MailAddressCollection.Add parses the string, so a comma-separated list adds several
        /// addresses; a malformed or empty address throws and is rethrown as ApplicationException.
        /// </summary>
        public void AddTo(string TO)
        {
            try
            {
                m_TO.Add(TO);

            }
            catch (Exception e)
            {
                RaiseComException(e);
            }
        }


        /// <summary>
        /// Same parsing and error handling as AddTo.
        /// </summary>
        public void AddCC(string CC)
        {
            try
            {
                m_CC.Add(CC);

            }
            catch (Exception e)
            {
                RaiseComException(e);
            }

        }

        public void AddBcc(string Bcc)
        {
            try
            {
                m_Bcc.Add(Bcc);

            }
            catch (Exception e)
            {
                RaiseComException(e);
            }

          
        }


        /// <summary>
        /// The file is read fully into memory now, so later changes to it do not affect the
        /// message. The MIME type comes from the display name's extension, not from the source
        /// path: "report.pdf" gives application/pdf.
        /// </summary>
        public void AddAttachment(string filename, string name)
        {
            try
            {
                String mime = MimeMapping.GetMimeMapping(name);
                Attachment attachment= new System.Net.Mail.Attachment(new MemoryStream(File.ReadAllBytes(filename)), name, mime);

                m_Attachments.Add(attachment);

            }
            catch (Exception e)
            {
                RaiseComException(e);
            }

        }



        /// <summary>
        /// Works like AddAttachment, but the bytes come from Base64 text; invalid Base64 throws
        /// FormatException, which is rethrown as ApplicationException.
        /// </summary>
        public void AddAttachmentFromBase64tring(string content, string name)
        {
            try
            {
                String mime = MimeMapping.GetMimeMapping(name);
                Attachment attachment = new Attachment(new MemoryStream(Convert.FromBase64String(content)), name, mime);

                m_Attachments.Add(attachment);

            }
            catch (Exception e)
            {
                RaiseComException(e);
            }
        }



        /// <summary>
        /// Dictionary.Add rejects a key that is already present, so adding the same placeholder
        /// twice fails; keys read from a JSON template also pass through here.
        /// </summary>
        public  void AddMetaData(string key, string value)
        {
            try
            {
                m_metaData.Add(key, value);

            }
            catch (Exception e)
            {

                 RaiseComException(e);
            }

        }


        /// <summary>
        /// Accepts two forms of name. "subject;hash=HEX" looks the certificate up by SHA-1
        /// thumbprint through CryptoAPI; any other name is looked up by subject name through
        /// X509Store. If nothing is found, the previous signer is kept. There is no try/catch here,
        /// so errors reach the caller unwrapped.
        /// </summary>
        public void AddCmsSigner(UInt64 X509StoreHandle, string name)
        {
            string [] subject = name.Split(new string[] { @";hash=" }, StringSplitOptions.None);

            // Exactly one ";hash=" separator selects thumbprint lookup, and the subject part
            // before it is then ignored; a name with two separators falls through to the
            // subject-name search.
            if (subject.Length == 2)
            {
                string thumbprint = subject[1];

                IntPtr certContext = IntPtr.Zero;
                MSCryptoApi.CRYPTOAPI_BLOB blob = new MSCryptoApi.CRYPTOAPI_BLOB();
                // Two hex digits make one byte: "AB01" gives {0xAB, 0x01}. With an odd length the
                // last digit is dropped, and a non-hex pair makes Byte.Parse throw.
                int length = thumbprint.Length / 2;
                byte[] thumbprintBytes = new byte[length];

                for (int i = 0; i < length; i++)
                {
                    String digit = thumbprint.Substring(i * 2, 2);
                    thumbprintBytes[i] = Byte.Parse(digit, System.Globalization.NumberStyles.HexNumber);
                }

                // The thumbprint bytes are placed in unmanaged memory for the blob the native
                // search reads; that memory is freed right after the call.
                blob.pbData = Marshal.AllocHGlobal(length);
                Marshal.Copy(thumbprintBytes, 0, blob.pbData, length);
                blob.cbData = length;

                // Passing a zero previous context asks for the first matching certificate in the
                // store.
                certContext = MSCryptoApi.CertFindCertificateInStore(new IntPtr((long)X509StoreHandle), 
                    MSCryptoApi.X509_ASN_ENCODING | MSCryptoApi.PKCS_7_ASN_ENCODING, 0,
                    MSCryptoApi.CERT_FIND_SHA1_HASH, ref blob, certContext);

                Marshal.FreeHGlobal(blob.pbData);

                if (certContext != IntPtr.Zero)
                {
                    // The certificate is taken from the context before the context is released.
                    m_CmsSigner = MSCryptoApi.CertificateOfContext(certContext);
                    MSCryptoApi.CertFreeCertificateContext(certContext);
                }
            }
            else
            {

                // The store wraps the caller's native handle; Find with validOnly false also
                // returns expired or untrusted certificates.
                X509Store CERTStore = new X509Store(new IntPtr((long)X509StoreHandle));
                X509Certificate2Collection certCollection = null;
                certCollection = CERTStore.Certificates.Find(X509FindType.FindBySubjectName, name, false);

                CERTStore.Close();

                // Only a unique match is used; zero or several matches leave the signer as it was.
                if (certCollection.Count == 1)
                {
                    m_CmsSigner = certCollection[0];
                }
            }
        }



        /// <summary>
        /// The template chooses the HTML source and the folder that relative image paths resolve
        /// against. An empty template gives a built-in page and the temp folder. A .json file (any
        /// letter case) supplies metadata plus the name of an HTML file. Any other file is itself
        /// the HTML.
        /// </summary>
        public void CreateHtmlFormattedBody(string mailTemplate, string from, string subject, string filename)
        {
            try
            {
                string htmlbody;
                string directoryName;
                Encoding encoding = null;

                if(string.IsNullOrEmpty(mailTemplate))
                {
                    encoding = Encoding.UTF8;
                    // The {body} text stays literal unless metadata named "body" was added.
                    htmlbody = "<html>\r\n<head>\r\n</head>\r\n<body>\r\n<pre>{body}</pre>\r\n</body>\r\n</html>";
                    directoryName = Path.GetTempPath();
                }
                else if (Path.GetExtension(mailTemplate).ToLower() == ".json")
                {
                   

                    string mailTemplateDir = Path.GetDirectoryName(mailTemplate);
                    string htmlbodyFilename = "";
                    // The JSON must be a top-level object, or the cast fails. Every key except
                    // "htmlbody" becomes metadata, so a key already added by AddMetaData throws.
                    // String values are taken raw, other values as JSON text.
                    dynamic jsonMetaData = JsonConvert.DeserializeObject(File.ReadAllText(mailTemplate));
                    foreach (KeyValuePair<string, JToken> mailMetaData in (JObject)jsonMetaData)
                    {
                        if(mailMetaData.Key != "htmlbody")
                        {
                            AddMetaData(mailMetaData.Key, mailMetaData.Value.ToString());
                        }
                        else
                        {
                            htmlbodyFilename = mailMetaData.Value.ToString();
                        }
                    }

                    // htmlbody is relative to the JSON file's folder; an absolute path replaces
                    // that folder in Path.Combine.
                    string mailTemplateHtmlBody = Path.Combine(mailTemplateDir, htmlbodyFilename);
                    // A null result means no candidate encoding decoded the file, so the build
                    // stops.
                    encoding = FileHelper.GetEncoding(mailTemplateHtmlBody);
                    if (encoding == null)
                        throw new Exception("File encoding not supported");

                    htmlbody = File.ReadAllText(mailTemplateHtmlBody, encoding);
                    directoryName = Path.GetDirectoryName(mailTemplateHtmlBody);

                }
                else
                {
                    encoding = FileHelper.GetEncoding(mailTemplate);
                    if (encoding == null)
                        throw new Exception("File encoding not supported");

                    htmlbody = File.ReadAllText(mailTemplate, encoding);
                    directoryName = Path.GetDirectoryName(mailTemplate);
                }

  
                using (MailMessage message = new MailMessage())
                {
                    // new MailAddress throws on a malformed sender, which ends the build before
                    // anything is written.
                    message.From = new MailAddress(from);
                    foreach (MailAddress mailAddress in m_TO)
                    {
                        message.To.Add(mailAddress);

                    }

                    foreach (MailAddress mailAddress in m_CC)
                    {
                        message.CC.Add(mailAddress);
                    }

                    foreach (MailAddress mailAddress in m_Bcc)
                    {
                        message.Bcc.Add(mailAddress);
                    }



                    message.Subject = subject;
                    // The HTML is added as an alternate view rather than as Body, so the view can
                    // carry the embedded images as linked resources.
                    message.IsBodyHtml = true;

                    message.AlternateViews.Add(CreateHtmlView(htmlbody, encoding, directoryName));


                    foreach (Attachment attachment in m_Attachments)
                    {
                        message.Attachments.Add(attachment);

                    }

                    // MimeKit turns the message into its own model, so the signing below works on
                    // MimeKit entities.
                    MimeMessage mimeMessage = MimeMessage.CreateFromMailMessage(message);

                    if (m_CmsSigner != null)
                    {
                        // Registers the Windows certificate-store S/MIME context as MimeKit's
                        // default before one is created.
                        CryptographyContext.Register(typeof(WindowsSecureMimeContext));

                        using (var wincontext = new WindowsSecureMimeContext())
                        {

                            // The cast requires a CryptoAPI RSA key; any other private key type
                            // throws and the build fails.
                            var rsa = (RSACryptoServiceProvider)m_CmsSigner.PrivateKey;
                            CspKeyContainerInfo info = rsa.CspKeyContainerInfo;

                            // For keys held by these older RSA providers, the same key container
                            // is reopened under provider type 24, so the key can produce the
                            // SHA-256 signature requested below. Keys from other providers are
                            // used as they are.
                            if (info.ProviderName == "Microsoft Base Cryptographic Provider v1.0"
                                               || info.ProviderName == "Microsoft Enhanced Cryptographic Provider v1.0"
                                               || info.ProviderName == "Microsoft RSA Signature Cryptographic Provider"
                                               || info.ProviderName == "Microsoft Strong Cryptographic Provider")
                            {
                                using (var aes = new RSACryptoServiceProvider())
                                {
                                    var cp = new CspParameters
                                    {
                                        ProviderType = 24, // PROV_RSA_AES
                                        ProviderName = "Microsoft Enhanced RSA and AES Cryptographic Provider",
                                        KeyContainerName = info.KeyContainerName,
                                        KeyNumber = (int)info.KeyNumber
                                    };

                                    if (info.MachineKeyStore)
                                        cp.Flags = CspProviderFlags.UseMachineKeyStore;

                                    // UseExistingKey makes the open fail, instead of creating a
                                    // new key, when the container is missing; the machine-store
                                    // flag keeps the lookup in the same store as the original key.
                                    cp.Flags |= CspProviderFlags.UseExistingKey;

                                    rsa = new RSACryptoServiceProvider(cp);
                                    m_CmsSigner.PrivateKey = rsa;
                                }
                            }

                            // IssuerAndSerialNumber identifies the signer certificate in the
                            // signature by its issuer and serial number.
                            var cmsSigners = new CmsSigner(m_CmsSigner, SubjectIdentifierType.IssuerAndSerialNumber);

                            cmsSigners.DigestAlgorithm = MimeKit.Cryptography.DigestAlgorithm.Sha256;
           
                            // Replaces the body with an application/pkcs7-mime signed part that
                            // wraps the original content, so the headers set above stay outside
                            // it.
                            mimeMessage.Body = ApplicationPkcs7Mime.Sign(wincontext, cmsSigners, mimeMessage.Body);
                            
                        }
                    }


                    // Writing happens only after signing, so the file holds the final message; a
                    // failure before this point writes no file in this call.
                    mimeMessage.WriteTo(filename);
                }
            }
            catch (Exception e)
            {
                // Any failure, including ones already wrapped by AddMetaData, is wrapped once more
                // here.
                RaiseComException(e);
            }
            finally
            {
                // Runs on success and failure alike, so each build starts with empty recipients,
                // attachments and metadata; m_CmsSigner is left set.
                m_Attachments.Clear();
                m_metaData.Clear();
                m_TO.Clear();
                m_CC.Clear();
                m_Bcc.Clear();
            }

        }


        /// <summary>
        /// Plain text replacement in dictionary order: with name=Ann, "Hi {name}" becomes "Hi Ann".
        /// A value that itself contains a {key} is replaced again only if that key comes later in
        /// the order.
        /// </summary>
        private void ReplaceMetaData( ref string source)
        {
            foreach (var metaData in m_metaData)
            {
                source = source.Replace("{" + metaData.Key + "}", metaData.Value);
            }
        }


        /// <summary>
        /// Images are embedded before placeholders are filled, so an img tag that arrives through a
        /// metadata value stays unembedded. Each local image file gets a new GUID content id, and
        /// its src is rewritten: src="logo.png" becomes src='cid:&lt;guid&gt;'.
        /// </summary>
        private AlternateView CreateHtmlView(string htmlBody, Encoding encoding, string directoryName)
        {
            var ImgSrcList = new List<string>();
            // The pattern needs a space or quote right after the src value, so an unquoted src
            // followed directly by '>' is not found.
            searchImgSrc(htmlBody, "<img[^>]*?src\\s*=\\s*[\"']?([^\"' >]+?)[ \"'][^>]*?>", ref ImgSrcList);

            List<LinkedResource> imgList = new List<LinkedResource>();
            foreach (var imgSrc in ImgSrcList)
            {
                // Decoding turns "my%20logo.png" into "my logo.png"; a src that is not an existing
                // file, such as a web URL, is left unchanged.
                var imgFile = System.IO.Path.Combine(directoryName, HttpUtility.UrlDecode(imgSrc));

                if (File.Exists(imgFile))
                {
                    string contentId = Guid.NewGuid().ToString();
                    string mime = MimeMapping.GetMimeMapping(imgFile);
                    LinkedResource imgResource = new LinkedResource(imgFile, mime);
                    imgResource.ContentId = contentId;
                    imgResource.TransferEncoding = TransferEncoding.Base64;
                    imgList.Add(imgResource);
                    // Only quoted src attributes are rewritten, and every occurrence of the same
                    // src is rewritten at once. A repeated src still adds another LinkedResource
                    // on its second pass.
                    htmlBody = Regex.Replace(htmlBody, "src\\s*=\\s*[\"']" + Regex.Escape(imgSrc) + "[\"']", "src='cid:" + imgResource.ContentId + "'");
                }
            }

            ReplaceMetaData(ref htmlBody);
            AlternateView htmlView = AlternateView.CreateAlternateViewFromString(htmlBody, encoding, "text/html");
            foreach (var img in imgList) 
                htmlView.LinkedResources.Add(img);
          
            return htmlView;
        }



        /// <summary>
        /// Collects capture group 1 of every match in document order, case-insensitively and with
        /// '.' matching newlines, and appends each one to the caller's list.
        /// </summary>
        private void searchImgSrc(string htmlBody, string regexp, ref List<String> ImgSrcList)
        {
            MatchCollection matches = Regex.Matches(htmlBody, regexp,
                RegexOptions.Singleline | RegexOptions.IgnoreCase);
            foreach (Match m in matches)
            {
                string href = m.Groups[1].Value;
                ImgSrcList.Add(href);
            }
        }


        /// <summary>
        /// Only the message and the original's inner exception are kept; the original exception's
        /// type and stack trace are not carried into the ApplicationException.
        /// </summary>
        private void RaiseComException(Exception e)
        {
            var ex = new ApplicationException(e.Message, e.InnerException);
            throw ex;
        }


        public class FileHelper
        {
            /// <summary>
            /// Tries a byte order mark first, then a strict whole-file decode as UTF-8, ISO-8859-1
            /// and Windows-1252, in that order. It returns the first that succeeds, or null. A pure
            /// ASCII file therefore comes back as UTF-8. A missing file throws from the BOM step
            /// rather than returning null.
            /// </summary>
            public static Encoding GetEncoding(string filename)
            {

                // Read the BOM
                Encoding encoding = GetEncodingByBOM(filename);
                if (encoding != null)
                {
                    return encoding;
                }

                // Detect Enconding

                // UTF-8
                encoding = GetEncodingByParsing(filename, Encoding.UTF8);
                if (encoding != null)
                {
                    return encoding;
                }

                // Latin1
                encoding = GetEncodingByParsing(filename, Encoding.GetEncoding("iso-8859-1"));
                if (encoding != null)
                {
                    return encoding;
                }

                // Windows-1252
                encoding = GetEncodingByParsing(filename, Encoding.GetEncoding("windows-1252"));
                if (encoding != null)
                {
                    return encoding;
                }


                return null;
            }
            




            private static Encoding GetEncodingByParsing(string filename, Encoding encoding)
            {
                // Exception fallbacks make any undecodable byte throw while reading, which turns
                // the read into a validity test.
                Encoding enc = Encoding.GetEncoding(encoding.BodyName, new EncoderExceptionFallback(), new DecoderExceptionFallback());
                try
                {
                    using (StreamReader sr = new StreamReader(filename, enc, true))
                    {
                        // Reading every line forces the whole file through the decoder.
                        while (!sr.EndOfStream)
                        {
                            sr.ReadLine();
                        }

                        // Once the file has passed, the strict fallbacks are replaced with '?'
                        // substitution, so later reads and writes with the returned encoding do
                        // not throw.
                        sr.CurrentEncoding.EncoderFallback = new EncoderReplacementFallback("?");
                        sr.CurrentEncoding.DecoderFallback = new DecoderReplacementFallback("?");

                        return sr.CurrentEncoding;
                    }
                }
                // Read(), ReadLine(), and ReadToEnd throw ArgumentException if the character buffer is too small to decode the buffered bytes of the stream.
                // In that case the encoding doesn't match and null is being returned
                catch (Exception)
                {
                }

                // No matching encoding
                return null;
            }


            /// <summary>
            /// Reads up to four bytes; in a shorter file the unread positions stay zero. When no
            /// mark is recognised, the result is null.
            /// </summary>
            private static Encoding GetEncodingByBOM(string filename)
            {
                // Read the BOM
                var byteOrderMark = new byte[4];
                using (var file = new FileStream(filename, FileMode.Open, FileAccess.Read))
                {
                    file.Read(byteOrderMark, 0, 4);
                }

                Encoding detectedEncoding = null;

                // Analyze the BOM
                if (byteOrderMark[0] == 0x2b && byteOrderMark[1] == 0x2f && byteOrderMark[2] == 0x76) detectedEncoding = Encoding.UTF7;
                else if (byteOrderMark[0] == 0xef && byteOrderMark[1] == 0xbb && byteOrderMark[2] == 0xbf) detectedEncoding = Encoding.UTF8;
                else if (byteOrderMark[0] == 0xff && byteOrderMark[1] == 0xfe) detectedEncoding = Encoding.Unicode; //UTF-16LE
                else if (byteOrderMark[0] == 0xfe && byteOrderMark[1] == 0xff) detectedEncoding = Encoding.BigEndianUnicode; //UTF-16BE
                else if (byteOrderMark[0] == 0 && byteOrderMark[1] == 0 && byteOrderMark[2] == 0xfe && byteOrderMark[3] == 0xff) detectedEncoding = Encoding.UTF32;

                return detectedEncoding;
            }


        }




    }
}
