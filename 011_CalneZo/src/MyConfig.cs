/*
 * Resolves configuration values per tenant. A fixed set of named keys is read from the Windows
 * registry under the product's base key, which gets a ".tenant" suffix for non-master tenants, and
 * any other key falls back to the application's appSettings. The scalar overloads go through
 * AppSettings2 and memoize results in a shared ConcurrentDictionary keyed by tenant and key, so
 * the first value read is what the process sees afterwards; nothing in this class removes entries.
 * Array settings go through AppSettings3, which splits pipe-delimited strings or returns
 * multi-string values as read, and is not cached.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Diagnostics;
using System.Net;
using System.Net.Mail;
using System.Net.Mime;
using System.Runtime;
using Microsoft.Win32;

namespace CalneZo
{
    public class MyConfig
    {
        /// <summary>
        /// Keys look like "tenant:Key"; a null tenant formats to ":Key", so null and "master" get
        /// separate entries for the same registry value. Null results are stored too, so a missing
        /// setting is not looked up again.
        /// </summary>
        static ConcurrentDictionary<string, string> _cache = new ConcurrentDictionary<string, string>();

        /// <summary>
        /// A null tenant selects the master path in AppSettings2.
        /// </summary>
        public static string AppGeneralSettings(string Key, string def)
        {
            return MyConfig.AppSettings(null, Key, def);
        }

        /// <summary>
        /// Uses the current Program.tenant and reads the array on every call.
        /// </summary>
        public static string[] AppGeneralSettings(string Key)
        {
            return MyConfig.AppSettings3(Program.tenant, Key);
        }

        /// <summary>
        /// def replaces only a null result; an empty string from the registry or config is returned
        /// as is. GetOrAdd can run the factory more than once on concurrent first access, but only
        /// one result is kept.
        /// </summary>
        public static string AppSettings(string tenant, string Key, string def)
        {
            string sCacheKey = string.Format("{0}:{1}", tenant, Key);
            string ret = _cache.GetOrAdd(sCacheKey, (key) =>
            {
                return AppSettings2(tenant, Key);
            });
            if (ret == null)
                ret = def;
            return ret;
        }

        /// <summary>
        /// The cached string goes through Convert.ToInt32 inside the try, so text such as "abc" or
        /// a number beyond int range throws and def is returned, while "30" gives 30.
        /// </summary>
        public static int AppSettings(string tenant, string Key, int def)
        {
            string ret = def.ToString();
            string sCacheKey = string.Format("{0}:{1}", tenant, Key);
            string sValue;
            try
            {
                sValue = _cache.GetOrAdd(sCacheKey, (key) =>
                {
                    return AppSettings2(tenant, Key);
                });
                ret = Convert.ToInt32(sValue).ToString();
            }
            catch
            {
            }
            return Convert.ToInt32(ret);
        }

        /// <summary>
        /// No default: returns null when neither a registry case nor appSettings supplies a value.
        /// </summary>
        public static string AppSettings(string tenant, string Key)
        {
            string sCacheKey = string.Format("{0}:{1}", tenant, Key);
            return _cache.GetOrAdd(sCacheKey, (key) =>
            {
                return AppSettings2(tenant, Key);
            });
        }
        /// <summary>
        /// Resolves against the process-wide Program.tenant.
        /// </summary>
        public static string AppSettings(string key)
        {
            return AppSettings(Program.tenant, key);
        }

        public static int AppSettings(string key, int defaut)
        {
            return AppSettings(Program.tenant, key, defaut);
        }

        /// <summary>
        /// Reads the uncached value. For tenant "t1" and key "Port" it reads value "Port" under the
        /// base key with ".t1" appended, then \RAPI\Spec; for an unlisted key "Foo" it looks up
        /// appSettings["Foo[t1]"]. The switch tests the bare key, so the bracketed Key matters only
        /// in the appSettings fallback.
        /// </summary>
        private static string AppSettings2(string tenant, string key)
        {
            string Key;
            // Null, empty and "master" in any letter case all select the untenanted base key and
            // the plain appSettings name.
            if (string.IsNullOrEmpty(tenant) || tenant.Equals("master", StringComparison.InvariantCultureIgnoreCase))
            {
                tenant = "";
                Key = key;
            }
            else
            {
                Key = string.Format("{0}[{1}]", key, tenant);
            }
            string value;

            string hkey = @"HKEY_LOCAL_MACHINE\SOFTWARE\RALDEVIO\SMP_P5";

            if (!string.IsNullOrEmpty(tenant))
            {
                hkey= hkey + "." + tenant;;
            }

            switch (key)
            {
                case "Dsn":
                    // Registry.GetValue returns null when the key is missing, so the ?? keeps
                    // ToString from seeing null; the stored text then goes through DecryptFromb64
                    // before use.
                    value = ((Registry.GetValue(hkey, "Pilot 5 ODBC Connection string for decisional database", "") ?? "").ToString()).DecryptFromb64(StringExtensions.Scrambling.EncryptedScrambling);
                    if (!string.IsNullOrEmpty(value))
                    {
                        // An empty quoted Integrated Security entry becomes SSPI; the match needs
                        // the exact text with semicolons on both sides.
                        value = value.Replace(";Integrated Security=\"\";",";Integrated Security=SSPI;");
                    }
                    break;
                case "DsnType":
                    // Default 1 when the value is absent, returned in string form.
                    value = (Registry.GetValue(hkey, "Dbms decisional type", 1) ?? 1).ToString();
                    break;
                case "DsnHost":
                    value = ((Registry.GetValue(hkey, "Pilot 5 ODBC Connection string for host database", "") ?? "").ToString()).DecryptFromb64(StringExtensions.Scrambling.EncryptedScrambling);
                    if (!string.IsNullOrEmpty(value))
                    {
                        value = value.Replace(";Integrated Security=\"\";", ";Integrated Security=SSPI;");
                    }
                    break;

                // Returns the resolved key path itself, tenant suffix included, rather than a
                // value read from it.
                case "P5Key":
                    value = hkey;
                    break;
                case "Address":
                    hkey = hkey + @"\RAPI\Spec"; 
                    // Dropping the first 19 characters, "HKEY_LOCAL_MACHINE\", gives the path
                    // relative to Registry.LocalMachine that OpenSubKey and CreateSubKey expect.
                    string regPath = hkey.Substring(19);
                    // Creates the Spec key when missing, because Registry.GetValue returns null
                    // instead of the supplied default for a missing key, and the ToString below
                    // has no null guard.
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath))
                            {
                            }
                        }
                    }
                    // The default covers an absent value; the empty check covers a value stored as
                    // an empty string.
                    value = (Registry.GetValue(hkey, "Address", Dns.GetHostName()).ToString());
                    if (string.IsNullOrEmpty(value))
                        value = Dns.GetHostName();
                    break;
                case "Address Public":
                    hkey = hkey + @"\RAPI\Spec";
                    string regPath2 = hkey.Substring(19);
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath2))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath2))
                            {
                            }
                        }
                    }
                    // Falls back from "Address Public" to "Address" and then to the host name,
                    // e.g. with only Address set to "srv01" the result is "srv01".
                    value = (Registry.GetValue(hkey, "Address Public", Registry.GetValue(hkey, "Address", Dns.GetHostName())).ToString());
                    if (string.IsNullOrEmpty(value))
                        value = Dns.GetHostName();
                    break;
                case "IpAddress":
                    hkey = hkey + @"\RAPI\Spec";
                    string regPath3 = hkey.Substring(19);
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath3))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath3))
                            {
                            }
                        }
                    }
                    value = (Registry.GetValue(hkey, "Address", "0.0.0.0").ToString());
                    if (string.IsNullOrEmpty(value))
                        value = "0.0.0.0";
                    break;
                case "PrefAddress":
                    hkey = hkey + @"\RAPI\Spec";
                    string regPath4= hkey.Substring(19);
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath4))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath4))
                            {
                            }
                        }
                    }
                    // Also reads "Address", with "+" as the fallback.
                    value = (Registry.GetValue(hkey, "Address", "+").ToString());
                    if (string.IsNullOrEmpty(value))
                        value = "+";
                    break;
                case "UseSecureChannel":
                    hkey = hkey + @"\RAPI\Spec";
                    // Only the exact, case-sensitive text "YES" gives "true"; "yes", "Y" or
                    // anything else gives "false", and an absent value counts as YES.
                    value = (Registry.GetValue(hkey, "UseSecureChannel", "YES") ?? "YES").ToString()=="YES" ? "true" : "false" ;
                    break;
                case "SecureChannelCertificateName":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "SecureChannelCertificateName", "") ?? "").ToString();
                    break;
                case "DefaultAuthScheme":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "DefaultAuthScheme", "Ntlm") ?? "Ntlm").ToString();
                    if (string.IsNullOrEmpty(value))
                        value = "Ntlm";
                    break;
                case "AdditionnalPath":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "AdditionnalPath", "srp") ?? "srp").ToString();
                    if (string.IsNullOrEmpty(value))
                        value = "srp";
                    break;

                case "Port":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "Port", "") ?? "").ToString();
                    break;

                case "ActiveDocumentation":
                    hkey = hkey + @"\RAPI\Spec";
                    // Same YES-to-"true" conversion as UseSecureChannel.
                    value = (Registry.GetValue(hkey, "ActiveDocumentation", "YES") ?? "YES").ToString() == "YES" ? "true" : "false";
                    break;
                case "LogFile":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "LogFile", "") ?? "").ToString();
                    break;
                case "Cache Session Expiration":
                    hkey = hkey + @"\RAPI\Spec";
                    // Returned as text; the int overload of AppSettings turns "10" into 10.
                    value = (Registry.GetValue(hkey, "Cache Session Expiration", "10") ?? "10").ToString();
                    break;
                case "Local SCAS":
                    // Appending only a backslash reads from the base key itself rather than a
                    // subkey.
                    hkey = hkey + @"\";
                    value = (Registry.GetValue(hkey, "Local SCAS", "http://localhost:80") ?? "http://localhost:80").ToString();
                    if (string.IsNullOrEmpty(value))
                        value = "http://localhost:80";
                    break;
                case "OAuthDecryption":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthDecryption", "Auto") ?? "Auto").ToString();
                    break;
                case "OAuthValidationAlgorithm":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthValidationAlgorithm", "HMACSHA256") ?? "HMACSHA256").ToString();
                    break;
                case "OAuthValidationKey":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthValidationKey", "AutoGenerate,IsolateApps") ?? "AutoGenerate,IsolateApps").ToString();
                    break;
                case "OAuthDecryptionKey":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthDecryptionKey", "AutoGenerate,IsolateApps") ?? "AutoGenerate,IsolateApps").ToString();
                    break;
                case "OAuthAccessTokenExpire":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthAccessTokenExpire", "30") ?? "30").ToString();
                    break;
                case "OAuthModeSupport":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "OAuthModeSupport", "TokenEndpointServer") ?? "TokenEndpointServer").ToString();
                    break;
                case "JWTRealm":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTRealm", "") ?? "").ToString();
                    break;
                case "JWTIssuer":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTIssuer", "") ?? "").ToString();
                    break;
                case "JWTAudience":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTAudience", "") ?? "").ToString();
                    break;
                case "JWTSecret":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTSecret", "") ?? "").ToString();
                    break;
                case "JWTCertificateFindValue":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTCertificateFindValue", "") ?? "").ToString();
                    break;
                case "JWTCertificateFindType":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "JWTCertificateFindType", "") ?? "").ToString();
                    break;
                case "SAMLAudience":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "SAMLAudience", "") ?? "").ToString();
                    break;
                case "SAMLIssuerThumbPrint":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "SAMLIssuerThumbPrint", "") ?? "").ToString();
                    break;
                case "SAMLIssuerName":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "SAMLIssuerName", "") ?? "").ToString();
                    break;
                case "UmapiWorkGroup":
                    hkey = hkey + @"\WEB";
                    value = (Registry.GetValue(hkey, "Umapi WorkGroup", "") ?? "").ToString();
                    break;
                case "UmapiLogin":
                    hkey = hkey + @"\";
                    value = (Registry.GetValue(hkey, "Umapi Admin Login", "") ?? "").ToString();
                    break;
                case "UmapiPassword":
                    hkey = hkey + @"\";
                    // Reads the same registry value as UmapiCryptedPassword, but passes it through
                    // DecryptFromb64; UmapiCryptedPassword returns the stored text unchanged.
                    value = ((Registry.GetValue(hkey, "Umapi Admin Password", "") ?? "").ToString()).DecryptFromb64(StringExtensions.Scrambling.EncryptedScrambling);
                    break;
                case "UmapiCryptedPassword":
                    hkey = hkey + @"\";
                    value = ((Registry.GetValue(hkey, "Umapi Admin Password", "") ?? "").ToString());
                    break;
                case "OlbUrl":
                    hkey = hkey + @"\WEB";
                    value = (Registry.GetValue(hkey, "TTS Domain Url", "") ?? "").ToString();
                    break;
                case "ComComputerName":
                    hkey = hkey + @"\WEB";
                    value = (Registry.GetValue(hkey, "FTS machine name", "") ?? "").ToString();
                    break;
                case "AuthenticationProcessVersion":
                    hkey = hkey + @"\WEB\Http\Spec";
                    value = (Registry.GetValue(hkey, "Authentication Process Version", "") ?? "").ToString();
                    break;
                case "CSRFMode":
                    hkey = hkey + @"\WEB\Http\Spec";
                    value = (Registry.GetValue(hkey, "CSRF mode injection", "0") ?? "0").ToString();
                    break;
                case "NotificationEntity":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "NotificationEntity", "") ?? "").ToString();
                    break;
                case "NotificationAlias":
                    hkey = hkey + @"\RAPI\Spec";
                    value = (Registry.GetValue(hkey, "NotificationAlias", "") ?? "").ToString();
                    break;
                case "EnablePartitionningContrats":
                    // Licence flags take precedence over the registry: both set gives "Y-",
                    // bSFBLicence alone gives "Y", and only with neither is the PDS value read
                    // with default "N". The result is cached, so a later change to the flags is
                    // not seen.
                    if (Program.bSFBLicence && Program.b1000Compatibility)
                    {
                        value = "Y-";
                    }
                    else if (Program.bSFBLicence)
                    {
                        value = "Y";
                    }
                    else
                    {
                        hkey = hkey + @"\PDS";
                        value = Registry.GetValue(hkey, "Enable partitionning contrats", "N").ToString();
                    }
                    break;
                case "PDSWorkSpace":
                    hkey = hkey + @"\PDS";
                    value = (Registry.GetValue(hkey, "Workspace", "") ?? "").ToString();
                    break;
                case "PwdRenewTimeout":
                    hkey = hkey + @"\PDS";
                    value = (Registry.GetValue(hkey, "Pwd renew timeout", "5") ?? "5").ToString();
                    break;
                default:
                    // Any other key reads appSettings under the tenant-suffixed name and yields
                    // null when the entry is absent.
                    value = ConfigurationManager.AppSettings[Key];
                    break;
            }
            return value;
        }


        /// <summary>
        /// Unknown keys return null, while a known key whose value is missing returns an empty
        /// array.
        /// </summary>
        private static string[] AppSettings3(string tenant, string key)
        {
            string[] ret = null;

            string Key;
            if (string.IsNullOrEmpty(tenant) || tenant.Equals("master", StringComparison.InvariantCultureIgnoreCase))
            {
                tenant = "";
                Key = key;
            }
            else
            {
                Key = string.Format("{0}[{1}]", key, tenant);
            }
            string hkey = @"HKEY_LOCAL_MACHINE\SOFTWARE\RALDEVIO\SMP_P5";

            if (!string.IsNullOrEmpty(tenant))
            {
                hkey = hkey + "." + tenant;
            }

            switch (key)
            {
                case "DbmsSystemSession":
                    hkey += "\\";
                    // Read from the base key without creating anything; a missing key and a
                    // missing value both give null and so an empty array.
                    object value = Registry.GetValue(hkey, "Dbms System Session Instructions",null);
                    if (value == null)
                    {
                        ret = new string[0];
                    }
                    else
                    {
                        // A string value is split on "|" with empty parts dropped, so "a||b|"
                        // gives ["a","b"]; any other non-null value is cast to string[], which is
                        // what a multi-string registry value comes back as.
                        if (value.GetType() == typeof(string))
                            ret = (value as string).Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
                        else
                            ret = (string[])value;
                    }
                    break;
                case "CustomHeaders":
                    hkey = hkey + @"\RAPI\Spec";
                    string regPath2 = hkey.Substring(19);
                    // Ensures the Spec key exists, as in AppSettings2, so the read below falls
                    // back to its default rather than depending on whether the key exists.
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath2))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath2))
                            {
                            }
                        }
                    }
                    object oValue = Registry.GetValue(hkey, "CustomHeaders", null);
                    if (oValue == null)
                    {
                        ret = new string[0];
                    }
                    else
                    {
                        if (oValue.GetType() == typeof(string))
                            ret = (oValue as string).Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
                        else
                            ret = (string[])oValue;
                    }
                    break;
                case "CorsAllowOrigins":
                    hkey = hkey + @"\RAPI\Spec";
                    string regPath = hkey.Substring(19);
                    using (RegistryKey k = Registry.LocalMachine.OpenSubKey(regPath))
                    {
                        if (k == null)
                        {
                            using (RegistryKey k2 = Registry.LocalMachine.CreateSubKey(regPath))
                            {
                            }
                        }
                    }
                    // Same null, string and multi-string handling as CustomHeaders.
                    object corsValue = Registry.GetValue(hkey, "CorsAllowOrigins", null);
                    if (corsValue == null)
                    {
                        ret = new string[0];
                    }
                    else
                    {
                        if (corsValue.GetType() == typeof(string))
                            ret = (corsValue as string).Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
                        else
                            ret = (string[])corsValue;
                    }
                    break;
            }
            // Null only when key matched none of the cases.
            return ret;
        }
    }
}
