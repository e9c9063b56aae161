/*
 * Sets up and guards a Web API service hosted on an HttpListener through OWIN. Settings read
 * through MyConfig choose the sign-in scheme, the public URL and a log file, and the event source
 * writes each event both through EventSource and as one line to that file. UseListenerScheme tells
 * the listener which routes skip sign-in. RequestPipelineFilter then checks the caller, the
 * controller's licence profile and the requested UMAPI role, in that order, and answers 401 or 403
 * at the first failure. ActionArgumentsFilter puts tenant, user, connection and token values into
 * the action arguments. The licence flags the filter tests are static fields on Program that only
 * ReadLicence fills.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Tracing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using Licence.StandIn;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using Owin;
using Umapi.StandIn;

namespace CalneZo
{
    /// <summary>The host's sign-in scheme and tenant, as the settings give them.</summary>
    public static class JsonRestDevice
    {
        /// <summary>
        /// Parsed once, ignoring case, when the type initializes: "basic" gives Basic, and a
        /// missing or unknown setting falls back to Ntlm.
        /// </summary>
        public static MyAuthenticationSchemes authSchemeDefault =
            Enum.TryParse(MyConfig.AppSettings("DefaultAuthScheme"), true, out MyAuthenticationSchemes s) ? s : MyAuthenticationSchemes.Ntlm;

        public static bool bUseMultiTenant = false;

        public static string Tenant { get { return Program.tenant; } }

        /// <summary>The HttpListener scheme: the low values are AuthenticationSchemes; token schemes sign in no caller there.</summary>
        public static AuthenticationSchemes ListenerScheme
        {
            // The cast keeps the number, so a low member must share its value with the
            // AuthenticationSchemes member it means. A member numbered 1000 or more makes the
            // listener let every caller in without signing them in.
            get { return (int)authSchemeDefault < 1000 ? (AuthenticationSchemes)(int)authSchemeDefault : AuthenticationSchemes.Anonymous; }
        }
    }

    public static class NetContext
    {
        /// <summary>The public base URL: Address Public, Port and AdditionnalPath.</summary>
        public static string GetUrlPub()
        {
            // Only the exact string "true" selects https; "True" or a missing setting gives http.
            string scheme = MyConfig.AppSettings("UseSecureChannel") == "true" ? "https" : "http";
            return string.Format("{0}://{1}:{2}/{3}", scheme, MyConfig.AppSettings("Address Public"),
                MyConfig.AppSettings("Port"), MyConfig.AppSettings("AdditionnalPath"));
        }
    }

    /// <summary>
    /// The service's events. Besides the EventSource (which Mono does not dispatch), each event is
    /// written as one line to the LogFile setting by a plain trace listener.
    /// </summary>
    [EventSource(Name = "CalneZo-Api")]
    public sealed class ApiEventSource : EventSource
    {
        public static readonly ApiEventSource Log = new ApiEventSource();

        static readonly string logFile = MyConfig.AppSettings("LogFile");
        /// <summary>
        /// With no LogFile setting the listener is null, so Write returns at once and events go
        /// only to the EventSource.
        /// </summary>
        static readonly TraceListener listener = string.IsNullOrEmpty(logFile) ? null : new TextWriterTraceListener(logFile);

        static void Write(EventLevel level, string format, params object[] args)
        {
            if (listener == null)
                return;
            // Concurrent requests log through one listener; the lock keeps their lines from
            // interleaving, and the flush after each line keeps the file current.
            lock (listener)
            {
                // Each line starts with the local time on a 24-hour clock and the level name, then
                // the formatted message.
                listener.WriteLine(string.Format("{0:yyyy-MM-dd HH:mm:ss} {1} ", DateTime.Now, level) + string.Format(format, args));
                listener.Flush();
            }
        }

        /// <summary>
        /// The id in each Event attribute must equal the first argument that method passes to
        /// WriteEvent, or EventSource rejects the event.
        /// </summary>
        [Event(1, Level = EventLevel.Informational, Message = "{0}")]
        public void Information(string message)
        {
            WriteEvent(1, message);
            // The message is passed as an argument to "{0}" rather than used as the format, so
            // braces inside it cannot break string.Format.
            Write(EventLevel.Informational, "{0}", message);
        }

        [Event(2, Level = EventLevel.Warning, Message = "{0}")]
        public void Warning(string message)
        {
            WriteEvent(2, message);
            Write(EventLevel.Warning, "{0}", message);
        }

        [Event(3, Level = EventLevel.Error, Message = "{0} ({1}) {2}")]
        public void Failure(string message, string source, string stackTrace)
        {
            WriteEvent(3, message, source, stackTrace);
            Write(EventLevel.Error, "{0} ({1}) {2}", message, source, stackTrace);
        }

        const string TransactionMessage = "Transaction level {0} session {1} entity {2} holder {3} function {4}@{5} transactions {6} amount {7} {8} signature {9}";

        [Event(4, Level = EventLevel.Informational, Message = TransactionMessage)]
        public void HttpTransaction(int level, string idsession, string entitycode, string holdercode, string fncode, string fnsuffix,
            long nbtrn, double amount, string description, string idsignature)
        {
            WriteEvent(4, level, idsession, entitycode, holdercode, fncode, fnsuffix, nbtrn, amount, description, idsignature);
            // Only the amount is formatted invariantly, so it is always written with a '.' decimal
            // point whatever the machine's culture.
            Write(EventLevel.Informational, TransactionMessage, level, idsession, entitycode, holdercode, fncode, fnsuffix,
                nbtrn, amount.ToString(System.Globalization.CultureInfo.InvariantCulture), description, idsignature);
        }
    }

    /// <summary>Lower-cases JSON names, except those of members marked [ForceLowerCase(false)].</summary>
    public class LowerCaseContractResolver : DefaultContractResolver
    {
        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            JsonProperty property = base.CreateProperty(member, memberSerialization);
            var force = member.GetCustomAttribute<ForceLowerCaseAttribute>();
            // A member with no attribute, or with Force true, is lower-cased, so UserName becomes
            // username. Names set by JsonProperty attributes are lower-cased too, since
            // base.CreateProperty has already applied them.
            if (force == null || force.Force)
                property.PropertyName = property.PropertyName.ToLowerInvariant();
            return property;
        }
    }

    /// <summary>
    /// What runs before every action: sign-in (the UMAPI user service checks the password), the
    /// licence the controller needs, the UMAPI role it asks for, then the action arguments.
    /// </summary>
    public class RequestPipelineFilter : AuthorizationFilterAttribute
    {
        public static void ReadLicence()
        {
            // The flags are read only when this is called; OnAuthorization tests the stored
            // values, so a licence change is seen only after another call.
            Program.bSFBLicence = LicenceService.IsLicensed("SFB");
            Program.bRsspLicence = LicenceService.IsLicensed("RSSP");
            Program.b1000Compatibility = LicenceService.IsLicensed("1000");
        }

        /// <summary>The listener asks no sign-in for the [AllowAnonymous] routes.</summary>
        public static void UseListenerScheme(IAppBuilder app)
        {
            object o;
            // Under any other host the property is missing and no selector is installed.
            var listener = app.Properties.TryGetValue("System.Net.HttpListener", out o) ? o as HttpListener : null;
            if (listener == null)
                return;
            var paths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Only methods marked [AllowAnonymous] in this assembly's controllers count. Prefix
            // csc/v1 with template info gives csc/v1/info. Templates are kept literally, so one
            // holding a parameter such as {id} never equals a real path.
            foreach (Type t in typeof(RequestPipelineFilter).Assembly.GetTypes().Where(t => typeof(ApiController).IsAssignableFrom(t)))
            {
                string prefix = t.GetCustomAttribute<RoutePrefixAttribute>()?.Prefix;
                foreach (MethodInfo m in t.GetMethods().Where(m => m.GetCustomAttribute<AllowAnonymousAttribute>() != null))
                    foreach (RouteAttribute r in m.GetCustomAttributes<RouteAttribute>())
                        paths.Add(string.Join("/", new[] { prefix, r.Template }.Where(p => !string.IsNullOrEmpty(p))));
            }
            // The listener calls this for each request, before any sign-in, to pick that request's
            // scheme.
            listener.AuthenticationSchemeSelectorDelegate = request =>
            {
                // The route is the path after a listening prefix's own path (e.g. "/srp/"): csc/v1/credentials/info
                // is no csc/v1/info nor info.
                string path = request.Url.AbsolutePath.TrimEnd('/');
                var bases = listener.Prefixes.Select(x => x.Substring(x.IndexOf('/', x.IndexOf("://") + 3)).TrimEnd('/'));
                return paths.Any(p => bases.Any(b => path.Equals(b + "/" + p, StringComparison.OrdinalIgnoreCase)))
                    ? AuthenticationSchemes.Anonymous : JsonRestDevice.ListenerScheme;
            };
        }

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            HttpActionDescriptor action = actionContext.ActionDescriptor;
            HttpControllerDescriptor controller = action.ControllerDescriptor;
            // Anonymous actions skip every check below, licence and role included.
            if (action.GetCustomAttributes<AllowAnonymousAttribute>().Any() || controller.GetCustomAttributes<AllowAnonymousAttribute>().Any())
                return;

            var identity = actionContext.RequestContext.Principal?.Identity;
            string user = identity != null && identity.IsAuthenticated ? identity.Name : null;
            var basic = identity as HttpListenerBasicIdentity;
            // The listener verifies NTLM-style schemes itself, but for Basic it only reads the
            // credentials, so the password is checked here against UMAPI.
            if (user == null || (basic != null && !UmapiUserService.Authenticate(basic.Name, basic.Password)))
            {
                var response = actionContext.Request.CreateResponse(HttpStatusCode.Unauthorized);
                // The Basic challenge is added only under Basic, so clients know to resend
                // credentials; other schemes get a bare 401.
                if (JsonRestDevice.authSchemeDefault == MyAuthenticationSchemes.Basic)
                    response.Headers.WwwAuthenticate.Add(new System.Net.Http.Headers.AuthenticationHeaderValue("Basic"));
                actionContext.Response = response;
                return;
            }

            LicenceModeAttribute licence = controller.GetCustomAttributes<LicenceModeAttribute>().FirstOrDefault();
            // SfbOnly controllers need the SFB licence, and SbeOnly controllers are refused while
            // it is present; any other profile passes.
            if (licence != null && ((licence.Profil == LicenceProfil.SfbOnly && !Program.bSFBLicence) ||
                                    (licence.Profil == LicenceProfil.SbeOnly && Program.bSFBLicence)))
            {
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Forbidden);
                return;
            }

            // A role on the action takes precedence over one on the controller.
            UmapiRoleAttribute role = action.GetCustomAttributes<UmapiRoleAttribute>().FirstOrDefault()
                ?? controller.GetCustomAttributes<UmapiRoleAttribute>().FirstOrDefault();
            if (role != null && !UmapiUserService.HasRole(user, (int)role.Level))
            {
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Forbidden);
                return;
            }

        }
    }

    /// <summary>Hands each action the values it reads from ActionArguments, once its parameters are bound.</summary>
    public class ActionArgumentsFilter : ActionFilterAttribute
    {
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            // Only the values that exist are set: an action that reads a missing one fails (400).
            var args = actionContext.ActionArguments;
            var identity = actionContext.RequestContext.Principal?.Identity;
            string user = identity != null && identity.IsAuthenticated ? identity.Name : null;
            string tenant = JsonRestDevice.Tenant;
            // Tenant is always set, even when null, unlike the values below.
            args["Tenant"] = tenant;
            SetIfAny(args, "UserName", user);
            // Dsn and ComComputerName are read per tenant.
            SetIfAny(args, "ConnectionString", MyConfig.AppSettings(tenant, "Dsn"));
            // No machine name: the transfer server of this machine.
            args["ComComputerName"] = MyConfig.AppSettings(tenant, "ComComputerName") ?? "";
            SetIfAny(args, "CodeID", UmapiUserService.GetCode(user));
            IEnumerable<string> csrf;
            // Only the first X-CSRF-Token value is used.
            if (actionContext.Request.Headers.TryGetValues("X-CSRF-Token", out csrf))
                SetIfAny(args, "CSRFToken", csrf.FirstOrDefault());
        }

        static void SetIfAny(Dictionary<string, object> args, string key, string value)
        {
            // A null or empty value leaves any existing entry untouched.
            if (!string.IsNullOrEmpty(value))
                args[key] = value;
        }
    }
}
