/*
 * Posts audit records as JSON to a remote trace service without waiting for the reply. Write wraps
 * the message and its values, resolves the service address and copies three identity headers from
 * the incoming request. One shared instance is reached through Instance.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;

namespace CalneZo
{
    public sealed class AuditFcs
    {
        public static AuditFcs Instance
        {
            get
            {
                return lazy.Value;
            }
        }

        static readonly Lazy<AuditFcs> lazy =
        new Lazy<AuditFcs>(() =>
        new AuditFcs());

        private AuditFcs()
        {
        }

        /// <summary>
        /// Returns the header's first value, or an empty string when the header is absent.
        /// </summary>
        public string getHeaderValue(HttpRequestHeaders headers, string name)
        {
            string userId = string.Empty;
            IEnumerable<string> userIdValues;
            if (headers.TryGetValues(name, out userIdValues))
            {
                userId = userIdValues.FirstOrDefault();
            }

            return userId;
        }

        public void Write(HttpRequestHeaders headers, string msg, params string[] values)
        {
            AuditMessage auditMessage = new AuditMessage(msg, values);

            Uri baseAddress;
            try
            {
                // If reading the setting or parsing it throws, the local default below is used.
                baseAddress = new Uri(MyConfig.AppSettings(null, "SCPS"));
            }
            catch (Exception)
            {
                baseAddress = new Uri("http://localhost:8733");
            }

            Uri uri = new Uri(baseAddress, @"/Traces/auditwrite");
            var client = new HttpClient() {
                BaseAddress = uri ,
                DefaultRequestHeaders =
                {
                    { "SageAuth", getHeaderValue(headers, "SageAuth") },
                    { "SageUser", getHeaderValue(headers, "SageUser") },
                    { "SageWkGrp", getHeaderValue(headers, "SageWkGrp") }
                }};
            // Not awaited; the continuation disposes the client whether the post succeeds or
            // fails.
            client.PostAsJsonAsync(uri.AbsoluteUri, auditMessage).ContinueWith(t => client.Dispose());

        }


    }
}
