/*
 * Serves one route, info, that answers GET or POST without authentication. It returns the file
 * version of the running assembly and the fixed platform string "windows". ApiInfoResponse carries
 * those two values as public fields.
 */
using System.Web.Http;
using System.Diagnostics;
using System.Reflection;
using System.Net;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;

namespace CalneZo
{
    [RoutePrefix("info")]
    [GroupName("Information Api")]
    [LicenceMode(LicenceProfil.All)]
    public class InfoController : ApiController
    {
        /// <summary>
        /// Get API info
        /// </summary>
        [Route("")]
        [HttpPost]
        [HttpGet]
        [AllowAnonymous]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ApiInfoResponse))]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [ResponseType(typeof(ApiInfoResponse))]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public ApiInfoResponse GetApiInfo()
        {
            // The version comes from the file-version resource of the executing assembly's file,
            // not from the assembly version.
            return new ApiInfoResponse(FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion, "windows");
        }
    }

    public class ApiInfoResponse
    {
        public string version;
        public string platform;

        public ApiInfoResponse(string curVersion, string curPlatform)
        {
            version = curVersion;
            platform = curPlatform;
        }
    }
}
