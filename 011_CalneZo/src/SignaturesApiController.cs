/*
 * Implements csc/v1/signatures/signHash, which signs a batch of client-supplied hashes with an RSA
 * private key held in an X509 certificate store. SignaturesSignHash checks the model state and
 * maps exceptions to 403, 401 or 400. SignaturesSignHash2 checks the inputs against OID whitelists
 * and checks the SAD in MemoryCache.Default against the credential and the hashes. It then looks
 * up the certificate name for the user and credential through OLE DB and locates the certificate
 * with SelectCertificate. Pkcs1SignatureFormatter signs each hash with PKCS#1 v1.5 or PSS padding,
 * and the SAD entry is removed after a full success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using System.ComponentModel.DataAnnotations;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Data.OleDb;
using System.Runtime.Caching;
using Owin;
using Swashbuckle.Swagger.Annotations;



namespace CalneZo
{
    [RoutePrefix("csc/v1/signatures")]
    [GroupName("CSC Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    public class SignaturesApiController : ApiController
    {
        //Object IDentifiers
        private const string OID_OIWSEC_SHA1 = "1.3.14.3.2.26";
        /// <summary>
        /// These OIDs are compared as exact strings against hashAlgo and signAlgo, so any other
        /// value or spelling is rejected in SignaturesSignHash2.
        /// </summary>
        private const string OID_OIWSEC_SHA256 = "2.16.840.1.101.3.4.2.1";
        private const string OID_OIWSEC_SHA384 = "2.16.840.1.101.3.4.2.2";
        private const string OID_OIWSEC_SHA512 = "2.16.840.1.101.3.4.2.3";
        private const string OID_RSA = "1.2.840.113549.1.1.1";
        private const string OID_RSASSA_PSS = "1.2.840.113549.1.1.10";

        // POST: csc/v1/signatures/signHash
        [HttpPost, Route("signHash")]
        [ResponseType(typeof(OutputSignaturesSignhash))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OutputSignaturesSignhash))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult SignaturesSignHash(InputSignaturesSignhash oQuery)
        {
            try
            {
                //if ModelState is not valid, then return 400 BadRequest
                if (!ModelState.IsValid)
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));

                OutputSignaturesSignhash oResult = SignaturesSignHash2(oQuery);
                return Ok(oResult);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                // Every validation failure in SignaturesSignHash2 throws a plain Exception, so it
                // reaches the client as a 400 invalid_request with the thrown message text.
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ex.Message));
            }
        }

        /// <summary>Subroutine SignaturesSignHash</summary>
        private OutputSignaturesSignhash SignaturesSignHash2(InputSignaturesSignhash oQuery)
        {
            // UserName comes from the action argument dictionary, not from the request body. If
            // the key is absent, the indexer throws KeyNotFoundException and the request ends as a
            // 400.
            string UserName = ActionContext.ActionArguments["UserName"] as string;

            OutputSignaturesSignhash oResult = new OutputSignaturesSignhash();
            if (string.IsNullOrEmpty(oQuery.credentialID))
            {
                throw new Exception("oQuery.credentialID empty");
            }
            // Required accepts an empty list, so an empty batch of hashes is rejected here
            // instead.
            if (oQuery.hash.Count == 0)
            {
                throw new Exception("oQuery.hash empty");
            }

            // hash algorithm
            if (string.IsNullOrEmpty(oQuery.hashAlgo))
            {
                throw new Exception("oQuery.hashAlgo empty");
            }
            // hashAlgo has no Required attribute, so a null value reaches the empty check above.
            // Only the four listed hash OIDs get past this check.
            if (oQuery.hashAlgo!= OID_OIWSEC_SHA1 && oQuery.hashAlgo != OID_OIWSEC_SHA256 && oQuery.hashAlgo != OID_OIWSEC_SHA384 && oQuery.hashAlgo != OID_OIWSEC_SHA512)
            {
                throw new Exception("oQuery.hashAlgo not supported");
            }

            // signature algorithm
            if (string.IsNullOrEmpty(oQuery.signAlgo))
            {
                throw new Exception("oQuery.signAlgo empty");
            }
            // The plain RSA OID later selects PKCS#1 v1.5 padding, and the RSASSA-PSS OID selects
            // PSS padding.
            if (oQuery.signAlgo != OID_RSA && oQuery.signAlgo != OID_RSASSA_PSS)
            {
                throw new Exception("oQuery.signAlgo not supported");
            }

            // SAD validation
            var TokenKey = string.Format("SAD:{0}", oQuery.SAD);
            // The cache entry must be a tuple of a credential ID and a list of authorized base64
            // hashes. A missing or expired entry, or one of any other type, becomes null through
            // the as cast.
            var Authorized = MemoryCache.Default.Get(TokenKey) as Tuple<string, List<string>>;
            // Every requested hash must appear in the authorized list, and Except ignores order
            // and duplicates. For example, if A and B are authorized, requests for B, for A twice,
            // or for B then A pass, while a request for A and C fails.
            if (Authorized == null || Authorized.Item1 != oQuery.credentialID || oQuery.hash.Except(Authorized.Item2).Any())
            {
                throw new Exception("oQuery.SAD invalid or expired");
            }

            //extract credential
            OleDbConnection cn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string);
            cn.MyOpen();
            OleDbCommand cmd = new OleDbCommand();
            cmd.Connection = cn;
            // Both values are bound through positional ? parameters, so the two Add calls must
            // stay in this order: UserName first, credentialID second. A row matches only if it is
            // flagged for this API and this provider and its ALI_PTR is among the user's trimmed
            // VUNAME values.
            cmd.CommandText = @"SELECT CERTNAME
                                            FROM S_CERT WHERE CSC_API=1 AND CSC_PROVIDER='CSC:GARTAVAN Cloud Signature Services'
                                            AND ALI_PTR IN (SELECT RTRIM(VUNAME) FROM IUT WHERE ID_UTIL=?)
                                            AND IDCERT=?";
            cmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = UserName;
            cmd.Parameters.Add("?", OleDbType.Char, 16).Value = oQuery.credentialID;
            OleDbDataReader r = cmd.ExecuteReader();
            // Only the first matching row is used, and its CERTNAME is trimmed before
            // SelectCertificate parses it.
            bool exist = r.Read();
            string certname = null;
            if (exist)
            {
                certname = r["CERTNAME"].ToString().Trim();
            }
            // The reader, command and connection are closed before any certificate work, so the
            // database is not held open during signing.
            r.Close();
            cmd.Dispose();
            cn.Close();

            // credential validation
            if (exist == true)
            {
                // A certificate name that matches no store entry, or more than one, yields null.
                // That case is reported as Credential disabled, not as Credential not found.
                X509Certificate2 certificate = SelectCertificate(certname);

                if(certificate != null)
                {
                    foreach (string OneHash in oQuery.hash)
                    {
                        //sign the hash
                        byte[] hashval = Convert.FromBase64String(OneHash);
                        // Each hash is base64-decoded and signed on its own. Invalid base64 throws
                        // FormatException, which aborts the whole batch as a 400.
                        byte[] ByteSigned = null;
                        if(oQuery.signAlgo == OID_RSASSA_PSS)
                        {
                            ByteSigned = Pkcs1SignatureFormatter(certificate, oQuery.hashAlgo, hashval, RSASignaturePadding.Pss);
                        }
                        else
                        {
                            ByteSigned = Pkcs1SignatureFormatter(certificate, oQuery.hashAlgo, hashval, RSASignaturePadding.Pkcs1);
                        }
                        // Signatures are added in the same order as the input hashes, so clients
                        // can pair them by index.
                        oResult.signatures.Add(Convert.ToBase64String(ByteSigned));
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

            // explicit timeout for SAD
            MemoryCache.Default.Remove(TokenKey);

            // The SAD entry was removed just above, so a successful call consumes it and a repeat
            // call with the same SAD fails the cache check. A request that threw earlier never
            // reaches that removal, and its SAD stays cached.
            return oResult;
        }

        /// <summary>
        /// Signs a digest that is already computed with the certificate's RSA private key; the OID
        /// only tells SignHash which digest algorithm is embedded, and the data is not hashed
        /// again. An OID outside the four handled here leaves algorithmName at its default, and the
        /// caller's hashAlgo check keeps such values out.
        /// </summary>
        private byte[] Pkcs1SignatureFormatter(X509Certificate2 certificate, string algorithm, byte[] hashval, RSASignaturePadding padding)
        {
            RSA key = certificate.GetRSAPrivateKey();

            HashAlgorithmName algorithmName = new HashAlgorithmName();
            if (algorithm == OID_OIWSEC_SHA1)
            {
                algorithmName = HashAlgorithmName.SHA1;
            }
            else if (algorithm == OID_OIWSEC_SHA256)
            {
                algorithmName = HashAlgorithmName.SHA256;
            }
            else if (algorithm == OID_OIWSEC_SHA384)
            {
                algorithmName = HashAlgorithmName.SHA384;
            }
            else if (algorithm == OID_OIWSEC_SHA512)
            {
                algorithmName = HashAlgorithmName.SHA512;
            }

            byte[] signed = key.SignHash(hashval, algorithmName, padding);
            // Clear releases the key after its single signature, and the caller's loop fetches a
            // fresh key for each hash.
            key.Clear();

            return signed;
        }

        /// <summary>
        /// Finds a certificate in the given store, by default the current user's personal store.
        /// certname may carry a thumbprint after ;hash=; for example, CN=Signer;hash=AB12 gives the
        /// subject CN=Signer and the thumbprint AB12.
        /// </summary>
        internal static X509Certificate2 SelectCertificate(string certname, StoreLocation storeLocation = StoreLocation.CurrentUser, StoreName storeName = StoreName.My)
        {
            string[] parts = certname.Split(new string[] { ";hash=" }, StringSplitOptions.None);
            string subjectName = parts[0];
            string thumbprint = parts.Length > 1 ? parts[1] : null;

            X509Store store = new X509Store(storeName, storeLocation);
            // With OpenExistingOnly, Open throws instead of creating the store when it does not
            // exist.
            store.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
            X509Certificate2Collection collec = store.Certificates;

            //search by thumbprint
            X509Certificate2Collection subcollec = null;
            if (string.IsNullOrEmpty(thumbprint) == false)
            {
                subcollec = collec.Find(X509FindType.FindByThumbprint, thumbprint, false);
            }
            // If the thumbprint matched, those hits are narrowed further by subject name. If there
            // was no thumbprint, or it matched nothing, the whole store is searched by subject
            // name. FindBySubjectName matches substrings, and validOnly set to false also returns
            // expired or untrusted certificates.
            if (subcollec == null || subcollec.Count == 0)
            {
                subcollec = collec.Find(X509FindType.FindBySubjectName, subjectName, false);
            }
            else
            {
                subcollec = subcollec.Find(X509FindType.FindBySubjectName, subjectName, false);
            }

            // Exactly one hit is required, so several subject matches return null just as no match
            // does.
            if (subcollec != null && subcollec.Count == 1)
            {
                //found the certificate
                return subcollec[0];
            }

            //not found
            return null;
        }

        /// <summary>Class InputSignaturesSignhash</summary>
        public class InputSignaturesSignhash
        {
            /// <summary>
            /// credentialID, SAD, hash and signAlgo are Required for model validation, while
            /// hashAlgo is checked by hand in SignaturesSignHash2.
            /// </summary>
            [Required, ForceLowerCase(false)] public string credentialID { get; set; }
            [Required, ForceLowerCase(false)] public string SAD { get; set; }
            [Required] public List<string> hash { get; set; }
            [ForceLowerCase(false)] public string hashAlgo { get; set; }
            [Required, ForceLowerCase(false)] public string signAlgo { get; set; }
            [ForceLowerCase(false)] public string signAlgoParams { get; set; }
            [ForceLowerCase(false)] public string clientData { get; set; }
        }

        /// <summary>Class OutputSignaturesSignhash</summary>
        public class OutputSignaturesSignhash
        {
            /// <summary>
            /// The list starts empty so signatures can be added without a null check. It ends up
            /// with one base64 signature per input hash.
            /// </summary>
            [Required] public List<string> signatures { get; set; } = new List<string>();
        }
    }
}
