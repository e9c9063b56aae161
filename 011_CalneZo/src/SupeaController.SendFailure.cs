/*
 * Rows and query for transfer failures: the receive side has a paged query filtered by HST_TRF
 * conditions and a row type, and the send side has a row type that matches the receive row except
 * that it has no campaign field.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;

using System.Web.UI;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class ReceiveFailureSupeaResponse
        {
            public string id { get; set; }
            public string externalreference { get; set; }
            public string campaign { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            /// <summary>
            /// Non-nullable Protocol, so an unset value serialises as the enum's default rather
            /// than null.
            /// </summary>
            public Protocol protocolname { get; set; }
            public DateTime? date { get; set; }
            public string error { get; set; }
        }

        public class ReceiveFailureSupeaQuery : PdsHolderPagingQuery
        {
            [HST_TRF_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public partial class SendFailureSupeaResponse
        {
            /// <summary>
            /// The class is declared partial, so further members may be added in other declarations
            /// of the same class.
            /// </summary>
            public string id { get; set; }
            public string externalreference { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            public Protocol protocolname { get; set; }
            public DateTime? date { get; set; }
            public string error { get; set; }
        }
    }
}
