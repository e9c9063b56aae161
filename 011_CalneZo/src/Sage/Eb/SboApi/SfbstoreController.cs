/*
 * Exposes a POST-only HTTP API under v1/store that lists banks and services from an OLE DB
 * database, and lists and returns files held by a SobCOM store. Every public action follows one
 * shape: reject an invalid model state, call a private worker whose name ends in 2, then map
 * ForbiddenException to 403, UnauthorizedAccessException to 401, NotFoundException to 404 where it
 * is caught, and any other exception to 400 with its message. Database workers open a connection
 * from the ConnectionString action argument and build response lists row by row. Store workers
 * pass the Tenant, CodeID and UserName action arguments to ListStoreRequest or GetStoreRequest,
 * which parse the XML the store returns. No state is kept between requests.
 */
using CalneZo;

using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml;

using Swashbuckle.Swagger.Annotations;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Net.Http;
using System.Text.RegularExpressions;

namespace Sage.Eb.SboApi
{
    /// <summary>
    /// The prefix joins each action's Route, so List answers at v1/store/list. Every action is
    /// HttpPost and binds its complex query parameter from the request body.
    /// </summary>
    [RoutePrefix("v1/store")]
    [GroupName("SFB Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    [LicenceMode(LicenceProfil.SfbOnly)]
    public class SfbstoreController : ApiController
    {
        /// <summary>
        /// Query for bankdefinitionlist. Neither field is Required, and a RegularExpression check
        /// passes null, so both may be omitted. BankDefinitionList2 then picks its SQL by which
        /// field is non-null.
        /// </summary>
        public class BankDefinitionListQuery
        {
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string octaveid { get; set; }
            
            /// <summary>
            /// socid has no format check here, yet when present BankDefinitionList2 strips braces
            /// and hyphens from it and matches the result against ID_ENTREPRISE_OTHE.
            /// </summary>
            public string socid { get; set; }

            public void validate() 
            { 

            }
        }

        /// <summary>
        /// One bank row: bic comes from IDBIC and name from NOM, both trimmed.
        /// </summary>
        public class BankDefinitionListResponse
        {
            public string bic { get; set; }
            public string name { get; set; }
        }

        /// <summary>
        /// One service row, also the base of the category-filtered list: service and description
        /// come from VXNAME and LIBELLE, statement from INFSFIC.RECEPTONLY and payment from
        /// INFSFIC.EMITONLY.
        /// </summary>
        public class ServiceDefinitionListResponse
        {
            public string service { get; set; }
            public string description { get; set; }
            public bool statement { get; set; }
            public bool payment { get; set; }
        }

        /// <summary>
        /// All four fields are Required, so a missing one fails ModelState and the action returns
        /// 400 before any database work.
        /// </summary>
        public class BankCategServiceListQuery
        {
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string octaveid { get; set; }
            [Required]
            public string socid { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,11}$")]
            public string bic { get; set; }
            /// <summary>
            /// category is cast to int and bound as the CAT_SERVICE parameter.
            /// </summary>
            [Required]
            public vfsCategoryType category { get; set; }

            public void validate() 
            { 

            }
        }

        /// <summary>
        /// Adds no members; it gives the category-filtered list its own response type.
        /// </summary>
        public class BankCategServiceListResponse : ServiceDefinitionListResponse
        { 
        }
        
        /// <summary>
        /// Query for the list action. octaveid, socid and service are Required, and octaveid and
        /// service are limited to 1 to 8 letters or digits.
        /// </summary>
        public class ListStoreQuery
        {
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string octaveid { get; set; }
            [Required]
            public string socid { get; set; }
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string service { get; set; }
            [RegularExpression(@"^[a-zA-Z0-9]{0,11}$")]
            public string bic { get; set; } // Optional : only in B1000 v3.00 compatibility mode
            /// <summary>
            /// Throws ArgumentException unless socid parses as a Guid; Guid.TryParse accepts both
            /// the braced and the bare hyphenated forms.
            /// </summary>
            public void validate()
            {
                Guid oGuid;
                if (string.IsNullOrEmpty(this.socid) || !Guid.TryParse(this.socid, out oGuid))
                    throw new ArgumentException("Valeur incorrecte du paramètre socid");
            }
        }

        /// <summary>
        /// One listed file. bic is filled only when Program.b1000Compatibility is set; otherwise it
        /// is null.
        /// </summary>
        public class ListStoreResponse
        {
            public string fileid { get; set; }
            public string filename { get; set; }
            public string bic { get; set; }
        }

        /// <summary>
        /// Turns a ListStoreQuery into response items by asking the store for its file list as XML
        /// and projecting each //filelist/item node.
        /// </summary>
        private class ListStoreRequest
        {
            public List<ListStoreResponse> GetResponse(ListStoreQuery oQuery, string tenant, string codeid, string emailAddress)
            {
                List<ListStoreResponse> oResponse = new List<ListStoreResponse>();

                // Outside compatibility mode the caller's bic is ignored, so no item is filtered
                // out.
                string szBIC = (Program.b1000Compatibility ? oQuery.bic : null);

                SobCOM oStore = new SobCOM(tenant, codeid, emailAddress);
                string result = oStore.getStoreList(oQuery);

                // With XmlResolver set to null, LoadXml resolves no external DTDs or entities.
                // Malformed XML throws XmlException, which the list action turns into 400.
                XmlDocument oResult = new XmlDocument { XmlResolver = null };
                oResult.LoadXml(result);
                foreach (XmlNode oNode in oResult.SelectNodes("//filelist/item"))
                {
                    string szCompatBIC = null;
                    if (Program.b1000Compatibility) // Create item only if BIC matches
                    {
                        // In compatibility mode every item must carry a bic element with a text
                        // node, or the dereference throws and the whole request ends in 400. A
                        // null requested bic keeps every item. An empty string is not null, so it
                        // is compared like any other value: a requested "AAAA" keeps only items
                        // whose bic is "AAAA".
                        szCompatBIC = oNode["bic"].FirstChild.Value;
                        if (szBIC != null && szBIC != szCompatBIC)
                            continue;
                    }

                    // id and physfilename must also exist on every item. Path.GetFileName drops
                    // the directory part, so "C:\store\in\f1.xml" is returned as "f1.xml".
                    ListStoreResponse oList = new ListStoreResponse
                    {
                        fileid = oNode["id"].FirstChild.Value, 
                        filename = Path.GetFileName(oNode["physfilename"].FirstChild.Value),
                        bic = szCompatBIC
                    };
                    oResponse.Add(oList);
                }
                return oResponse;
            }
        }

        /// <summary>
        /// Query shared by get, peek and mark. Its attributes let a lowercase service and letters
        /// in fileid pass ModelState; validate is stricter.
        /// </summary>
        public class GetStoreQuery
        {
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string octaveid { get; set; }

            [Required]
            public string socid { get; set; }

            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string service { get; set; }

            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string fileid { get; set; }

            /// <summary>
            /// Throws ArgumentException on the first failing field: octaveid must be 1 to 8 letters
            /// or digits, socid a Guid, service 1 to 8 uppercase letters or digits, and fileid
            /// non-empty digits. For example, service "abc1" passes the attribute but fails here,
            /// and fileid "12a" also fails here.
            /// </summary>
            public void validate() 
            { 
                if (string.IsNullOrEmpty(this.octaveid) || this.octaveid.Length > 8 || !Regex.IsMatch(this.octaveid, @"^[a-zA-Z0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre octaveid");
                Guid oGuid;
                if (string.IsNullOrEmpty(this.socid) || !Guid.TryParse(this.socid, out oGuid))
                    throw new ArgumentException("Valeur incorrecte du paramètre socid");
                if (string.IsNullOrEmpty(this.service) || this.service.Length > 8 || !Regex.IsMatch(this.service, @"^[A-Z0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre service");
                if (string.IsNullOrEmpty(this.fileid) || !Regex.IsMatch(this.fileid, @"^[0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre fileid");
            }
        }

        /// <summary>
        /// Empty subclasses give peek and mark their own parameter types while keeping every
        /// GetStoreQuery rule.
        /// </summary>
        public class PeekStoreQuery : GetStoreQuery { }
        public class MarkStoreQuery : GetStoreQuery { }
        
        public class GetStoreResponse
        {
            /// <summary>
            /// Holds the base64 text of the whole file.
            /// </summary>
            public string filedata { get; set; }
        }

        public class PeekStoreResponse
        {
            public string filedata { get; set; }
        }

        /// <summary>
        /// Has no members, so a successful mark returns an empty object.
        /// </summary>
        public class MarkStoreResponse { }

        /// <summary>
        /// Three store operations over one GetStoreQuery. Each builds a fresh SobCOM from tenant,
        /// code id and user name, and none of them shares state.
        /// </summary>
        private class GetStoreRequest
        {
            /// <summary>
            /// Fetches the file's XML descriptor and requires exactly one //filedata/item. It then
            /// reads the file at that item's physfilename path from the file system and returns the
            /// bytes base64 encoded.
            /// </summary>
            public GetStoreResponse GetResponse(GetStoreQuery oQuery, string tenant, string codeid, string emailAddress)
            {
                GetStoreResponse oResponse = new GetStoreResponse();

                SobCOM oStore = new SobCOM(tenant, codeid, emailAddress);
                string result = oStore.getStorefile(oQuery);

                XmlDocument oResult = new XmlDocument { XmlResolver = null };
                oResult.LoadXml(result);
                XmlNodeList oList = oResult.SelectNodes("//filedata/item");
                // Zero matches and several matches are both treated as not found. The count is
                // logged as a warning, for example "2 File found.", and NotFoundException becomes
                // 404 in the action.
                if (oList.Count == 1)
                {
                    // The whole file is loaded into memory, and its base64 text is about four
                    // thirds of its size: 3000 bytes become 4000 characters.
                    byte[] filedata = File.ReadAllBytes(oList[0]["physfilename"].FirstChild.Value);
                    oResponse.filedata = Convert.ToBase64String(filedata);
                }
                else
                {
                    ApiEventSource.Log.Warning(string.Format("{0} File found.", oList.Count));
                    throw new NotFoundException();
                }

                // setFileRead runs only after the file was found and encoded. On a 404 or a read
                // failure it is not called.
                oStore.setFileRead(oQuery);

                return oResponse;
            }

            /// <summary>
            /// Performs the same lookup, count check and encoding as GetResponse, but never calls
            /// setFileRead.
            /// </summary>
            public PeekStoreResponse PeekResponse(GetStoreQuery oQuery, string tenant, string codeid, string emailAddress)
            {
                PeekStoreResponse oResponse = new PeekStoreResponse();

                SobCOM oStore = new SobCOM(tenant, codeid, emailAddress);
                string result = oStore.getStorefile(oQuery);

                XmlDocument oResult = new XmlDocument { XmlResolver = null };
                oResult.LoadXml(result);
                XmlNodeList oList = oResult.SelectNodes("//filedata/item");
                if (oList.Count == 1)
                {
                    byte[] filedata = File.ReadAllBytes(oList[0]["physfilename"].FirstChild.Value);
                    oResponse.filedata = Convert.ToBase64String(filedata);
                }
                else
                {
                    ApiEventSource.Log.Warning(string.Format("{0} File found.", oList.Count));
                    throw new NotFoundException();
                }

                return oResponse;
            }

            /// <summary>
            /// Calls setFileRead alone. No file lookup or count check happens here, so this method
            /// throws no NotFoundException of its own.
            /// </summary>
            public MarkStoreResponse MarkResponse(GetStoreQuery oQuery, string tenant, string codeid, string emailAddress)
            {
                MarkStoreResponse oResponse = new MarkStoreResponse();

                SobCOM oStore = new SobCOM(tenant, codeid, emailAddress);
                oStore.setFileRead(oQuery);

                return oResponse;
            }
        }

        #region Bank list 

        /// <summary>
        /// Bank list action; it returns 200 with a list that may be empty.
        /// </summary>
        [Route("bankdefinitionlist")]
        [HttpPost]
        [ResponseType(typeof(List<BankDefinitionListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<BankDefinitionListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult BankDefinitionList(BankDefinitionListQuery oQuery)
        {
            // The specific catches must stay ahead of catch (Exception). That last clause turns
            // every remaining failure, SQL and casting errors included, into 400 with the
            // exception text.
            try
            {
                // Model validation covers only the attribute rules; an octaveid containing a
                // symbol returns 400 with the ModelState errors.
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                List<BankDefinitionListResponse> oResponse = BankDefinitionList2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Chooses one of three SQL queries. A non-null socid wins, then a non-null octaveid;
        /// otherwise it lists all entities with TYPE_PARTENAIRE=1 and VALIDITE_CONTRAT=0, with no
        /// contract filter.
        /// </summary>
        private List<BankDefinitionListResponse> BankDefinitionList2(BankDefinitionListQuery oQuery)
        {
            List<BankDefinitionListResponse> oResponse = new List<BankDefinitionListResponse>();

            // The dictionary indexer throws when the ConnectionString argument is absent; a
            // non-string value becomes null through the as cast.
            using (OleDbConnection oConn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConn.MyOpen();
                OleDbCommand oCmd = new OleDbCommand();
                oCmd.Connection = oConn;
                if (oQuery.socid != null)
                {
                    // DISTINCT collapses duplicate IDBIC/NOM pairs that the WMCONTRACT join can
                    // produce; the unfiltered query has no DISTINCT.
                    oCmd.CommandText =
@"SELECT DISTINCT E2.IDBIC,E1.NOM FROM WMCONTRACT,ENTITE E1,SIGN_ENT E2 WHERE 
E1.VPNAME=E2.VPNAME AND E1.TYPE_PARTENAIRE=1 AND E1.VALIDITE_CONTRAT=0
AND WMCONTRACT.PROTOCOLE=268435456
AND WMCONTRACT.VPNAME=E1.VPNAME
AND WMCONTRACT.VCNAME IN (SELECT E2.VPNAME FROM ENTITE E1, SIGN_ENT E2 WHERE E1.VPNAME=E2.VPNAME AND E2.TYPE_AUTRE_IDENT=11 
AND E2.ID_ENTREPRISE_OTHE=?)";
                    // Removing braces and hyphens turns "{0123abcd-0000-0000-0000-000000000001}"
                    // into "0123abcd000000000000000000000001" before it is bound to the single ?
                    // marker.
                    oCmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = Regex.Replace(oQuery.socid, @"[\{\-\}]", "");
                }
                else if (oQuery.octaveid != null)
                {
                    oCmd.CommandText =
@"SELECT DISTINCT E2.IDBIC,E1.NOM FROM WMCONTRACT,ENTITE E1,SIGN_ENT E2 WHERE 
E1.VPNAME=E2.VPNAME AND E1.TYPE_PARTENAIRE=1 AND E1.VALIDITE_CONTRAT=0
AND WMCONTRACT.PROTOCOLE=268435456
AND WMCONTRACT.VPNAME=E1.VPNAME
AND WMCONTRACT.VCNAME IN (SELECT DISTINCT E2.VPNAME FROM ENTITE E1, SIGN_ENT E2 WHERE E1.VPNAME=E2.VPNAME 
AND (E1.VPNAME=? OR E1.ATTACH_ENTITY=?))";
                    // OLE DB binds ? markers by position, not by name. The SQL has two markers,
                    // one for VPNAME and one for ATTACH_ENTITY, so the same octaveid is added
                    // twice; dropping either line would leave a marker unbound.
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.octaveid;
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.octaveid;
                }
                else
                {
                    oCmd.CommandText =
@"SELECT E2.IDBIC,E1.NOM FROM ENTITE E1,SIGN_ENT E2 
WHERE E1.VPNAME=E2.VPNAME AND E1.TYPE_PARTENAIRE=1 AND E1.VALIDITE_CONTRAT=0";
                }
                OleDbDataReader oReader = oCmd.ExecuteReader();
                while (oReader.Read())
                {
                    // ToString then Trim removes surrounding whitespace. A DBNull column becomes
                    // an empty string instead of failing.
                    BankDefinitionListResponse oList = new BankDefinitionListResponse() 
                    { bic = oReader["IDBIC"].ToString().Trim(), name = oReader["NOM"].ToString().Trim() };
                    oResponse.Add(oList);
                }
                oReader.Close();
                oCmd.Dispose();
                oConn.Close();
            }
            return oResponse;
        }

        #endregion

        #region Available services

        [Route("servicedefinitionlist")]
        [HttpPost]
        [ResponseType(typeof(List<ServiceDefinitionListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ServiceDefinitionListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult ServiceDefinitionList()
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                List<ServiceDefinitionListResponse> oResponse = ServiceDefinitionList2();
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Lists every service joined to INFSFIC with TYPE_SERVICE=0, with no filter by bank,
        /// company or category.
        /// </summary>
        private List<ServiceDefinitionListResponse> ServiceDefinitionList2()
        {
            List<ServiceDefinitionListResponse> oResponse = new List<ServiceDefinitionListResponse>();

            using (OleDbConnection oConn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConn.MyOpen();

                OleDbCommand oCmd = new OleDbCommand();
                oCmd.Connection = oConn;
                oCmd.CommandText =
@"SELECT SRVC.VXNAME,SRVC.LIBELLE,INFSFIC.RECEPTONLY,INFSFIC.EMITONLY FROM SRVC,INFSFIC WHERE SRVC.VXNAME=INFSFIC.VXNAME AND SRVC.TYPE_SERVICE=0";

                OleDbDataReader oReader = oCmd.ExecuteReader();
                while (oReader.Read())
                {
                    // The (bool) casts throw InvalidCastException when a column holds DBNull or a
                    // non-boolean type, which ends the request in 400.
                    ServiceDefinitionListResponse oList = new ServiceDefinitionListResponse()
                    {
                        service = oReader["VXNAME"].ToString().Trim(),
                        description = oReader["LIBELLE"].ToString().Trim(),
                        statement = (bool) oReader["RECEPTONLY"],
                        payment = (bool) oReader["EMITONLY"]
                    };
                    oResponse.Add(oList);
                }
                oReader.Close();
                oCmd.Dispose();
                oConn.Close();
            }
            return oResponse;
        }

        #endregion

        #region Service bank list

        [Route("bankcategservicedefinitionlist")]
        [HttpPost]
        [ResponseType(typeof(List<BankCategServiceListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<BankCategServiceListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult BankCategServiceDefinitionList(BankCategServiceListQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                List<BankCategServiceListResponse> oResponse = BankCategServiceDefinitionList2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Lists services of one category that appear in a WMCONTRACT row of that protocol. The
        /// contract's VCNAME must match an entity with the stripped socid, and its VPNAME must
        /// match a partner entity with the given bic.
        /// </summary>
        private List<BankCategServiceListResponse> BankCategServiceDefinitionList2(BankCategServiceListQuery oQuery)
        {
            List<BankCategServiceListResponse> oResponse = new List<BankCategServiceListResponse>();

            using (OleDbConnection oConn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConn.MyOpen();

                OleDbCommand oCmd = new OleDbCommand();
                oCmd.Connection = oConn;
                oCmd.CommandText =
@"SELECT DISTINCT SRVC.VXNAME,SRVC.LIBELLE,INFSFIC.RECEPTONLY,INFSFIC.EMITONLY FROM WMCONTRACT,SRVC,INFSFIC WHERE 
SRVC.VXNAME=INFSFIC.VXNAME AND SRVC.TYPE_SERVICE=0 AND SRVC.CAT_SERVICE=?
AND WMCONTRACT.PROTOCOLE=268435456
AND WMCONTRACT.VXNAME=SRVC.VXNAME
AND WMCONTRACT.VCNAME IN (SELECT E2.VPNAME FROM ENTITE E1, SIGN_ENT E2 WHERE E1.VPNAME=E2.VPNAME AND E2.TYPE_AUTRE_IDENT=11 AND E2.ID_ENTREPRISE_OTHE=?)
AND WMCONTRACT.VPNAME IN (SELECT E2.VPNAME FROM ENTITE E1, SIGN_ENT E2 WHERE E1.VPNAME=E2.VPNAME AND E1.TYPE_PARTENAIRE=1 AND E2.IDBIC=?)";
                // Parameters must be added in the order their ? markers appear: CAT_SERVICE, then
                // ID_ENTREPRISE_OTHE, then IDBIC. Swapping any two would bind values to the wrong
                // columns.
                oCmd.Parameters.Add("?", OleDbType.Integer).Value = (int) oQuery.category;
                // socid is Required but is not checked as a Guid on this path. Any text only has
                // its braces and hyphens removed.
                oCmd.Parameters.Add("?", OleDbType.VarWChar, 50).Value = Regex.Replace(oQuery.socid, @"[\{\-\}]", "");
                oCmd.Parameters.Add("?", OleDbType.VarChar, 11).Value = oQuery.bic;
                OleDbDataReader oReader = oCmd.ExecuteReader();
                while (oReader.Read())
                {
                    BankCategServiceListResponse oList = new BankCategServiceListResponse()
                    {
                        service = oReader["VXNAME"].ToString().Trim(),
                        description = oReader["LIBELLE"].ToString().Trim(),
                        statement = (bool)oReader["RECEPTONLY"],
                        payment = (bool)oReader["EMITONLY"]
                    };
                    oResponse.Add(oList);
                }
                oReader.Close();
                oCmd.Dispose();
                oConn.Close();
            }
            return oResponse;
        }

        #endregion

        /// <summary>
        /// File list action. It has no NotFoundException clause, so such an exception would become
        /// 400 like any other.
        /// </summary>
        [Route("list")]
        [HttpPost]
        [ResponseType(typeof(List<ListStoreResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ListStoreResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult List(ListStoreQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                List<ListStoreResponse> oResponse = List2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Passes the Tenant, CodeID and UserName action arguments to ListStoreRequest. The bare
        /// throw rethrows with the original stack trace, so the action's catch clauses see the
        /// original exception type.
        /// </summary>
        private List<ListStoreResponse> List2(ListStoreQuery oQuery)
        {
            ListStoreRequest oListRequest = new ListStoreRequest();

            try
            {
                return oListRequest.GetResponse(oQuery, ActionContext.ActionArguments["Tenant"] as string, ActionContext.ActionArguments["CodeID"] as string,
                    ActionContext.ActionArguments["UserName"] as string);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Get action. It returns the file base64 encoded, with GetStoreRequest calling setFileRead
        /// afterwards, and returns 404 when the store reports anything other than exactly one file.
        /// </summary>
        [Route("get")]
        [HttpPost]
        [ResponseType(typeof(GetStoreResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(GetStoreResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Get(GetStoreQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                GetStoreResponse oResponse = Get2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (NotFoundException)
            {
                return StatusCode(HttpStatusCode.NotFound);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        private GetStoreResponse Get2(GetStoreQuery oQuery)
        {
            GetStoreRequest oGetRequest = new GetStoreRequest();

            try
            {
                return oGetRequest.GetResponse(oQuery, ActionContext.ActionArguments["Tenant"] as string, ActionContext.ActionArguments["CodeID"] as string,
                    ActionContext.ActionArguments["UserName"] as string);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Peek action. It uses the same lookup as get through PeekResponse, without the
        /// setFileRead call.
        /// </summary>
        [Route("peek")]
        [HttpPost]
        [ResponseType(typeof(PeekStoreResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(PeekStoreResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Peek(PeekStoreQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                PeekStoreResponse oResponse = Peek2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (NotFoundException)
            {
                return StatusCode(HttpStatusCode.NotFound);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// PeekStoreQuery derives from GetStoreQuery, so it is passed unchanged to PeekResponse.
        /// </summary>
        private PeekStoreResponse Peek2(PeekStoreQuery oQuery)
        {
            GetStoreRequest oGetRequest = new GetStoreRequest();

            try
            {
                return oGetRequest.PeekResponse(oQuery, ActionContext.ActionArguments["Tenant"] as string, ActionContext.ActionArguments["CodeID"] as string,
                    ActionContext.ActionArguments["UserName"] as string);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Mark action. It only calls setFileRead, yet any NotFoundException from that call is
        /// still mapped to 404.
        /// </summary>
        [Route("mark")]
        [HttpPost]
        [ResponseType(typeof(MarkStoreResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(MarkStoreResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Mark(MarkStoreQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                MarkStoreResponse oResponse = Mark2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException forbidden)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = forbidden.Message });
            }
            catch (UnauthorizedAccessException unauthorized)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = unauthorized.Message });
            }
            catch (NotFoundException)
            {
                return StatusCode(HttpStatusCode.NotFound);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Like Get2 and Peek2, it reads the same three action arguments; a non-string value
        /// reaches SobCOM as null.
        /// </summary>
        private MarkStoreResponse Mark2(MarkStoreQuery oQuery)
        {
            GetStoreRequest oGetRequest = new GetStoreRequest();

            try
            {
                return oGetRequest.MarkResponse(oQuery, ActionContext.ActionArguments["Tenant"] as string, ActionContext.ActionArguments["CodeID"] as string,
                    ActionContext.ActionArguments["UserName"] as string);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
