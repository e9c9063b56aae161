/*
 * Answers anonymous POST requests on csc/v1/info with a fixed description of the signature
 * service. InfoPost checks the model state, delegates to InfoPost2 to build an OutputInfo and maps
 * exceptions to HTTP status codes. InfoPost2 fills constant strings, derives the logo and OAuth
 * URLs from NetContext.GetUrlPub, picks the advertised auth type from
 * JsonRestDevice.authSchemeDefault and lists five fixed method paths.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using System.ComponentModel.DataAnnotations;
using Owin;
using Swashbuckle.Swagger.Annotations;


namespace CalneZo
{
    [RoutePrefix("csc/v1")]
    [GroupName("CSC Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    public class InfoApiController : ApiController
    {
        // POST: csc/v1/info
        [HttpPost, AllowAnonymous, Route("info")]
        [ResponseType(typeof(OutputInfo))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OutputInfo))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResultForCSCAPI))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError)]
        public IHttpActionResult InfoPost(InputInfo oQuery)
        {
            try
            {
                //if ModelState is not valid, then return 400 BadRequest
                if (!ModelState.IsValid)
                    return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ModelState));

                OutputInfo oResult = InfoPost2(oQuery);
                return Ok(oResult);
            }
            catch (ForbiddenException)
            {
                // ForbiddenException and UnauthorizedAccessException are caught before the general
                // handler, so they become a 403 or a 401 with no body.
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                // Any other exception, including one from InfoPost2, becomes a 400 that carries
                // only the exception message, with the invalid_request error type.
                return Content(HttpStatusCode.BadRequest, new BadRequestResultForCSCAPI(cscerrortype.invalid_request, ex.Message));
            }
        }

        /// <summary>Subroutine InfoPost</summary>
        private OutputInfo InfoPost2(InputInfo oQuery)
        {
            OutputInfo oResult = new OutputInfo();
            oResult.specs = "1.0.4.0";
            oResult.name = "GARTAVAN Cloud Signature Services";
            // The logo URL is the public base URL followed by a fixed image path. For example, a
            // base of X yields X/images/Icon.png.
            oResult.logo = NetContext.GetUrlPub() + "/images/Icon.png";
            oResult.region = "FR";
            oResult.lang = "EN-us";
            // When the default scheme is OAuth, clients are offered the oauth2client flow and
            // oauth2 points at the public base URL. For any other scheme only external is
            // advertised and oauth2 stays null.
            if (JsonRestDevice.authSchemeDefault == MyAuthenticationSchemes.OAuth)
            {
                oResult.authType.Add("oauth2client");
                oResult.oauth2 = NetContext.GetUrlPub();
            }
            else
            {
                oResult.authType.Add("external");
            }
            // The method list does not depend on configuration, and clients receive it in the
            // order it is added here.
            oResult.methods.Add("credentials/list");
            oResult.methods.Add("credentials/info");
            oResult.methods.Add("credentials/authorize");
            oResult.methods.Add("credentials/extendTransaction");
            oResult.methods.Add("signatures/signHash");
            return oResult;
        }

        /// <summary>Class InputInfo</summary>
        public class InputInfo
        {
            public string lang { get; set; }
        }

        /// <summary>Class OutputInfo</summary>
        public class OutputInfo
        {
            [Required]
            public string specs { get; set; }
            [Required]
            public string name { get; set; }
            [Required]
            public string logo { get; set; }
            [Required]
            public string region { get; set; }
            [Required]
            public string lang { get; set; }
            /// <summary>
            /// oauth2 has no Required attribute and is set only in the OAuth branch of InfoPost2,
            /// so it can be null.
            /// </summary>
            public string oauth2 { get; set; }
            [Required, ForceLowerCase(false)]
            public List<string> authType { get; set; } = new List<string>();
            [Required]
            public List<string> methods { get; set; } = new List<string>();
        }
    }
}
