using System.Web.Http;

namespace CalneZo
{
    [RoutePrefix("v1/supea")]
    [GroupName("Supervision Extended Production Api")]
    [UmapiRole(UmapiRoleLevel.ExtendedApi)]
    [LicenceMode(LicenceProfil.All)]
    public partial class SupeaController : ApiController
    {
    }
}
