/*
 * Request and response models for bank parameters: a paged bank list narrowed by filter
 * conditions, a paged list of one bank's services, and a save request. Response rows are plain
 * data, while the query and save classes carry the data-annotation rules that bound each incoming
 * field.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class EbicsBankSupeaResponse
        {
            public string code { get; set; }
            public string label { get; set; }
            public bool suspended { get; set; }
            public string biccode { get; set; }
            public string url { get; set; }
            public string hostid { get; set; }
            public EbicsVersion version { get; set; }
        }

        public class EbicsBankSupeaQuery : PdsHolderPagingQuery
        {
            [EbicsBankList_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class EbicsBankSvcSupeaResponse
        {
            public string code { get; set; }
            public string label { get; set; }
            public bool suspended { get; set; }
            public Nullable<DateTime> start { get; set; }
            public Nullable<DateTime> end { get; set; }
        }

        public class EbicsBankSvcSupeaQuery : PdsHolderPagingQuery
        {
            /// <summary>
            /// RegularExpressionAttribute accepts only a match covering the whole value, so this
            /// takes exactly "$AA$" or 1 to 8 letters, digits or underscores: "BNK_01" passes,
            /// "x$AA$" fails because its match does not start at the first character.
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }
        }

        /// <summary>
        /// Private, so only SupeaController's own members can use it, and it carries no validation
        /// attributes.
        /// </summary>
        private class ServiceSaveState
        {
            public string code { get; set; }
            public bool delete { get; set; }
            public bool iscreated { get; set; }
            public HstDirection dir { get; set; }
        }

        public class SaveEbicsBankSvc
        {
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string code { get; set; }
        }

        public class SaveEbicsBankSupeaQuery : PdsHolderPagingQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// The whole-value match rule gives 8 or 11 letters or digits: "ABCDEF12" passes, while
            /// a 10-character value matches only its first 8 characters and fails.
            /// </summary>
            [Required]
            [RegularExpression(@"[a-zA-Z0-9]{8}([a-zA-Z0-9]{3})?")]
            public string biccode { get; set; }

            [Required]
            [MaxLength(128)]
            public string bankname { get; set; }

            [Required]
            [MaxLength(524)]
            public string url { get; set; }

            /// <summary>
            /// Not required, and the regex attribute lets null or empty values through, so hostid
            /// may be left out; a given value must be 1 to 35 characters, none of them a newline.
            /// </summary>
            [RegularExpression("^.{1,35}$")]
            public string hostid { get; set; }

            /// <summary>
            /// Nullable so the version may be omitted; a given value must be a defined EbicsVersion
            /// member.
            /// </summary>
            [EnumDataType(typeof(EbicsVersion))]
            public EbicsVersion? version { get; set; }

            public bool suspended { get; set; }

            [ServiceList]
            public List<string> services { get; set; }
        }
    }
}
