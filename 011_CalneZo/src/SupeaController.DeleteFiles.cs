/*
 * Two delete requests with the same shape: the holder fields from PdsHolderQuery plus a required
 * list of integer ids, where EnsureOneElement, going by its message, rejects a list with no ids.
 */
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class DeleteFileFIDQuery : PdsHolderQuery
        {
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<int> ids { get; set; }
        }

        public class DeleteSrvFileQuery : PdsHolderQuery
        {
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<int> ids { get; set; }
        }
    }
}
