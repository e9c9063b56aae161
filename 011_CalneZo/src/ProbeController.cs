/*
 * Answers GET or POST on the "probe" route with an empty 200 OK and no authentication, so callers
 * can check that the API responds; attributes set the route, Swagger response docs, group and
 * licence mode.
 */
using Swashbuckle.Swagger.Annotations;
using System;
using System.Net;
using System.Web.Http;

namespace CalneZo
{
    /// <summary>
    /// Check API is Up
    /// </summary>
    [RoutePrefix("probe")]
    [GroupName("Information Api")]
    [LicenceMode(LicenceProfil.All)]
    public class ProbeController : ApiController
    {

        /// <summary>
        /// Check Api Service is up
        /// </summary>
        /// <returns>Valid or Error message</returns>
        [Route("")]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [HttpPost, HttpGet]
        [AllowAnonymous]
        public IHttpActionResult GetProbe()
        {
            try
            {
                // Ok() builds an empty 200 response.
                return Ok();
            }
            catch (Exception e)
            {
                // Any exception becomes a 400 response carrying only the exception's message.
                return BadRequest(e.Message);
            }
        }

    }
}
