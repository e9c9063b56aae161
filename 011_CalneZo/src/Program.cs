using Microsoft.Owin.Hosting;
using Owin;
using System;
using System.Threading;
using System.Web.Http;

namespace CalneZo
{
    /// <summary>
    /// The service's entry point: self-hosts the Web API over OWIN (HttpListener) on the address,
    /// port and path that the settings give.
    /// </summary>
    public class Program
    {
        /// <summary>The tenant of this process; null is the master key.</summary>
        public static string tenant;

        // Set once at start from the licence.
        public static bool bSFBLicence;
        public static bool bRsspLicence;
        public static bool b1000Compatibility;

        static void Main(string[] args)
        {
            string url = GetListenUrl();
            using (StartHost(url))
            {
                Console.WriteLine("Listening on " + url);
                var stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                stop.WaitOne();
            }
        }

        /// <summary>
        /// The listening prefix: scheme from UseSecureChannel, host from PrefAddress, then Port and
        /// AdditionnalPath.
        /// </summary>
        public static string GetListenUrl()
        {
            string scheme = MyConfig.AppSettings("UseSecureChannel") == "true" ? "https" : "http";
            return string.Format("{0}://{1}:{2}/{3}/", scheme, MyConfig.AppSettings("PrefAddress"),
                MyConfig.AppSettings("Port"), MyConfig.AppSettings("AdditionnalPath"));
        }

        public static IDisposable StartHost(string url)
        {
            RequestPipelineFilter.ReadLicence();
            return WebApp.Start<Startup>(url);
        }
    }

    public class Startup
    {
        public void Configuration(IAppBuilder app)
        {
            RequestPipelineFilter.UseListenerScheme(app);
            var config = new HttpConfiguration();
            config.MapHttpAttributeRoutes();
            config.Formatters.Remove(config.Formatters.XmlFormatter);
            config.Formatters.JsonFormatter.SerializerSettings.ContractResolver = new LowerCaseContractResolver();
            config.Filters.Add(new RequestPipelineFilter());
            config.Filters.Add(new ActionArgumentsFilter());
            config.EnsureInitialized();
            app.UseWebApi(config);
        }
    }
}
