/*
 * Models for files awaiting signature: a paged, filtered query returning BeingSignedFileResponse
 * rows, plus a request taking 64-bit ids to update rules and the result it returns, which lists
 * ids, collected errors and a closing code with its message.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class BeingSignedFileResponse
        {
            public string id { get; set; }
            public string previousreference { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            public SignatureProtocol protocolname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            public bool isinternalsignature { get; set; }
            public string externalreference { get; set; }
            public string filename { get; set; }
            /// <summary>
            /// Amounts travel as strings, so formatting and precision are left to whatever fills
            /// them.
            /// </summary>
            public string vtotamount { get; set; }
            public string currency { get; set; }
            public string amountdev { get; set; }
            public SignatureSecurityProtocol secprottype { get; set; }
            public DateTime? adddate { get; set; }
        }

        public class BeingSignedFileSupeaQuery : PdsHolderPagingQuery
        {
            [S_TFI_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class UpdateRulesQuery : PdsHolderQuery
        {
            /// <summary>
            /// Int64 ids here, unlike the int ids of the delete and purge requests.
            /// </summary>
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<Int64> ids { get; set; }
        }

        /// <summary>
        /// Returned ids are strings even though the request sends Int64 values.
        /// </summary>
        public class RuleResultsSupeaResponse
        {
            public List<string> ids { get; set; }
            public List<string> errorlist { get; set; }
            public string enderrcode { get; set; }
            public string endmessage { get; set; }
        }
    }
}
