/*
 * Describes one row of a paged file list and the query that produces it: ComFileSupeaQuery adds
 * filter conditions, checked by its list attribute, to the paging and holder fields it inherits,
 * and each FileResponse pairs the file's codes with their display names, dates, acknowledgement
 * counts and storage fields.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class FileResponse
        {
            public Int32 id { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            /// <summary>
            /// Nullable, so a file with no protocol serialises it as null rather than as the enum's
            /// default member.
            /// </summary>
            public Protocol? protocolname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            public DateTime? credate { get; set; }
            public DateTime? lastaccess { get; set; }
            public string session { get; set; }
            public string req { get; set; }
            public string externalreference { get; set; }
            public Int32 ackcount { get; set; }
            public Int32 nackcount { get; set; }
            public string filename { get; set; }
            public string repo { get; set; }
            public string aliasfic { get; set; }
            public string fid { get; set; }
            public string origin { get; set; }
        }

        public class ComFileSupeaQuery : PdsHolderPagingQuery
        {
            [TRF_FIC_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }
    }
}
