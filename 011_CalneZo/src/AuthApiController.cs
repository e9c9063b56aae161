/*
 * Exposes a POST endpoint at csc/v1/auth/login that validates the posted login body and turns the
 * outcome into an HTTP status. The public action checks ModelState, asks a private helper for the
 * response body, and maps ForbiddenException to 403, UnauthorizedAccessException to 401 and any
 * other exception to 400 carrying the exception message. The nested classes define the request and
 * response bodies, and their Required attributes drive the ModelState check.
 */
namespace CalneZo
{
    #region Using Directives
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.Data.OleDb;
    using System.Net;
    using System.Net.Cache;
    using System.Net.Http;
    using System.Runtime.Serialization;
    using System.Security.Cryptography.X509Certificates;
    using System.Web.Http;
    using System.Web.Http.Description;

    using Newtonsoft.Json;

    using SwaggerAnnotation = Swashbuckle.Swagger.Annotations;
    #endregion

    /// <summary>
    /// Class associated to Auth API controller.
    /// </summary>
    [RoutePrefix("csc/v1/auth")]
    [GroupName("CSC Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    public class AuthApiController : ApiController
    {
        #region Input and output Classes
        public class InputAuthLogin
        {
            #region Properties            
            public string refresh_token { get; set; }
            /// <summary>
            /// rememberMe is a nullable bool marked Required, so a body that omits it fails
            /// ModelState and gets a 400 before the helper runs; a plain bool would always hold a
            /// value and could not be caught as missing.
            /// </summary>
            [Required]
            public bool? rememberMe { get; set; }
            public string clientData { get; set; }
            #endregion
        }

        public class OutputAuthLogin
        {
            #region Properties            
            [Required]
            public string access_token { get; set; }
            public string refresh_token { get; set; }
            [DataMember(Name = "expires_in")]
            public double? expires_in { get; set; }
            #endregion
        }

        public class InputAuthRevoke
        {
            #region Properties            
            [Required]
            public string token { get; set; }
            public string token_type_hint { get; set; }
            public string clientData { get; set; }
            #endregion
        }
        #endregion
        // POST: /auth/login

        #region Actions
        /// <summary>
        /// This request sent by the client to request an access token.
        /// </summary>
        /// <param name="oQuery">
        /// Query parameter
        /// </param>
        /// <returns>Returns a result.</returns>
        [Route("login")]
        [HttpPost, ResponseType(typeof(OutputAuthLogin))]
        [SwaggerAnnotation.SwaggerResponse(System.Net.HttpStatusCode.OK, Type = typeof(OutputAuthLogin))]
        [SwaggerAnnotation.SwaggerResponse(System.Net.HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerAnnotation.SwaggerResponse(System.Net.HttpStatusCode.Unauthorized)]
        [SwaggerAnnotation.SwaggerResponse(System.Net.HttpStatusCode.Forbidden)]
        [SwaggerAnnotation.SwaggerResponse(System.Net.HttpStatusCode.InternalServerError)]
        public virtual IHttpActionResult AuthLogin(InputAuthLogin oQuery)
        {
            try
            {
                // This check runs before the helper, so malformed values or missing required
                // fields answer 400 invalid_request with the per-field ModelState errors and never
                // reach the helper.
                if (!ModelState.IsValid)
                {
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));
                }

                var lModel = this.AuthLogin2(oQuery);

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
                // Any other exception, including a plain Exception thrown for a business check,
                // becomes 400 invalid_request with the exception message as its text; this general
                // clause has to follow the two specific ones or they could never be reached.
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, e.Message));
            }
        }

        private OutputAuthLogin AuthLogin2(InputAuthLogin oQuery)
        {
            return new OutputAuthLogin();
        }
        #endregion
    }
}
