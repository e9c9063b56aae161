/*
 * Models for the locked-orders list: a paged query filtered by S_TFI conditions, the same filter
 * attribute as the status and being-signed lists, returning one LockedOrderSupeaResponse row per
 * order with its codes, names, file and lock details.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using Newtonsoft.Json;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class LockedOrderSupeaResponse
        {
            public string id { get; set; }
            public string previousreference { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            public SignatureProtocol protocolname { get; set; }
            public string filename { get; set; }
            public DateTime? lockdate { get; set; }
            /// <summary>
            /// locktype is a bare int, so its values carry no enum names here; lockdate is
            /// nullable.
            /// </summary>
            public int locktype { get; set; }
            public string holdercodelock { get; set; }
            public string lockdescription { get; set; }
        }

        public class LockedOrdersListSupeaQuery : PdsHolderPagingQuery
        {
            [S_TFI_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }
    }
}
