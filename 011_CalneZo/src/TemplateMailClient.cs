/*
 * Sends mail over a MailKit SmtpClient while building each message with System.Net.Mail types that
 * are converted to MimeKit before sending. The expected order is construct, optionally add a
 * client certificate or proxy, Connect, Authenticate, SetMetaData, then any number of sends, and
 * finally Disconnect and Dispose. SendHtmlFormattedEmail reads a JSON template naming a subject
 * and an HTML file, embeds referenced images as linked resources addressed by cid, and replaces
 * {key} placeholders with metadata values. Attachments added between sends are shared state and
 * are emptied after each send attempt. A static flag chosen before construction swaps in a
 * certificate callback that also accepts chains rooted in the local machine store.
 */
using MailKit;
using MailKit.Net.Proxy;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Net.Security;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using System.Web;
using SmtpClient = MailKit.Net.Smtp.SmtpClient;

namespace CalneZo
{
    public class TemplateMailClient : IDisposable
    {
        // Friend classes

        class mailTemplate
        {
            /// <summary>
            /// Filled by Newtonsoft.Json from the template's "subject" key and used as the message
            /// subject.
            /// </summary>
            public string subject;
            /// <summary>
            /// File name of the HTML body, resolved relative to the folder holding the JSON
            /// template; a missing key leaves null, which makes Path.Combine throw in
            /// SendHtmlFormattedEmail.
            /// </summary>
            public string htmlbody;

        }

        SmtpClient m_smtpClient;
        /// <summary>
        /// Held by reference from SetMetaData and read at each HTML send, so it must be set before
        /// SendHtmlFormattedEmail or ReplaceMetaData throws on null.
        /// </summary>
        Dictionary<string, string> m_metaData;
        List<Attachment> m_Attachments;
        ProtocolLogger m_logger;


        /// <summary>
        /// Read only in the constructor, so changing it later has no effect on clients that already
        /// exist.
        /// </summary>
        public static bool BypassCertificateValidation = false;
     
   
        public TemplateMailClient(string logFileName = null)
        {
            // Without a log file name no ProtocolLogger is created and the SMTP conversation is
            // not recorded.
            if (string.IsNullOrEmpty(logFileName))
            {
                m_smtpClient = new SmtpClient();
            }
            else
            {
                var folder = Path.GetDirectoryName(logFileName);
                if(!string.IsNullOrEmpty(folder) && !Directory.Exists(folder))
                {
                    Directory.CreateDirectory(folder);
                }
                // The second argument makes the logger append, so repeated sends with the same log
                // file name add to one file.
                m_logger = new ProtocolLogger(logFileName, true);
                m_smtpClient = new SmtpClient(m_logger);
            }
            if( BypassCertificateValidation)
            {
                m_smtpClient.CheckCertificateRevocation = false;
                m_smtpClient.ServerCertificateValidationCallback = ServerCertificateValidation;
            }

            m_Attachments = new List<Attachment>();
        }

        /// <summary>
        /// Must run before Authenticate and the send methods, which rely on an open connection.
        /// </summary>
        public void Connect(string localHost, string host,  bool enableSsl = true, int port = 0)
        {
            ApiEventSource.Log.Information("Smtp Server : " + host + " port: " + port + " Secured : " + enableSsl + " Localhost : " + localHost);

            if (!string.IsNullOrEmpty(localHost))
            {
                // Binds outgoing connections to the first address the local host name resolves to,
                // with local port 0 letting the system pick the port; an unresolvable name throws
                // from Dns.GetHostAddresses and nothing is connected.
                IPAddress[] addresses = Dns.GetHostAddresses(localHost);
                if (addresses.Length != 0)
                {
                    m_smtpClient.LocalEndPoint = new IPEndPoint(addresses[0], 0);
                }
            }

            if (enableSsl)
            {
                // StartTls fails the connection when the server does not offer STARTTLS.
                // A port of 0 lets MailKit choose the default port.
                m_smtpClient.Connect(host, port, SecureSocketOptions.StartTls);
            }
            else
            {
                // A port of 0 lets MailKit choose the default port.
                m_smtpClient.Connect(host, port);
            }
            
            // Capabilities are only known after the server's greeting, which is why tracing
            // happens at the end of Connect.
            TraceServerCapabilities();
        }
      
        public void Disconnect()
        {
            if (m_smtpClient.IsConnected)
            {
                m_smtpClient.Disconnect(true);
            }
        }

        /// <summary>
        ///  Sends client certificate
        /// </summary>
        /// <param name="clientCertificate"></param>
        public void SetClientCertificate(X509Certificate2 clientCertificate)
        {            
            // Certificates are offered during the TLS handshake, so this has to be called before
            // Connect.
            m_smtpClient.ClientCertificates.Add(clientCertificate);
        }

        public void SetProxyOptions(string host, int port)
        {
            // MailKit uses the proxy when connecting, so this only takes effect on a later
            // Connect.
            m_smtpClient.ProxyClient = new HttpProxyClient(host, port);
        }

        public void Authenticate(NetworkCredential credential)
        {
            if (m_smtpClient.IsConnected)
            {
                // When the client is not connected the call silently does nothing, and a later
                // send will fail instead.
                m_smtpClient.Authenticate(credential);
            }
        }


        /// <summary>
        /// Sets metadata
        /// </summary>
        /// <param name="metaData"></param>
        public void SetMetaData(Dictionary<string, string> metaData)
        {
            m_metaData = metaData;
        }

        /// <summary>
        /// Each key k replaces every literal {k} in the source; with metadata {"User": "jdoe"},
        /// "Hello {User}" becomes "Hello jdoe", and placeholders without a matching key stay as
        /// they are.
        /// </summary>
        private void ReplaceMetaData(ref string source)
        {
            foreach (var item in m_metaData)
            {
                source = source.Replace("{" + item.Key + "}", item.Value);
            }
        }


        AlternateView CreateHtmlView(string htmlBody, string directoryName)
        {
            var urllist = new List<string>();
            // Captures the src value of each img tag; <img src="logo.png" alt=""> yields logo.png,
            // while a value followed directly by > with no quote or space is not captured.
            var regex = @"<img[^>]*?src\s*=\s*[""']?([^'"" >]+?)[ '""][^>]*?>";
            foreach (Match match in Regex.Matches(htmlBody,regex,RegexOptions.Singleline|RegexOptions.IgnoreCase))
            {
                var url = match.Groups[1].Value;
                urllist.Add(url);
            }
            var resourceList = new List<LinkedResource>();
            foreach (var url in urllist)
            {
                ApiEventSource.Log.Information("Image : " + url);
              
                // The URL is decoded before lookup, so src "my%20logo.png" is searched for as "my
                // logo.png" inside the HTML file's folder.
                var filename = Path.Combine(directoryName, HttpUtility.UrlDecode(url));
              
                if (File.Exists(filename))
                {
                    ApiEventSource.Log.Information("Added as external file ...");
                    var resourceId = System.Guid.NewGuid().ToString();
                    var mediaType = MimeMapping.GetMimeMapping(filename);
                    ApiEventSource.Log.Information("Media Type : " + mediaType);
                    var resource = new LinkedResource(filename, mediaType);
                    resource.ContentId = resourceId;
                    resource.TransferEncoding = System.Net.Mime.TransferEncoding.Base64;
                    resourceList.Add(resource);
                    // Points the quoted src at the new resource, e.g. src="logo.png" becomes
                    // src='cid:<guid>'; unquoted src attributes are not matched here.
                    htmlBody = Regex.Replace(htmlBody,  @"src\s*=\s*['""]" + Regex.Escape(url) + @"['""]", "src='cid:" + resource.ContentId + "'");


                }
                else
                {
                    // Anything that is neither an existing file nor a data URI, such as a remote
                    // http image, is left in the HTML unchanged.
                    if(url.StartsWith("data:"))
                    {
                        ApiEventSource.Log.Information("Added as inline image ...");
                        var mediatype = url.IndexOf(';');
                        if (mediatype != -1)
                        {
                            // For "data:image/png;base64,..." the first ';' is at index 14, so
                            // Substring(5, 9) yields "image/png", and the text between ';' and the
                            // following ',' must be exactly "base64".
                            var mediaType = url.Substring(5, mediatype - 5);
                            ApiEventSource.Log.Information("Media Type : " + mediaType);

                            var encoding = url.IndexOf(',',mediatype);
                            if (encoding != -1)
                            {
                                var encodingType = url.Substring(mediatype + 1, encoding - mediatype - 1);
                                ApiEventSource.Log.Information("Encoding : " + encodingType);
                                var data = url.Substring(encoding + 1);
                                if (encodingType == "base64")
                                {
                                    var resourceBytes = Convert.FromBase64String(data);
                                    var resourceId = System.Guid.NewGuid().ToString();
                                    var resource = new LinkedResource(new MemoryStream(resourceBytes), mediaType);
                                    resource.ContentId = resourceId;
                                    resource.TransferEncoding = System.Net.Mime.TransferEncoding.Base64;
                                    resourceList.Add(resource);
                                    htmlBody = Regex.Replace(htmlBody, @"src\s*=\s*['""]" + Regex.Escape(url) + @"['""]", "src='cid:" + resource.ContentId + "'");

                                }
                                else
                                {
                                    // A data URI with extra parameters, such as
                                    // "data:image/svg+xml;charset=utf-8;base64,...", reads its
                                    // encoding as "charset=utf-8;base64" and ends up here; these
                                    // FormatExceptions propagate out of SendHtmlFormattedEmail, as
                                    // does invalid Base64 data.
                                    throw new FormatException(url);
                                }
                            }
                            else
                            {
                                throw new FormatException(url);
                            }
                        }
                        else
                        {
                            throw new FormatException(url);
                        }
                    } 
                    else
                    {
                        ApiEventSource.Log.Information("Not added ...");
                    }
                }
            }

            // Placeholders are replaced only after the image scan, so a {key} inside an img src is
            // looked up literally and not as its substituted value.
            ReplaceMetaData(ref htmlBody);


            var view = AlternateView.CreateAlternateViewFromString(htmlBody, null, "text/html");
            foreach (var resource in resourceList)
            {
                view.LinkedResources.Add(resource);
            }

            return view;
        }


        /// <summary>
        /// Adds attachment
        /// </summary>
        /// <param name="filename"></param>
        public void AddAttachment(string filename)
        {
            var contentType = MimeMapping.GetMimeMapping(filename);
            var att = new Attachment(filename, contentType);
            // MimeMapping picks the content type from the file extension.
            m_Attachments.Add(att);  // Will be cleared once using sent email
        }

        /// <summary>
        /// Sends html body email
        /// </summary>
        /// <param name="recepient"></param>
        /// <param name="mailTemplate"></param>
        public void SendHtmlFormattedEmail(string sender, string recepient, string mailTemplate)
        {
            
            ApiEventSource.Log.Information("Sending notification to " + recepient); ;
            try
            {
                // The HTML file and its images are resolved relative to the template's folder, so
                // templates, bodies and images must sit together on disk.
                var template = JsonConvert.DeserializeObject<mailTemplate>(File.ReadAllText(mailTemplate));
                var filename = Path.Combine(Path.GetDirectoryName(mailTemplate), template.htmlbody);
                var fileContent = File.ReadAllText(filename);
                var folder = Path.GetDirectoryName(filename);
                using (MailMessage mail = new MailMessage())
                {
                    mail.From = new MailAddress(sender);
                    mail.To.Add(new MailAddress(recepient));
                    mail.Subject = template.subject;
                    mail.IsBodyHtml = true;
                    mail.AlternateViews.Add(CreateHtmlView(fileContent,folder));
                    // Disposing the MailMessage at the end of the using block also disposes its
                    // attachments, which is why the list is emptied after every attempt,
                    // successful or not.
                    foreach (var attachment in m_Attachments)
                    {
                        mail.Attachments.Add(attachment);
                    }
                    Send(mail);
                }
            }
            finally
            {
                // Cleanup
                m_Attachments.Clear();
            }
        }

        /// <summary>
        /// Sends a plain-text body with no template, image embedding or metadata substitution,
        /// sharing the same attachment list and cleanup as the HTML path.
        /// </summary>
        public void SendEmail(string sender, string recepient, string subject, string body)
        {
            ApiEventSource.Log.Information("Sending notification to " + recepient);
            try
            {
                using (MailMessage mail = new MailMessage())
                {
                    mail.From = new MailAddress(sender);
                    mail.To.Add(new MailAddress(recepient));
                    mail.Subject = subject;
                    mail.Body = body;
                    foreach (var attachment in m_Attachments)
                    {
                        mail.Attachments.Add(attachment);
                    }
                    Send(mail);
                }
            }
            finally
            {
                // Cleanup
                m_Attachments.Clear();
            }
        }

        private void Send(MailMessage mailMessage)
        {
            // Converts the System.Net.Mail message, including alternate views, linked resources
            // and attachments, into a MimeKit message, which is what MailKit sends.
            var message = MimeMessage.CreateFromMailMessage(mailMessage);           
            m_smtpClient.Send(message);
            ApiEventSource.Log.Information("Message sent : " + message.Subject + " at " + message.Date.ToString());
        }

        void TraceServerCapabilities()
        {
            // Only writes to the log; it changes nothing about how messages are sent.
            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.Authentication))
            {
                var authTypes = string.Join(", ", m_smtpClient.AuthenticationMechanisms);
                ApiEventSource.Log.Information("The SMTP server supports the following SASL mechanisms: " + authTypes);
            }

            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.Size))
            {
                ApiEventSource.Log.Information("The SMTP server has a size restriction on messages: " + m_smtpClient.MaxSize);
            }

            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.Dsn))
            {
                ApiEventSource.Log.Information("The SMTP server supports delivery-status notifications.");
            }

            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.EightBitMime))
            {
                ApiEventSource.Log.Information("The SMTP server supports Content-Transfer-Encoding: 8bit");
            }

            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.BinaryMime))
            {
                ApiEventSource.Log.Information("The SMTP server supports Content-Transfer-Encoding: binary");
            }

            if (m_smtpClient.Capabilities.HasFlag(SmtpCapabilities.UTF8))
            {
                ApiEventSource.Log.Information("The SMTP server supports UTF-8 in message headers.");
            }
        }

  

        /// <summary>
        /// Accepts the server certificate when there are no policy errors, or when the only error
        /// is a chain error and some chain element is found in the LocalMachine Root store by both
        /// subject and thumbprint. A name mismatch combined with a chain error is rejected, because
        /// the errors value is then not equal to RemoteCertificateChainErrors alone.
        /// </summary>
        static bool ServerCertificateValidation(object sender, X509Certificate certificate, X509Chain chain, 
            SslPolicyErrors errors)
        {
            ApiEventSource.Log.Information("ValidateCertificate errors : " + errors.ToString());
           
            bool trustedRoot = false;
           
            try
            {
                // Smtp uses CApi so cannot trust non system store certificate
                // Norton Internet security adds own certificate which is not in trusted store
                // Local machine certificate manager must be used

                X509Store store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadOnly);
                X509ChainElementEnumerator enumerator = chain.ChainElements.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    X509Certificate2 currentCertificate = enumerator.Current.Certificate;
                    // A subject match alone is not enough; the thumbprint check below requires the
                    // exact certificate to be installed, not just one with the same name.
                    var certificates = store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, currentCertificate.Subject.ToString(), false);
                    if (certificates != null && certificates.Count > 0)
                    {
                        ApiEventSource.Log.Information(currentCertificate.Subject.ToString() + " installed on local machine");
                        if (store.Certificates.Find(X509FindType.FindByThumbprint, currentCertificate.Thumbprint, false).Count > 0)
                        {
                            trustedRoot = true;
                        }
                    } 
                    else
                    {
                        ApiEventSource.Log.Information(currentCertificate.Subject.ToString() + " not installed on local machine");
                    }
                }
                // Any exception while reading the store or chain is swallowed and leaves
                // trustedRoot false, so only error-free certificates pass.
                store.Close();
            }
            catch
            {

            }
            // Trust valid certificates or chains whose root is installed on the local machine
            return errors == SslPolicyErrors.None || (trustedRoot && errors == SslPolicyErrors.RemoteCertificateChainErrors);
        }

        public void Dispose()
        {
            // Only present when a log file name was given to the constructor.
            if(m_logger != null)
            {
                m_logger.Dispose();
            }
            m_smtpClient.Dispose();

        }
    }
}
