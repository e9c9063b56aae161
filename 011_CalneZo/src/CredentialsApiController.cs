/*
 * Serves four POST endpoints under csc/v1/credentials that list a user's signing credentials,
 * describe one, authorize it for a set of hashes and renew that authorization. Each public action
 * validates ModelState, calls a private helper and maps ForbiddenException to 403,
 * UnauthorizedAccessException to 401 and any other exception to 400 with its message, so the
 * helpers report business failures by throwing plain Exception. The helpers take the caller's user
 * name and an OLE DB connection string from the action arguments, look the credential up in S_CERT
 * through the user's alias in IUT, and resolve its CERTNAME to a certificate in the current user's
 * personal store through SelectCertificate. Authorization issues a random GUID as the SAD and
 * keeps the credential ID and hash list in MemoryCache.Default under "SAD:" plus that GUID for 60
 * seconds. extendTransaction must be called with a live SAD and swaps it for a fresh one that
 * holds the same payload.
 */
namespace CalneZo
{
    #region Using Directives
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;
    using System.Data.OleDb;
    using System.Net;
    using System.Net.Cache;
    using System.Net.Http;
    using System.Runtime.Caching;
    using System.Security.Cryptography;
    using System.Security.Cryptography.X509Certificates;
    using System.Text;
    using System.Web.Http;
    using System.Web.Http.Description;
    using Swashbuckle.Swagger.Annotations;
    using Newtonsoft.Json;
    #endregion

    /// <summary>
    /// Class associated to Credentials API controller.
    /// </summary>
    [RoutePrefix("csc/v1/credentials")]
    [GroupName("CSC Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    public class CredentialsApiController : ApiController
    {
        #region Input and output Classes
        /// <summary>
        /// Request body for authorize: credentialID and numSignatures are Required, so a missing
        /// value fails ModelState, and the helper also demands a non-empty PIN and a hash list
        /// whose count equals numSignatures.
        /// </summary>
        public class InputCredentialsAuthorize
        {
            #region Properties            
            [Required]
            [ForceLowerCase(false)]
            public string credentialID { get; set; }
            [Required]
            [ForceLowerCase(false)]
            public int? numSignatures { get; set; }
            /// <summary>
            /// Holds one entry per signature to authorize and is stored unchanged with the SAD; its
            /// count must equal numSignatures, so numSignatures 2 needs exactly two entries.
            /// </summary>
            public List<string> hash { get; set; }
            [ForceLowerCase(false)]
            public string PIN { get; set; }
            [ForceLowerCase(false)]
            public string OTP { get; set; }
            public string description { get; set; }
            [ForceLowerCase(false)]
            public string clientData { get; set; }
            #endregion
        }

        /// <summary>
        /// SAD is the GUID string the helper generates, and expiresIn is set to 60, the same number
        /// of seconds the cache entry lives.
        /// </summary>
        public class OutputCredentialsAuthorize
        {
            #region Properties            
            [Required]
            [ForceLowerCase(false)]
            public string SAD { get; set; }
            [ForceLowerCase(false)]
            public double? expiresIn { get; set; }
            #endregion
        }

        /// <summary>
        /// The helper reads only SAD here; the renewed SAD carries over the credential ID and
        /// hashes stored at authorize time, not the ones in this body.
        /// </summary>
        public class InputCredentialsExtendTransaction
        {
            #region Properties            
            [ForceLowerCase(false)]
            public string credentialID { get; set; }
            public List<string> hash { get; set; }
            [Required]
            [ForceLowerCase(false)]
            public string SAD { get; set; }
            [ForceLowerCase(false)]
            public string clientData { get; set; }
            #endregion
        }

        public class OutputCredentialsExtendTransaction
        {
            #region Properties            
            [Required]
            [ForceLowerCase(false)]
            public string SAD { get; set; }
            [ForceLowerCase(false)]
            public double? expiresIn { get; set; }
            #endregion
        }

        /// <summary>
        /// certificates may be null, "single", "chain" or "none"; certInfo and authInfo must be
        /// exactly true to add the key and certificate details and the PIN and OTP details.
        /// </summary>
        public class InputCredentialsInfo
        {
            #region Properties            
            [Required]
            [ForceLowerCase(false)]
            public string credentialID { get; set; }
            public string certificates { get; set; }
            [ForceLowerCase(false)]
            public bool? certInfo { get; set; }
            [ForceLowerCase(false)]
            public bool? authInfo { get; set; }
            public string lang { get; set; }
            [ForceLowerCase(false)]
            public string clientData { get; set; }
            #endregion
        }

        /// <summary>
        /// key, cert, PIN and OTP start as empty objects, so the helper can set their members
        /// without null checks, and they stay present with unset members when certInfo or authInfo
        /// leave them unfilled.
        /// </summary>
        public class OutputCredentialsInfo
        {
            #region Properties            
            public string description { get; set; }
            [Required]
            [ForceLowerCase(false)]
            public string authMode { get; set; }
            [ForceLowerCase(false)]
            public string SCAL { get; set; }
            [Required]
            public bool? multisign { get; set; }
            [Required]
            public string lang { get; set; }
            [Required]
            public Key key { get; set; } = new Key();
            [Required]
            public Cert cert { get; set; } = new Cert();
            [Required]
            [ForceLowerCase(false)]
            public PININFO PIN { get; set; } = new PININFO();
            [Required]
            [ForceLowerCase(false)]
            public OTPINFO OTP { get; set; } = new OTPINFO();
            #endregion
        }

        /// <summary>
        /// The helper rejects any non-empty userID or pageToken, so only the caller's own
        /// credentials, in a single page, can be listed.
        /// </summary>
        public class InputCredentialsList
        {
            #region Properties            
            [ForceLowerCase(false)]
            public string userID { get; set; }
            [ForceLowerCase(false)]
            public double? maxResults { get; set; }
            [ForceLowerCase(false)]
            public string pageToken { get; set; }
            [ForceLowerCase(false)]
            public string clientData { get; set; }
            #endregion
        }

        /// <summary>
        /// credentialIDs starts as an empty list, so a user with no matching rows gets [] rather
        /// than null.
        /// </summary>
        public class OutputCredentialsList
        {
            #region Properties            
            [ForceLowerCase(false)]
            public string nextPageToken { get; set; }
            [Required]
            [ForceLowerCase(false)]
            public List<string> credentialIDs { get; set; } = new List<string>();
            #endregion
        }
        #endregion
        // POST: /credentials/authorize

        #region Actions
        /// <summary>
        /// Authorises the access to a given credential for digital signatures.
        /// </summary>
        /// <param name="oQuery">
        /// Query parameter
        /// </param>
        /// <returns>Returns a result.</returns>
        [Route("authorize")]
        [HttpPost, ResponseType(typeof(OutputCredentialsAuthorize))]
        [SwaggerResponse(System.Net.HttpStatusCode.OK, Type = typeof(OutputCredentialsAuthorize))]
        [SwaggerResponse(System.Net.HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(System.Net.HttpStatusCode.Unauthorized)]
        [SwaggerResponse(System.Net.HttpStatusCode.Forbidden)]
        [SwaggerResponse(System.Net.HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult CredentialsAuthorize(InputCredentialsAuthorize oQuery)
        {
            try
            {
                // This check comes first, so a body missing credentialID or numSignatures gets a
                // 400 with per-field errors before any database work.
                if (!ModelState.IsValid)
                {
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));
                }

                var lModel = this.CredentialsAuthorize2(oQuery);

                return Ok(lModel);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (System.UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                // Plain Exceptions from the helper end up here, so texts such as "PIN invalid" or
                // "Credential not found" are passed to BadRequestResultForCSCAPI with
                // invalid_request.
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, e.Message));
            }
        }

        private OutputCredentialsAuthorize CredentialsAuthorize2(InputCredentialsAuthorize oQuery)
        {
            // Reads the caller's user name from the action arguments; if no UserName entry exists,
            // the dictionary indexer throws KeyNotFoundException, which the action returns as a
            // 400.
            var UserName = ActionContext.ActionArguments["UserName"] as string;

            #region Check
            var Output = new OutputCredentialsAuthorize();

            if (String.IsNullOrEmpty(oQuery.credentialID))
            {
                throw new Exception("oQuery.credentialID empty");
            }
            // Compares the list size with numSignatures: numSignatures 2 with two hashes passes,
            // while zero or three hashes throw. numSignatures is Required, so it is non-null by
            // this point.
            if ((oQuery.hash.Count == 0) || (oQuery.hash.Count != oQuery.numSignatures))
            {
                throw new Exception("oQuery.hash empty or invalid");
            }
            if (String.IsNullOrEmpty(oQuery.PIN))
            {
                throw new Exception("oQuery.PIN empty");
            }
            // The connection opened here is closed by the finally block below, which covers every
            // throw between the PIN check and the credential lookup.
            var conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string);
            conn.MyOpen();
            try
            {

            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = conn;
            // Fetches the stored password row for the user's alias, the right-trimmed VUNAME from
            // IUT; only the first row returned is used.
            cmd.CommandText = @"SELECT REC_PTR_PWD,PWD_PTR_PWD 
                                        FROM S_PTR_PWD WHERE ALI_PTR IN (SELECT RTRIM(VUNAME) FROM IUT WHERE ID_UTIL=?)";
            cmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = UserName;
            OleDbDataReader dr = cmd.ExecuteReader();
            var read = dr.Read();
            var _Rec_Pwd = false;
            string _Pwd_Pwd = null;
            if (read)
            {
                // A REC_PTR_PWD of "0" decrypts the base64 password with Encoding.Default, and any
                // other value uses Encoding.Unicode, so the flag decides which text the PIN is
                // compared against.
                _Rec_Pwd = dr["REC_PTR_PWD"].ToString().Trim() == "0" ? false : true;
                _Pwd_Pwd = dr["PWD_PTR_PWD"].ToString().Trim().DecryptFromb64(StringExtensions.Scrambling.DefaultScrambling, _Rec_Pwd ? Encoding.Unicode : Encoding.Default);
            }
            dr.Close();
            cmd.Dispose();
            // The reader is closed before this check, which separates a missing row ("PIN not
            // found") from a mismatch ("PIN invalid"); both stop before the credential lookup, and
            // the comparison is exact and case-sensitive.
            if (read)
            {
                if (_Pwd_Pwd != oQuery.PIN)
                {
                    throw new Exception("PIN invalid");
                }
            }
            else
            {
                throw new Exception("PIN not found");
            }

            cmd = new OleDbCommand();
            cmd.Connection = conn;
            // Finds the credential by IDCERT among the user's rows flagged CSC_API=1 for the fixed
            // provider string; info and list use the same filter, so the three endpoints agree on
            // which credentials exist.
            cmd.CommandText = @"SELECT CERTNAME
                                        FROM S_CERT WHERE CSC_API=1 AND CSC_PROVIDER='CSC:GARTAVAN Cloud Signature Services'
                                        AND ALI_PTR IN (SELECT RTRIM(VUNAME) FROM IUT WHERE ID_UTIL=?)
                                        AND IDCERT=?";
            cmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = UserName;
            // IDCERT is bound as a 16-character Char parameter after the user name, in the same
            // order as the two placeholders.
            cmd.Parameters.Add("?", OleDbType.Char, 16).Value = oQuery.credentialID;
            dr = cmd.ExecuteReader();
            read = dr.Read();
            string _Certificate = null;
            if (read)
            {
                _Certificate = dr["CERTNAME"].ToString().Trim();
            }
            dr.Close();
            cmd.Dispose();
            if (read)
            {
                // A matching row is not enough: the CERTNAME must also resolve to exactly one
                // certificate in the store, or the request fails with "Credential disabled".
                if (this.SelectCertificate(_Certificate) != null)
                {
                    // A fresh GUID string becomes the SAD, and the "SAD:" prefix keeps these
                    // entries apart from other keys in the shared default cache; expiresIn 60
                    // matches the 60-second absolute expiry set below.
                    var SAD = Guid.NewGuid().ToString();

                    Output.SAD = SAD;
                    Output.expiresIn = 60;
                    var Key = $"SAD:{SAD}";
                    // the SAD authorizes this credential and these hashes only
                    MemoryCache.Default.Set(key: Key, value: Tuple.Create(oQuery.credentialID, oQuery.hash), absoluteExpiration: DateTimeOffset.Now.AddSeconds(60));
                }
                else
                {
                    throw new Exception("Credential disabled");
                }
            }
            else
            {
                throw new Exception("Credential not found");
            }

            }
            finally
            {
                // Runs both on success and on every throw inside the try, so the connection is
                // released before the exception reaches the action.
                conn.Close();
            }
            #endregion

            return Output;
        }

        /// <summary>
        /// Requests extending the transaction authorization code associated to a previously issued SAD parameter value for a given set of signatures.
        /// </summary>
        /// <param name="oQuery">
        /// Query parameter
        /// </param>
        /// <returns>Returns a result.</returns>
        [Route("extendTransaction")]
        [HttpPost, ResponseType(typeof(OutputCredentialsExtendTransaction))]
        [SwaggerResponse(System.Net.HttpStatusCode.OK, Type = typeof(OutputCredentialsExtendTransaction))]
        [SwaggerResponse(System.Net.HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(System.Net.HttpStatusCode.Unauthorized)]
        [SwaggerResponse(System.Net.HttpStatusCode.Forbidden)]
        [SwaggerResponse(System.Net.HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult CredentialsExtendTransaction(InputCredentialsExtendTransaction oQuery)
        {
            try
            {
                // SAD is the only Required field here, so a body without it stops at this 400.
                if (!ModelState.IsValid)
                {
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));
                }

                var lModel = this.CredentialsExtendTransaction2(oQuery);

                return Ok(lModel);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (System.UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, e.Message));
            }
        }

        private OutputCredentialsExtendTransaction CredentialsExtendTransaction2(InputCredentialsExtendTransaction oQuery)
        {
            var Output = new OutputCredentialsExtendTransaction();

            #region Check
            // Contains followed by Remove consumes the old SAD, so it cannot be extended a second
            // time; Remove returns the stored credential-ID and hash tuple, or null if no entry is
            // found.
            var SADKey = $"SAD:{oQuery.SAD}";
            if (!MemoryCache.Default.Contains(SADKey))
            {
                throw new Exception("oQuery.SAD invalid or expired");
            }
            var SAD = MemoryCache.Default.Remove(SADKey);
            #endregion

            // The new SAD is a fresh GUID that holds the same payload for another 60 seconds. For
            // example, extending SAD A 50 seconds after it was issued gives SAD B, valid for 60
            // seconds from that moment, and A is gone.
            SADKey = Guid.NewGuid().ToString();
            Output.SAD = SADKey;
            Output.expiresIn = 60;
            SADKey = $"SAD:{SADKey}";
            MemoryCache.Default.Set(key: SADKey, value: SAD, absoluteExpiration: DateTimeOffset.Now.AddSeconds(60));
            return Output;
        }

        /// <summary>
        /// This service lets the clients obtain the information enabled for a given key.
        /// </summary>
        /// <param name="oQuery">
        /// Query parameter
        /// </param>
        /// <returns>Returns a result.</returns>
        [Route("info")]
        [HttpPost, ResponseType(typeof(OutputCredentialsInfo))]
        [SwaggerResponse(System.Net.HttpStatusCode.OK, Type = typeof(OutputCredentialsInfo))]
        [SwaggerResponse(System.Net.HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(System.Net.HttpStatusCode.Unauthorized)]
        [SwaggerResponse(System.Net.HttpStatusCode.Forbidden)]
        [SwaggerResponse(System.Net.HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult CredentialsInfo(InputCredentialsInfo oQuery)
        {
            try
            {
                // certificates, certInfo and authInfo are optional, so only a missing credentialID
                // fails here.
                if (!ModelState.IsValid)
                {
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));
                }

                var lModel = this.CredentialsInfo2(oQuery);

                return Ok(lModel);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (System.UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, e.Message));
            }
        }

        private OutputCredentialsInfo CredentialsInfo2(InputCredentialsInfo oQuery)
        {
            // Uses the same UserName action argument as authorize to scope the credential lookup
            // to the caller.
            var UserName = ActionContext.ActionArguments["UserName"] as string;

            var Output = new OutputCredentialsInfo();

            #region Check
            if (String.IsNullOrEmpty(oQuery.credentialID))
            {
                throw new Exception("oQuery.credentialID empty");
            }
            // Allows only: single, chain or none.
            if ((oQuery.certificates != null) && (oQuery.certificates != "single") && (oQuery.certificates != "chain") && (oQuery.certificates != "none"))
            {
                throw new Exception("oQuery.certificates invalid");
            }

            // This connection is closed right after the single lookup, before any certificate
            // work, so store access and chain building run without holding it.
            var conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string);
            conn.MyOpen();

            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = conn;
            // Runs the same user-scoped credential query as authorize and keeps only the first
            // row's CERTNAME.
            cmd.CommandText = @"SELECT CERTNAME
                                        FROM S_CERT WHERE CSC_API=1 AND CSC_PROVIDER='CSC:GARTAVAN Cloud Signature Services'
                                        AND ALI_PTR IN (SELECT RTRIM(VUNAME) FROM IUT WHERE ID_UTIL=?)
                                        AND IDCERT=?";
            cmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = UserName;
            cmd.Parameters.Add("?", OleDbType.Char, 16).Value = oQuery.credentialID;
            OleDbDataReader dr = cmd.ExecuteReader();
            var read = dr.Read();
            string _Certificate = null;
            if (read)
            {
                _Certificate = dr["CERTNAME"].ToString().Trim();
            }
            dr.Close();
            cmd.Dispose();
            conn.Close();
            if (read)
            {
                var _x509Cert = this.SelectCertificate(certname: _Certificate);
                if (_x509Cert != null)
                {
                    // multisign, lang, authMode and SCAL are fixed values and are not read from
                    // the credential.
                    Output.multisign = true;
                    Output.lang = "en-US";
                    // certInfo must be true, not merely present; null or false leaves every key
                    // and cert detail except certificates unset.
                    if (oQuery.certInfo == true)
                    {
                        // The key status shows whether the store copy has a private key; len is
                        // filled only when the public key is an RSACryptoServiceProvider, and
                        // other key types leave it unset.
                        Output.key.status = _x509Cert.HasPrivateKey ? "enabled" : "disabled";
                        RSACryptoServiceProvider rsaCSP = _x509Cert.PublicKey.Key as RSACryptoServiceProvider;
                        if (rsaCSP != null)
                        {
                            Output.key.len = rsaCSP.KeySize;
                        }
                        // The algorithm list is a fixed pair of OID strings, whatever the
                        // certificate's key.
                        Output.key.algo = new List<string>() { "1.2.840.113549.1.1.1", "1.2.840.113549.1.1.10" };

                        var _IsValid = false;
                        try
                        {
                            _IsValid = true;
                            Output.cert.status = _IsValid ? "valid" : "revoked";
                        }
                        catch
                        {
                        }
                        // The DN strings come from the X500 names, and serialNumber is the hex
                        // string that X509Certificate2 exposes.
                        Output.cert.issuerDN = _x509Cert.IssuerName.Name;
                        Output.cert.serialNumber = _x509Cert.SerialNumber;
                        Output.cert.subjectDN = _x509Cert.SubjectName.Name;
                        // The effective and expiration strings are local-time text, parsed back
                        // with the current culture and written as 14 digits yyyyMMddHHmmss
                        // followed by a literal Z, since Z is not a custom format specifier.
                        var StartDate = Convert.ToDateTime(_x509Cert.GetEffectiveDateString());
                        var EndDate = Convert.ToDateTime(_x509Cert.GetExpirationDateString());
                        Output.cert.validFrom = StartDate.ToString("yyyyMMddHHmmssZ", System.Globalization.CultureInfo.InvariantCulture);
                        Output.cert.validTo = EndDate.ToString("yyyyMMddHHmmssZ", System.Globalization.CultureInfo.InvariantCulture);
                    }
                    // A null certificates value acts like "single" and returns only the end-entity
                    // certificate as base64 DER; "none" matches neither branch and leaves the list
                    // null.
                    if ((oQuery.certificates == null) || (oQuery.certificates == "single"))
                    {
                        var _certBytes = _x509Cert.RawData;
                        Output.cert.certificates = new List<string>() { Convert.ToBase64String(_certBytes) };
                    }
                    else if (oQuery.certificates == "chain")
                    {
                        Output.cert.certificates = new List<string>();
                        // Build fills ChainElements starting from the certificate itself and
                        // moving towards the root, so index 0 of the output is the credential's
                        // own certificate, followed by its issuers as base64.
                        X509Chain chain = new X509Chain();
                        chain.Build(_x509Cert);
                        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
                        var enumerator = chain.ChainElements.GetEnumerator();
                        while(enumerator.MoveNext()) 
                        {
                            X509ChainElement x509ChainElement = enumerator.Current;
                            Output.cert.certificates.Add(Convert.ToBase64String(x509ChainElement.Certificate.RawData));
                        }
                    }

                    Output.authMode = "explicit";
                    Output.SCAL = "1";
                    // authInfo must be true to describe the PIN as a password prompt with format
                    // "A" and to mark OTP absent; otherwise PIN and OTP stay empty objects.
                    if (oQuery.authInfo == true)
                    {
                        Output.OTP.presence = "false";
                        Output.PIN.presence = "true";
                        Output.PIN.format = "A";
                        Output.PIN.label = "Password";
                        Output.PIN.description = "Please enter your password";
                    }
                }
                else
                {
                    throw new Exception("Credential disabled");
                }
            }
            else
            {
                throw new Exception("Credential not found");
            }
            #endregion

            return Output;
        }

        /// <summary>
        /// Splits certname on ";hash=", so "CN=Signer;hash=AB12" gives subject "CN=Signer" and
        /// thumbprint "AB12", then searches the current user's personal store. Thumbprint matches
        /// are narrowed by subject; with no thumbprint, or when none matches, the whole store is
        /// searched by subject. Only a single final match is returned; zero or several matches give
        /// null, which callers report as "Credential disabled".
        /// </summary>
        private X509Certificate2 SelectCertificate(string certname)
        {
            var _idcert = certname.Split(new string[] { ";hash=" }, StringSplitOptions.None);
            var subjectName = _idcert[0];
            var hashThumb = _idcert.Length > 1 ? _idcert[1] : null;
            X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            // OpenExistingOnly makes Open throw instead of creating a missing store, and that
            // exception comes back through the calling action as a 400.
            store.Open(OpenFlags.OpenExistingOnly);

            X509Certificate2Collection certificates = store.Certificates;
            X509Certificate2Collection filteredCertificates = null;
            if (!String.IsNullOrEmpty(hashThumb))
            {
                // With validOnly false, expired or untrusted certificates are still found.
                filteredCertificates = certificates.Find(X509FindType.FindByThumbprint, hashThumb, false);
            }
            if ((filteredCertificates == null) || (filteredCertificates.Count == 0))
            {
                // FindBySubjectName matches any certificate whose subject contains the text, so a
                // short subject can match several certificates and lead to null below.
                filteredCertificates = certificates.Find(X509FindType.FindBySubjectName, subjectName, false);
            }
            else
            {
                filteredCertificates = filteredCertificates.Find(X509FindType.FindBySubjectName, subjectName, false);
            }
            if ((filteredCertificates != null) && (filteredCertificates.Count == 1))
            {
                return filteredCertificates[0];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// This service lets the clients obtains the list of credentials’ identifiers available for the user.
        /// </summary>
        /// <param name="oQuery">
        /// Query parameter
        /// </param>
        /// <returns>Returns a result.</returns>
        [Route("list")]
        [HttpPost, ResponseType(typeof(OutputCredentialsList))]
        [SwaggerResponse(System.Net.HttpStatusCode.OK, Type = typeof(OutputCredentialsList))]
        [SwaggerResponse(System.Net.HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(System.Net.HttpStatusCode.Unauthorized)]
        [SwaggerResponse(System.Net.HttpStatusCode.Forbidden)]
        [SwaggerResponse(System.Net.HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult CredentialsList(InputCredentialsList oQuery)
        {
            try
            {
                // No field of the list body is Required, so this fails only when a value cannot be
                // bound, such as a maxResults that is not a number.
                if (!ModelState.IsValid)
                {
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));
                }

                var lModel = this.CredentialsList2(oQuery);

                return Ok(lModel);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (System.UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, e.Message));
            }
        }

        private OutputCredentialsList CredentialsList2(InputCredentialsList oQuery)
        {
            var UserName = ActionContext.ActionArguments["UserName"] as string;

            var Output = new OutputCredentialsList();

            #region Check
            // Any non-empty userID or pageToken fails with a 400, because the helper always lists
            // the caller's own credentials in full.
            if (!String.IsNullOrEmpty(oQuery.userID))
            {
                throw new Exception("oQuery.userID not supported");
            }
            if (!String.IsNullOrEmpty(oQuery.pageToken))
            {
                throw new Exception("oQuery.pageToken not supported");
            }
            // The using block disposes the connection even when the query throws.
            using (var conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                conn.MyOpen();

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = conn;
                cmd.CommandText = @"SELECT IDCERT,CERTNAME
                                        FROM S_CERT WHERE CSC_API=1 AND CSC_PROVIDER='CSC:GARTAVAN Cloud Signature Services'
                                        AND ALI_PTR IN (SELECT RTRIM(VUNAME) FROM IUT WHERE ID_UTIL=?)";
                cmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = UserName;
                // Holds the previous row's CERTNAME; because it starts as an empty string, the
                // first row is added unless its CERTNAME is also empty.
                string CSC_CertName = "";
                OleDbDataReader dr = cmd.ExecuteReader();
                while (dr.Read())
                { 
                    var _IdCert = dr["IDCERT"].ToString().Trim();
                    var _CertName = dr["CERTNAME"].ToString().Trim();
                    // Skips a row whose CERTNAME equals the row just before it, so only adjacent
                    // duplicates collapse: rows (A,x),(B,x),(C,y) give [A,C], while
                    // (A,x),(B,y),(C,x) give [A,B,C].
                    if (CSC_CertName != _CertName)
                    {
                        Output.credentialIDs.Add(_IdCert);
                        CSC_CertName = _CertName;
                    }
                }
                dr.Close();
                cmd.Dispose();
            }
            #endregion

            return Output;
        }
        #endregion
    }
}
