/*
 * Sends a password-reset email for one tenant, using SMTP settings and a template folder read per
 * tenant through MyConfig.AppSettings. The constructor and AddMetaData collect the language and
 * the placeholder values, and LogFileName must be set before Send runs. Send builds a
 * TemplateMailClient with a protocol log under the template folder's "log" subfolder and passes it
 * the metadata. It then connects, authenticates when required and mails the language-specific
 * resetpassword.json template. Every failure inside Send is logged through ApiEventSource and not
 * rethrown, and the client is always disconnected and disposed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;

namespace CalneZo
{
    public class ResetPasswordMessage
    {
        /// <summary>
        /// Only LOGIN (1) and PLAIN (2) make Send supply credentials; any other value, including 0
        /// from a missing or unparsable setting, connects without authenticating.
        /// </summary>
        enum SMTPAuthenticationEnum { _AUTH_SASL_NOTHING = 0, _AUTH_SASL_LOGIN, _AUTH_SASL_PLAIN, _AUTH_SASL_CRAM_MD5, _AUTH_SASL_DIGEST_MD5, _AUTH_SASL_NTLM, _AUTH_SASL_ALL=9 };

        int m_language;
        Dictionary<string, string> m_metaData;
        /// <summary>
        /// Setting the static flag here changes certificate handling for every TemplateMailClient
        /// constructed afterwards in the process, not only for this message.
        /// </summary>
        public ResetPasswordMessage(int language)
        {
            m_language = language;
            m_metaData = new Dictionary<string, string>();
            TemplateMailClient.BypassCertificateValidation = true;
        }

        public void AddMetaData(string propName, string value)
        {
            // Dictionary.Add throws ArgumentException when the same property name is added twice;
            // the dictionary is later handed to the mail client by reference, so values added
            // before Send are the ones substituted.
            m_metaData.Add(propName, value);
        }

        /// <summary>
        /// Send combines this into the log path, and Path.Combine throws ArgumentNullException on
        /// null, so it must be set before Send is called.
        /// </summary>
        public string LogFileName { get; set; }

        /// <summary>
        /// Send reset password message to recipient
        /// </summary>
        /// <param name="recipient"></param>
        public void Send(string recipient, string tenant)
        {
            var serverName = MyConfig.AppSettings(tenant, "SMTPServerName");
            var serverPort = MyConfig.AppSettings(tenant, "SMTPServerPort");
            var localHostName = MyConfig.AppSettings(tenant, "SMTPLocalHostName");
            if (string.IsNullOrEmpty(localHostName)) 
            {
                // Default use server address
                localHostName = MyConfig.AppSettings(tenant, "Address");
            }

            var useSecuredChannel = MyConfig.AppSettings(tenant, "SMPTUseSecuredChannel");
            // A failed parse leaves authentication at 0, which skips the credential step below.
            int.TryParse(MyConfig.AppSettings(tenant, "SMTPAuthentication"),out int authentication);
            var login = MyConfig.AppSettings(tenant, "SMTPLogin");
            var encryptedPassword = MyConfig.AppSettings(tenant, "SMTPPassword");
            var clientCertificate = MyConfig.AppSettings(tenant, "SMTPClientCertificate");

            var templateFolder = MyConfig.AppSettings(tenant, "NotificationTemplateFolder");
            // A relative folder is resolved against the directory of the entry assembly, so the
            // templates are found next to the executable, not relative to the working directory.
            var folderName = Path.IsPathRooted(templateFolder) ? templateFolder : Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), templateFolder);

            using (TemplateMailClient client = new TemplateMailClient(Path.Combine(folderName, "log",LogFileName)))
            {
                client.SetMetaData(m_metaData);
                if (!string.IsNullOrEmpty(clientCertificate))
                {
                    // A certificate that cannot be selected is only logged, and the connection is
                    // still attempted without a client certificate.
                    try
                    {
                        var certificate = CertHelper.SelectCertificate(clientCertificate, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser, System.Security.Cryptography.X509Certificates.StoreName.My);
                        client.SetClientCertificate(certificate);
                    }
                    catch (Exception ex)
                    {
                        ApiEventSource.Log.Failure(ex.Message, ex.Source, ex.StackTrace);
                    }
                }
                try
                {
                    int.TryParse(serverPort, out int port);
                    client.Connect(localHostName, serverName,useSecuredChannel.Equals("YES",StringComparison.InvariantCultureIgnoreCase), port);
                    // Use authentication is required
                    if (authentication == (int)SMTPAuthenticationEnum._AUTH_SASL_LOGIN || authentication == (int)SMTPAuthenticationEnum._AUTH_SASL_PLAIN)
                    {
                        var credential = new NetworkCredential();
                        credential.UserName = login;
                        // The setting is only Base64-decoded and read as UTF-8 text; invalid
                        // Base64 throws FormatException, which the catch below logs, and nothing
                        // is sent.
                        var bytes = Convert.FromBase64String(encryptedPassword);
                        credential.Password = System.Text.Encoding.UTF8.GetString(bytes);
                        client.Authenticate(credential);
                    }
                   
                    var peer = MyConfig.AppSettings(tenant, "SenderEmailAddress");

                    // For language 1036 this gives folderName\1036\resetpassword.json, so each
                    // language needs its own subfolder holding the JSON template.
                    var location = $@"{folderName}\{m_language}\resetpassword.json";

                    if (File.Exists(location))
                    {
                        client.SendHtmlFormattedEmail(peer, recipient, location);
                    }
                    else
                    {
                        ApiEventSource.Log.Warning($"Template message {location} not found !!");
                    }
                }
                catch (Exception ex)
                {
                    // Connection, authentication, template and send errors all end here, so the
                    // caller of Send gets no exception and cannot tell whether the mail went out.
                    ApiEventSource.Log.Failure(ex.Message, ex.Source, ex.StackTrace);
                }
                finally
                {
                    // Disconnect checks IsConnected itself, so this does nothing when Connect
                    // failed.
                    client.Disconnect();
                }

               
            }
        }
    }
}
