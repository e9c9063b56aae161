/*
 * Declares a Web API controller with no actions; its attributes set only its route prefix, Swagger
 * group name and role level.
 */
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;


namespace CalneZo
{
    [RoutePrefix("v1/cert")]
    [GroupName("Certificate Api")]
    [UmapiRole(UmapiRoleLevel.AdminApi)]
    public class CertController : ApiController
    {
    }
}
