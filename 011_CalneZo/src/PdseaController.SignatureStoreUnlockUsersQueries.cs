/*
 * Holds the signature-store, unlock, currency-decimals and user-list endpoints of the controller,
 * plus request and response shapes used by other actions. Each public action first rejects an
 * invalid ModelState with 400, then calls a private helper and turns exceptions into status codes.
 * Each helper follows the same sequence: UserEntity.Check against the caller's entity, holder and
 * function codes, then XSApiConnect, then a new XSAPIDocManager bound to the entity and a user
 * name, then one manager call. A zero result from that call is thrown as an exception carrying the
 * manager's ErrorString. Order lists for the manager are built as concatenated PDSREF fragments,
 * with every caller-supplied string passed through SecurityElement.Escape.
 */
using CalneZo.Requests.Common;
using static CalneZo.Requests.Common.GetUsers;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Net;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Description;
using XSWebApiLib;
using Newtonsoft.Json;
using static CalneZo.MyCompression;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Security;
using System.Security.Permissions;
using System.Security.Policy;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography.X509Certificates;



namespace CalneZo
{
    public partial class PdseaController : ApiController
    {
        /// <summary>
        /// Both bounds are nullable, so the off flag can be reported without a start or end.
        /// </summary>
        public class GetOffPdseaResponse
        {
            public bool off { get; set; }
            public DateTime? start { get; set; }
            public DateTime? end { get; set; }

        }

        public class SetOffPdseaSet : PdsHolderQuery
        {
            /// <summary>
            /// A missing off value binds as false and still passes Required, because a bool is
            /// never null.
            /// </summary>
            [Required]
            public bool off { get; set; }
            public DateTime? start { get; set; }
            public DateTime? end { get; set; }

        }

        public class SetOffPdseaResponse
        {
        }
        /// <summary>
        /// Held by the controller instance rather than passed in. Send2 gives this same value to
        /// the lock call and then sets it as the manager's ConnexionGUID, so the send runs under
        /// the GUID used for the lock.
        /// </summary>
        private string LockGUID;
        /// <summary>
        /// Locks the listed orders, then sends them. The send happens only when the lock call
        /// returns nonzero.
        /// </summary>
        private void Send2(PdseaController.SendPdseaStandardQuery oQuery)
        {

            // Check runs before the connection and the manager are created, so a caller who fails
            // it never reaches the document manager.
            UserEntity userEntity = new UserEntity();
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            XSApiConnect();

            // Created through Activator.CreateInstance and cast back, giving a new manager for
            // each call with no state carried over from earlier requests.
            object objectUM = Activator.CreateInstance(typeof(XSWebApiLib.XSAPIDocManager));
            XSWebApiLib.XSAPIDocManager oAPIDocManager = (XSWebApiLib.XSAPIDocManager)objectUM;

            // Entity and UserName scope every following manager call to the caller's entity and
            // holder.
            oAPIDocManager.Entity = oQuery.entitycode;
            oAPIDocManager.UserName = oQuery.holdercode;

            try
            {
                // ids are joined with commas, so ids [5, 9] are passed as "5,9".
                var flag = oAPIDocManager.UserLockFileList(3, string.Join(",", oQuery.ids.ToArray()), LockGUID);
                if (flag != 0)
                {

                    // Zip pairs ids and guids by position and stops at the shorter list, so extra
                    // entries in either list are dropped. In the lambda, r comes from ids and id
                    // comes from guids.
                    var idguidcoupling = oQuery.ids.Zip(oQuery.guids, (r, id) => new { reference = r, guid = id });
                    string references = string.Empty;

                    foreach (var el in idguidcoupling)
                    {
                        // Example: ids [5, 9] with guids ["a", "b"] build
                        // "<PDSREF>5<GUID>a</GUID></PDSREF><PDSREF>9<GUID>b</GUID></PDSREF>".
                        // Escape keeps characters such as < or & in a guid from breaking this
                        // markup.
                        references += "<PDSREF>" + el.reference.ToString() + "<GUID>" + SecurityElement.Escape(el.guid) + "</GUID></PDSREF>";
                    }
                    // The connection GUID must be set before SendFile, so the send is tied to the
                    // lock just taken.
                    oAPIDocManager.ConnexionGUID = LockGUID;
                    flag = oAPIDocManager.SendFile(references);
                }
                // flag is zero if the lock failed, in which case SendFile was skipped, or if
                // SendFile failed. Either way, ErrorString from the last call made becomes the
                // exception message.
                if (flag == 0)
                {
                    throw new Exception(oAPIDocManager.ErrorString);
                }
            }
            catch (Exception)
            {
                // Rethrows the same exception, keeping its original stack trace.
                throw;
            }
        }
        [Route("storesignaturelist")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult StoreSignatureList(PdseaController.StoreSignatureListPdseaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);

                StoreSignatureList2(oQuery);
                return Ok();
            }
            catch (Exception ex)
            {
                // The exception type decides the status: ForbiddenException gives 403,
                // UnauthorizedAccessException gives 401, and any other exception, including a
                // manager failure wrapped in Exception, becomes 400 carrying its message.
                if (ex is ForbiddenException) return StatusCode(HttpStatusCode.Forbidden);
                else if (ex is UnauthorizedAccessException) return StatusCode(HttpStatusCode.Unauthorized);
                else return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Builds one PDSREF fragment per id and passes the whole list to SignFileList in a single
        /// call. guids, secprottypes and signatures are read at the same index i as ids.
        /// </summary>
        private void StoreSignatureList2(PdseaController.StoreSignatureListPdseaStandardQuery oQuery)
        {

            UserEntity userEntity = new UserEntity();
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            XSApiConnect();

            object objectUM = Activator.CreateInstance(typeof(XSWebApiLib.XSAPIDocManager));
            XSWebApiLib.XSAPIDocManager oAPIDocManager = (XSWebApiLib.XSAPIDocManager)objectUM;

            oAPIDocManager.Entity = oQuery.entitycode;
            oAPIDocManager.UserName = oQuery.holdercode;

            try
            {
                string param = string.Empty;

                // ids drives the loop. If secprottypes is null, or guids or secprottypes is
                // shorter than ids, an exception is thrown before SignFileList is reached, and the
                // public action reports it as 400.
                for (var i = 0; i < oQuery.ids.Count; i++)
                {
                    param += "<PDSREF>" + oQuery.ids[i].ToString() + "<GUID>" + SecurityElement.Escape(oQuery.guids[i]) + "</GUID>";

                    // The protocol decides where the signature goes: Pkcs7, Smime and Cadesbes put
                    // it in a FAKE element, Password adds none, and every other protocol puts it
                    // in SIGN.
                    switch (oQuery.secprottypes[i])
                    {
                        case SignatureSecurityProtocol.Pkcs7:
                        case SignatureSecurityProtocol.Smime:
                        case SignatureSecurityProtocol.Cadesbes:
                            {
                                param += "<FAKE>" + SecurityElement.Escape(oQuery.signatures[i]) + "</FAKE>";
                                break;
                            }
                        // Password orders carry no signature value, so signatures[i] is not read
                        // for them.
                        case SignatureSecurityProtocol.Password:
                            {
                                break;
                            }
                        default:
                            {
                                param += "<SIGN>" + SecurityElement.Escape(oQuery.signatures[i]) + "</SIGN>";
                                break;
                            }
                    }

                    // Certificate details are added only for non-password protocols, and only when
                    // a certificateselector was sent. The same selector and recalert are repeated
                    // in every such order's fragment.
                    if (oQuery.secprottypes[i] != SignatureSecurityProtocol.Password)
                    {
                        if (oQuery.certificateselector != null)
                        {
                            // recalert is written as "1" or "0". Example: id 7, guid "g", Smime,
                            // signature "AB", selector name "n", serial "s", thumbprint "t" and
                            // recalert true give
                            // "<PDSREF>7<GUID>g</GUID><FAKE>AB</FAKE><COMMONNAME>n</COMMONNAME><SERIAL>s</SERIAL><THUMBPRINT>t</THUMBPRINT><RECALERT>1</RECALERT></PDSREF>".
                            param += "<COMMONNAME>" + SecurityElement.Escape(oQuery.certificateselector.name) + "</COMMONNAME><SERIAL>" + SecurityElement.Escape(oQuery.certificateselector.serial) + "</SERIAL><THUMBPRINT>" + SecurityElement.Escape(oQuery.certificateselector.thumbprint) + "</THUMBPRINT><RECALERT>" + (oQuery.recalert ? "1" : "0") + "</RECALERT>";
                        }
                    }

                    // Closing the fragment after the optional certificate block keeps that block
                    // inside its order's PDSREF.
                    param += "</PDSREF>";
                }

                // A zero return is turned into one exception carrying ErrorString for the whole
                // list. The code does not look at which order failed.
                if (oAPIDocManager.SignFileList(param) == 0)
                {
                    throw new Exception(oAPIDocManager.ErrorString);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        [Route("unlock")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Unlock(UnlockPdseaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);

                NoPayloadResponse response = new NoPayloadResponse();
                Unlock2(oQuery);
                return Ok(response);
            }
            catch (Exception ex)
            {
                // Same mapping as StoreSignatureList: 403, 401, otherwise 400 with the message.
                if (ex is ForbiddenException) return StatusCode(HttpStatusCode.Forbidden);
                else if (ex is UnauthorizedAccessException) return StatusCode(HttpStatusCode.Unauthorized);
                else return BadRequest(ex.Message);
            }
        }
        /// <summary>
        /// Releases the locks on the listed orders in one manager call.
        /// </summary>
        private void Unlock2(PdseaController.UnlockPdseaStandardQuery oQuery)
        {

            UserEntity userEntity = new UserEntity();
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            XSApiConnect();

            object objectUM = Activator.CreateInstance(typeof(XSWebApiLib.XSAPIDocManager));
            XSWebApiLib.XSAPIDocManager oAPIDocManager = (XSWebApiLib.XSAPIDocManager)objectUM;

            oAPIDocManager.Entity = oQuery.entitycode;
            // When issupea is set, the manager call runs under the fixed user name "$SuperV$"
            // instead of the holder code. The earlier Check still uses holdercode.
            oAPIDocManager.UserName = oQuery.issupea ? "$SuperV$" : oQuery.holdercode;

            try
            {
                // ids are comma-joined as in Send2, so [3, 4] becomes "3,4". The second argument
                // is always the empty string here, whereas Send2 passes LockGUID to its lock call.
                if (oAPIDocManager.UserUnlockFileList(string.Join(",", oQuery.ids.ToArray()), string.Empty) == 0)
                {
                    throw new Exception(oAPIDocManager.ErrorString);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        [Route("getdecimals")]
        [HttpPost]
        [ResponseType(typeof(GetDecimalsResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(GetDecimalsResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getdecimals(PdsHolderQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);

                GetDecimalsResponse response = getdecimals2(oQuery);
                return Ok(response);
            }
            catch (Exception ex)
            {
                // Same mapping as StoreSignatureList: 403, 401, otherwise 400 with the message.
                if (ex is ForbiddenException) return StatusCode(HttpStatusCode.Forbidden);
                else if (ex is UnauthorizedAccessException) return StatusCode(HttpStatusCode.Unauthorized);
                else return BadRequest(ex.Message);
            }
        }
        private GetDecimalsResponse getdecimals2(PdsHolderQuery oQuery)
        {
            // Created before the checks, but returned only if every step after it succeeds.
            GetDecimalsResponse response = new GetDecimalsResponse();
            UserEntity userEntity = new UserEntity();
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            XSApiConnect();

            object objectUM = Activator.CreateInstance(typeof(XSWebApiLib.XSAPIDocManager));
            XSWebApiLib.XSAPIDocManager oAPIDocManager = (XSWebApiLib.XSAPIDocManager)objectUM;

            oAPIDocManager.Entity = oQuery.entitycode;
            oAPIDocManager.UserName = oQuery.holdercode;

            try
            {
                // A nonzero result means DecimalsOfCurrency holds JSON text to parse. Zero throws
                // with ErrorString.
                if (oAPIDocManager.LoadDecimalsOfCurrency() != 0)
                {
                    // Untyped DeserializeObject yields a Newtonsoft token tree (object, array or
                    // value), which matches decimals being typed object. The JSON shape reaches
                    // the client as the manager produced it.
                    response.decimals = JsonConvert.DeserializeObject(oAPIDocManager.DecimalsOfCurrency);
                }
                else
                {
                    throw new Exception(oAPIDocManager.ErrorString);
                }
            }
            catch (Exception)
            {
                throw;
            }

            return response;
        }

        [Route("getusers")]
        [HttpPost]
        [ResponseType(typeof(List<UserResponse>))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<UserResponse>))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getusers(GetUsers.GetQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);

                GetUsers getMyUsers = new GetUsers();
                var result = getMyUsers.Get(ActionContext, oQuery);

                return Ok(result);
            }
            catch (Exception ex)
            {
                // Same mapping as StoreSignatureList: 403, 401, otherwise 400 with the message.
                if (ex is ForbiddenException) return StatusCode(HttpStatusCode.Forbidden);
                else if (ex is UnauthorizedAccessException) return StatusCode(HttpStatusCode.Unauthorized);
                else return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// RegularExpressionAttribute accepts a value only when the match covers the whole string.
        /// So entity must be exactly "$AA$" or one to eight letters, digits or underscores. Null or
        /// empty values skip the regex and are left to Required.
        /// </summary>
        public class AddPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }
            /// <summary>
            /// Allows any one to eight characters except a newline, so client, unlike service, may
            /// hold spaces or punctuation.
            /// </summary>
            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }
            [Required]
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }
            /// <summary>
            /// Optional and may be empty: zero to eight characters.
            /// </summary>
            [RegularExpression(@"^.{0,8}$")]
            public string application { get; set; }
            [MaxLength(128)]
            public string reference { get; set; }
            [MaxLength(128)]
            public string extreference0 { get; set; }
            [MaxLength(128)]
            public string extreference1 { get; set; }
            [MaxLength(128)]
            public string extreference2 { get; set; }
            [MaxLength(128)]
            public string extreference3 { get; set; }
            [MaxLength(128)]
            public string extreference4 { get; set; }
            [MaxLength(128)]
            public string extreference5 { get; set; }
            [MaxLength(128)]
            public string extreference6 { get; set; }
            [MaxLength(128)]
            public string extreference7 { get; set; }
            [MaxLength(128)]
            public string extreference8 { get; set; }
            [MaxLength(128)]
            public string extreference9 { get; set; }
            [MaxLength(50)]
            public string description { get; set; }

            public bool useinternalworkflow { get; set; }
            public bool useprepauto { get; set; }
            public bool authdupfile { get; set; }
            [MaxLength(256)]
            public string filename { get; set; }
            /// <summary>
            /// Tells how filedata is compressed. EnumDataType rejects numeric values that are not
            /// members of CompressionType.
            /// </summary>
            [EnumDataType(typeof(CompressionType))]
            public CompressionType filedatacompression { get; set; }
            /// <summary>
            /// Checked only against the base64 alphabet; length and padding are not validated here.
            /// Required rejects an empty string.
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string filedata { get; set; }
            /// <summary>
            /// Defaults to true when the JSON leaves the field out, while the other bools in this
            /// class default to false.
            /// </summary>
            public bool globalreject { get; set; } = true;

        }

        /// <summary>
        /// Uses the same entity, service, client and application patterns as AddPdseaStandardQuery,
        /// applied to the new* fields.
        /// </summary>
        public class AssignPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string newentitycode { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string newservicecode { get; set; }
            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string newclientcode { get; set; }
            /// <summary>
            /// Typed as SignatureProtocol, while AddPdseaStandardQuery uses Protocol.
            /// </summary>
            [Required]
            [EnumDataType(typeof(SignatureProtocol))]
            public SignatureProtocol newprotocol { get; set; }
            [RegularExpression(@"^.{0,8}$")]
            public string newapplication { get; set; }
            public bool selfpreparation { get; set; }
            public bool internalsignature { get; set; }
        }

        public class CheckAssignContractQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }
            [Required]
            [EnumDataType(typeof(SignatureProtocol))]
            public SignatureProtocol protocol { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }
            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }
            /// <summary>
            /// Required on a bool never fails, because a missing value binds as false.
            /// </summary>
            [Required]
            public bool isinternalsignature { get; set; }
        }

        public class CheckAssignContractListQuery : PdsHolderQuery
        {
            [Required]
            [EnsureOneElement]
            public List<CheckAssignContractQuery> contracts { get; set; }
        }

        /// <summary>
        /// Has the same five fields as CheckAssignContractQuery but no validation attributes, since
        /// it only carries results back.
        /// </summary>
        public class CheckAssignContractPermission
        {
            public string entity { get; set; }
            public SignatureProtocol protocol { get; set; }
            public string service { get; set; }
            public string client { get; set; }
            public bool isinternalsignature { get; set; }
        }

        public class CheckAssignContractListResponse
        {
            public List<CheckAssignContractPermission> contracts { get; set; }
        }

        public class CertificatesListPdseaResponse
        {
            public string cid { get; set; }
            public string cscprovname { get; set; }
            public string cscprovpath { get; set; }
        }

        /// <summary>
        /// Public fields rather than properties. Newtonsoft.Json binds public fields, so certvalue,
        /// id and commonname are still read from the request body.
        /// </summary>
        public class CheckCertValidityPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// Same base64-alphabet pattern as DataHCA.certvalue. Required adds the non-empty rule
            /// that DataHCA does not have.
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string certvalue;
            [Required]
            public long id;
            [Required]
            [MaxLength(255)]
            public string commonname;
        }

        public class CheckCertValidityPdseaResponse
        {
            public bool valid { get; set; }
            public string seal { get; set; }
            public string newautcert { get; set; }
            public string newenccert { get; set; }
        }

        public class CheckCertOCSPPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string certlist;
            /// <summary>
            /// EnumDataType rejects numeric values that are not members of PkiType.
            /// </summary>
            [Required]
            [EnumDataType(typeof(PkiType))]
            public PkiType pkitype;
        }

        public class CheckCertOCSPPdseaResponse
        {
            public bool valid { get; set; }
            public string prooflist { get; set; }
        }

        public class EbicsUserIDsListPdseaResponse
        {
            public string entitycode { get; set; }
            public string bankname { get; set; }
            public string bankurl { get; set; }
            public string identitycode { get; set; }
            public string hostid { get; set; }
            public DateTime? idate { get; set; }
            public string partnerid { get; set; }
            public string userid { get; set; }
            public string cid { get; set; }
            public string service { get; set; }
            public string client { get; set; }
            public bool freesel { get; set; }
            public string cscprovname { get; set; }
            public string cscprovpath { get; set; }
        }

        public class ExistPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }
            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }
            [Required]
            [SHA256List]
            public string[] hashlist { get; set; }
        }

        public class ExistPdseaStandardResponse
        {
            public List<bool> exist { get; set; }
        }

        public class CertProviderType
        {
            public string name { get; set; }
            public string path { get; set; }
        }

        public class CertProviderTypesResponse
        {
            public List<CertProviderType> types { get; set; }
        }

        public class HolderInfoPdseaResponse
        {
            public bool initialized { get; set; }
            public bool dblauth { get; set; }
        }

        public class RefusedTransAmountList
        {
            public int remid { get; set; }
            public int transid { get; set; }
            public string currency { get; set; }
            public string othptrrefamount { get; set; }
        }

        public class RemittanceAsDetail
        {
            public int remid { get; set; }
            public string hp_ref { get; set; }
            public string hp_name { get; set; }
            public string hp_account { get; set; }
            public string hp_ultimate { get; set; }
            public string hp_date { get; set; }
            public bool toretrievereftranlist { get; set; }
            public List<RefusedTransAmountList> reftransamountlist { get; set; }
            public int recordnb { get; set; }
            public string currency { get; set; }
            public int decnb { get; set; }
            public string amountot { get; set; }
            public string signedtot { get; set; }
            public string refusedtot { get; set; }
            public string pendingtot { get; set; }
            public string othptracctot { get; set; }
            public string othptrreftot { get; set; }
        }

        public class RemittanceAsDetailPdseaResponse
        {
            public int virement { get; set; }
            public int rang { get; set; }
            public int nbremise { get; set; }
            public bool issortamount { get; set; }
            public int decnb { get; set; }
            public string sepmil { get; set; }
            public string sepdec { get; set; }
            public string ptrname { get; set; }
            public string currencyref { get; set; }
            public List<RemittanceAsDetail> remlist { get; set; }
        }

        public class RefTransactionRecord
        {
            public int remid { get; set; }
            public string id { get; set; }
            public string transtatus { get; set; }
            public string amount { get; set; }
            public string notes { get; set; }
            public List<string> coldata { get; set; }
        }

        public class RefTransactionPdseaResponse
        {
            public int ncol { get; set; }
            public int colamount { get; set; }
            public int nrecord { get; set; }
            public string header { get; set; }
            public string sepmil { get; set; }
            public string sepdec { get; set; }
            public int nbremise { get; set; }
            public int nbrefremise { get; set; }
            public List<string> remlist { get; set; }
            public List<RefTransactionRecord> translist { get; set; }
        }

        public class RefRemittance
        {
            public int remid { get; set; }
            public int recordnb { get; set; }
            public string remstatus { get; set; }
            public List<string> refusalreclist { get; set; }
        }

        public class RefRemittancePdseaResponse
        {
            public int nbremise { get; set; }
            public string sepmil { get; set; }
            public string sepdec { get; set; }
            public List<RefRemittance> remlist { get; set; }
        }
        
        public class SignatoriesPdseaQuery : PdsHolderQuery
        {
            [Required]
            public int id { get; set; }
        }

        public class SignatoryPdseaResponse
        {
            public string firstname { get; set; }
            public string lastname { get; set; }
        }

        public class SignatoriesPdseaResponse
        {
            public List<SignatoryPdseaResponse> allowed { get; set; }
            public bool all { get; set; }
        }

        public class ParaphFilePdseaResponse
        {
            public string seal { get; set; }
            public paraphState state { get; set; }
        }

        public class LockPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// Required on an int never fails, because a missing locktype binds as 0.
            /// </summary>
            [Required]
            public int locktype { get; set; }
            /// <summary>
            /// Accepts 32 hex digits in 8-4-4-4-12 groups, where each hyphen and each brace is
            /// optional, so both the hyphenated and the plain 32-digit forms pass, and braces need
            /// not come in pairs. The field itself is optional, and null skips the check.
            /// </summary>
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string guid { get; set; }
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }
        }

        public class ParapherData
        {
            [Required]
            public int remittancenum { get; set; }
            public string refrec { get; set; }
            public string waitrec { get; set; }
            public string notes { get; set; }
        }

        public class ParapherPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// Same GUID pattern as LockPdseaStandardQuery.guid, but here the value is required.
            /// </summary>
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string guid { get; set; }
            [Required]
            public string id { get; set; }
            public string cred { get; set; }
            public int nremise { get; set; }
            /// <summary>
            /// The hca* fields use the same checks as DataHCA's signature, newautcert, newenccert,
            /// certvalue and commonname.
            /// </summary>
            [RegularExpression(@"^[0-9A-Fa-f]+$")]
            public string hcasign { get; set; }
            [MaxLength(255)]
            public string hcanewcertauth { get; set; }
            [MaxLength(255)]
            public string hcanewcertchif { get; set; }
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string hcacertvalue { get; set; }
            [MaxLength(255)]
            public string hcacn { get; set; }
            /// <summary>
            /// ParapherData.remittancenum is marked Required, but as an int a missing value binds
            /// as 0.
            /// </summary>
            public List<ParapherData> parapherdata { get; set; }
        }

        public partial class DeletePdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// Declared as a public field, which Newtonsoft.Json still binds from the request body.
            /// </summary>
            [Required]
            [MaxLength(250)]
            public string comment;
        }
    }
}
