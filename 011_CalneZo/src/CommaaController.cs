using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Description;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Net;
using Swashbuckle.Swagger.Annotations;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Xml;

/// <summary>
/// Provides functions to administrate EBICS Certificates 
/// </summary>

namespace CalneZo
{
    [RoutePrefix("v1/commaa")]
    [GroupName("COM Administration Api")]
    [UmapiRole(UmapiRoleLevel.AdminApi)]
    public class CommaaController : ApiController
    {

        /// <summary>
        ///   <para>Provides a list of Certificates for a specific template (EbicKeyModels)</para>
        /// </summary>
        /// <remarks>
        ///   The list is sent has a list of certs.  
        /// </remarks>
        /// <response code="200">OK</response>
        /// <response code="400">Bad Request</response>
        /// <response code="403">Forbidden</response>
        /// <response code="404">No Certificate Found</response>
        /// <response code="500">Internal Server Error</response>
        /// <returns></returns>
        [Route("ebicsgetx509list")]
        [HttpPost()]
        [ResponseType(typeof(EbicsX509CertificatesListResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EbicsX509CertificatesListResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult ebicsgetx509list([FromBody]EbicsX509CertificatesListtandardQuery oQuery)
        {
            try
            {
                // Validation rejects a body with no keymodel or an undefined enum value. A JSON
                // string that StringEnumConverter cannot map to a member also fails here.
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                var result = ebicsgetx509list2((EbicsX509CertificatesListtandardQuery)oQuery);

                return Ok(result);
            }
            catch (ForbiddenException)
            {
                // Forbidden is checked before the catch-all so that access failures keep their own
                // status code.
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                // Any exception that is not access-related is reported as 400 with its raw
                // message, so server and parsing failures never produce the 500 that is
                // documented.
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        ///   Provides a list of Certificates for a specific template (EbicKeyModels)
        /// </summary>
        /// <remarks>
        ///  The list of certs is sent
        /// </remarks>
        public class EbicsX509CertificatesListtandardQuery
        {
            /// <summary>
            /// For a non-nullable enum, Required has nothing to check once the body binds. An
            /// omitted keymodel defaults to 0, and EnumDataType accepts that as NONE.
            /// </summary>
            [Required]
            [EnumDataType(typeof(EbicKeySelectModel))]
            public EbicKeySelectModel keymodel { get; set; }   // value for model key generation
        }

        public class EbicsX509CertificatesListResponse
        {
            public List<String> certid { get; set; } = new List<String>();
        }

        private EbicsX509CertificatesListResponse ebicsgetx509list2(EbicsX509CertificatesListtandardQuery oQuery)
        {
            var result = new EbicsX509CertificatesListResponse();

            SERVERCOMLib.Ebics oSecurityCOM;

            oSecurityCOM = new SERVERCOMLib.Ebics();
            // These values are read from the action arguments by key. They are set outside the
            // request body, and a missing key throws before the server is ever called.
            oSecurityCOM.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            oSecurityCOM.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            oSecurityCOM.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;

            try
            {
                // The cast works only because both key enums keep the same integer values as the
                // server's template enum. Selecting "none" passes 0 through unchanged, and what
                // the server does with it is up to the server.
                string xCertList = oSecurityCOM.GetCertListFromTemplate((SERVERCOMLib.Ebics_Key_Template)oQuery.keymodel);

                // Setting the resolver to null stops the parser from fetching external entities or
                // DTDs that the server's XML might name.
                XmlDocument xmlDoc = new XmlDocument { XmlResolver = null };
                xmlDoc.LoadXml(xCertList);

                // Only item elements under a certlist element are read. If the server returns no
                // such items, the list stays empty and a 200 with an empty certid list goes back,
                // not the 404 that the documentation lists.
                foreach (XmlNode node in xmlDoc.SelectNodes("//certlist/item"))              // loop throu the returned models results xml to build our list
                {
                    // This throws if an item has no certid element or if that element is empty.
                    // The exception becomes a 400 carrying its message.
                    result.certid.Add(node["certid"].FirstChild.Value);
                }
            }
            catch (Exception e)
            {
                throw;
            }

            return result;
        }

        /// <summary>
        ///   <para>Provides the  Ebics Key generation command to core</para>
        /// </summary>
        /// <remarks>
        ///   Generate the key file, store it in Database (Bag02) with corresponding EbicsCA definition
        /// </remarks>
        /// <response code="200">OK</response>
        /// <response code="400">Bad Request</response>
        /// <response code="403">Forbidden</response>
        /// <response code="500">Internal Server Error</response>
        /// <returns></returns>

        [Route("ebicsgeneratekey")]
        [HttpPost()]
        [ResponseType(typeof(EbicsKeyCreationResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EbicsKeyCreationResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult ebicsgeneratekey([FromBody]EbicsKeyGenerationOptions oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                // The same status mapping is used as in the list endpoint: 403, then 401, then 400
                // for everything else.
                var result = ebicsgeneratekey2((EbicsKeyGenerationOptions)oQuery);

                return Ok(result);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        ///   <para>Send generation message to Core servcer</para>
        /// </summary>
        public class EbicsKeyGenerationOptions
        {
            [Required]
            [MaxLength(128)]
            public string cn { get; set; }                     // Common Name /required  

            [MaxLength(128)]
            public string email { get; set; }                  // email /optional

            [MaxLength(128)]
            public string o { get; set; }                      // Organization / optional

            [MaxLength(128)]
            public string ou1 { get; set; }                    // Organizational Unit 1 / optional

            [MaxLength(128)]
            public string ou2 { get; set; }                    // Organizational Unit 2 / optional

            [MaxLength(128)]
            public string ou3 { get; set; }                    // Organizational Unit 3 / optional

            [MaxLength(128)]
            public string locality { get; set; }               // Locality / optional

            [MaxLength(128)]
            public string state { get; set; }                  // State or Province / optional 

            /// <summary>
            /// MaxLength limits the length only. A one-letter code, lowercase letters or digits all
            /// pass.
            /// </summary>
            [MaxLength(2)]
            public string countrycode { get; set; }            // Code alpha m√°j

            [MaxLength(1024)]
            public string extrafields { get; set; }            // string representing additional fields (different than)

            /// <summary>
            /// Because an int always holds a value, Required passes even when the field is left
            /// out, so an omitted period reaches the server as 0. The 1 to 5 range is not enforced
            /// in this class.
            /// </summary>
            [Required]
            public int validityperiod { get; set; }           // choice from 1 to 5 (years) /required 

            /// <summary>
            /// EbicKeyModel has no member for 0, so EnumDataType rejects an omitted keymodel here,
            /// unlike in the list query.
            /// </summary>
            [Required]
            [EnumDataType(typeof(EbicKeyModel))]
            public EbicKeyModel keymodel { get; set; }    // value for model key generation

            /// <summary>
            /// Nothing calls this method from the endpoints, and it performs no checks.
            /// </summary>
            public void validate()
            {
            }
        }

        /// <summary>
        ///   <para>Send generation message to Core servcer</para>
        /// </summary>
        public class EbicsKeyCreationResponse
        {
            public string certid { get; set; }
        }

        /// <summary>
        /// Ebics (Unh-p Usage) Model of certificate
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum EbicKeyModel
        {
            /// <summary>
            /// These values are cast straight to the server's template enum, so renumbering a
            /// member changes which template the server uses.
            /// </summary>
            [EnumMember(Value = "ebics-fr-aut")]
            EBICS_FR_AUT = 1,

            [EnumMember(Value = "ebics-de-aut")]
            EBICS_DE_AUT = 2,

            [EnumMember(Value = "ebics-3-aut")]
            EBICS_3_AUT = 3,

            [EnumMember(Value = "ebics-fr-enc")]
            EBICS_FR_ENC = 4,

            [EnumMember(Value = "ebics-de-enc")]
            EBICS_DE_ENC = 5,

            [EnumMember(Value = "ebics-3-enc")]
            EBICS_3_ENC = 6,

            [EnumMember(Value = "ebics-fr-sig")]
            EBICS_FR_SIG = 7,

            [EnumMember(Value = "ebics-de-sig")]
            EBICS_DE_SIG = 8,

            [EnumMember(Value = "ebics-3-sig")]
            EBICS_3_SIG = 9
        };

        /// <summary>
        /// Ebics (Unh-p Usage) Model of certificate
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum EbicKeySelectModel
        {
            /// <summary>
            /// NONE exists only for selection queries. Generation uses EbicKeyModel, which has no
            /// zero member.
            /// </summary>
            [EnumMember(Value = "none")]
            NONE = 0,

            /// <summary>
            /// Each member is tied to the EbicKeyModel value so that renumbering one enum carries
            /// over to the other. The string names must still match by hand.
            /// </summary>
            [EnumMember(Value = "ebics-fr-aut")]
            EBICS_FR_AUT = EbicKeyModel.EBICS_FR_AUT,

            [EnumMember(Value = "ebics-de-aut")]
            EBICS_DE_AUT = EbicKeyModel.EBICS_DE_AUT,

            [EnumMember(Value = "ebics-3-aut")]
            EBICS_3_AUT = EbicKeyModel.EBICS_3_AUT,

            [EnumMember(Value = "ebics-fr-enc")]
            EBICS_FR_ENC = EbicKeyModel.EBICS_FR_ENC,

            [EnumMember(Value = "ebics-de-enc")]
            EBICS_DE_ENC = EbicKeyModel.EBICS_DE_ENC,

            [EnumMember(Value = "ebics-3-enc")]
            EBICS_3_ENC = EbicKeyModel.EBICS_3_ENC,

            [EnumMember(Value = "ebics-fr-sig")]
            EBICS_FR_SIG = EbicKeyModel.EBICS_FR_SIG,

            [EnumMember(Value = "ebics-de-sig")]
            EBICS_DE_SIG = EbicKeyModel.EBICS_DE_SIG,

            [EnumMember(Value = "ebics-3-sig")]
            EBICS_3_SIG = EbicKeyModel.EBICS_3_SIG
        };

        /// <summary>
        /// Send key generation request to core, parse returning string containing result information and return certid to caller
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns name="result  (EbicsKeyCreationResponse)">certid</returns>
        private EbicsKeyCreationResponse ebicsgeneratekey2(EbicsKeyGenerationOptions oQuery)
        {
            var result = new EbicsKeyCreationResponse();

            SERVERCOMLib.Ebics oSecurityCOM;

            oSecurityCOM = new SERVERCOMLib.Ebics();
            oSecurityCOM.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            oSecurityCOM.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            oSecurityCOM.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;

            try
            {
                // All optional subject fields are passed exactly as received, including nulls. The
                // server returns the new certificate identifier directly, with no XML parsing.
                result.certid = oSecurityCOM.GenCertFromTemplate(oQuery.cn, oQuery.email, oQuery.o, oQuery.ou1, oQuery.ou2, oQuery.ou3,
                            oQuery.locality, oQuery.state, oQuery.countrycode, oQuery.extrafields,
                            oQuery.validityperiod, (SERVERCOMLib.Ebics_Key_Template)oQuery.keymodel);
            }
            catch (Exception e)
            {
                throw;
            }
            return result;
        }

    }// end of class
}
