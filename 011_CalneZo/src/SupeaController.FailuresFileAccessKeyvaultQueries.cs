using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Sage.Eb.SageID;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
#if !NETSTANDARD2_0
using System.ComponentModel.DataAnnotations;
#endif
#if !NETSTANDARD2_0
using System.Net.Http;
#endif
using System.Web.Http;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        #region filter
        #region sendFailure
        public partial class SendFailureSupeaResponse
        {
            /// <summary>
            /// generated filename
            /// </summary>
            public String filename { get; set; }
        }

        public class SendFailureSupeaQuery : PdsHolderPagingQuery
        {
            /// <summary>
            /// List of filter conditions.
            /// if filter.fieldType == 'ENUM' then filter.value must be a string
            /// if filter.fieldType == 'DATE' then filter.value must be a string ('YYYY-MM-DD HH:MM:SS')
            /// </summary>
            [HST_TRF_FilterConditionList] //Caution : Simple attribute is only for swagger generation. Refer to FilterValidationModule.cs to check when it is used
            public List<FilterCondition> filter { get; set; }
        }

        #endregion
        #endregion

        #region ReinitFileAccess
        public class ReinitFileAccessQuery : PdsHolderQuery
        {
            /// <summary>
            /// IDs file to be deteted
            /// </summary>
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<int> ids { get; set; }
        }
        #endregion

        #region Update Keyvault
        public class UpdateKeyvaultAsyncResponse
        {
            /// <summary>
            /// KeyvaultUpdaterId
            /// </summary>
            public String id { get; set; }
        }
        #endregion Update Keyvault

        #region GetKeyvaultUpdateAsyncResult
        public class GetKeyvaultUpdateAsyncResultQuery : PdsHolderQuery
        {
            /// <summary>
            /// Id
            /// </summary>
            [Required]
            public String id { get; set; }
            public void validate()
            {
            }
        }
        public class GetKeyvaultUpdateAsyncResultResponse
        {
            /// <summary>
            /// KeyvaultUpdaterId is done
            /// </summary>
            public bool done { get; set; }

            /// <summary>
            /// output
            /// </summary>
            public string output { get; set; }

            /// <summary>
            /// status
            /// </summary>
            public string status { get; set; }
        }
        #endregion GetKeyvaultUpdateAsyncResult
    }
}
