/*
 * Models for listing and renewing identities: a filtered query returns a list response whose
 * entries carry identifiers, three certificate summaries, an initialization date, a state and the
 * contracts the identity serves. The renewal request names an identity by user, bank, service,
 * client and identity code, each bounded by its own pattern, and its response class declares no
 * members.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;



namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        /// <summary>
        /// Shared shape for the sig, aut and enc slots; both dates are nullable, so a certificate
        /// can be returned with either date left empty.
        /// </summary>
        public class EbicsTCertificateInfo
        {
            public string name { get; set; }
            public Nullable<DateTime> expir { get; set; }
            public Nullable<DateTime> reg { get; set; }
        }

        public class EbicsTIdentityContract
        {
            public string bankcode { get; set; }
            public string bankname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
        }

        public class EbicsTIdentitySupeaResponse
        {
            public string hostid { get; set; }
            public string userid { get; set; }
            public string partnerid { get; set; }
            public string identitycode { get; set; }
            public EbicsTCertificateInfo sig { get; set; }
            public EbicsTCertificateInfo aut { get; set; }
            public EbicsTCertificateInfo enc { get; set; }
            public Nullable<DateTime> initialized { get; set; }
            public EbicsState state { get; set; }
            public List<EbicsTIdentityContract> contracts { get; set; }
        }

        public class EbicsTIdentityListSupeaResponse
        {
            /// <summary>
            /// A public field, not a property, that stays null until something assigns the list.
            /// </summary>
            public List<EbicsTIdentitySupeaResponse> ids = null;
            public bool emptykeyvault { get; set; }
        }

        public class EbicsTIdentityListSupeaQuery : PdsHolderQuery
        {
            [EbicsTIdentityList_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class RenewEbicsTIdentitySupeaQuery : PdsHolderQuery
        {
            /// <summary>
            /// Whole-value match of 1 to 35 letters, digits, commas or equals signs; spaces are
            /// refused.
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            /// <summary>
            /// Unlike the code fields, spaces and hyphens are allowed here, up to 35 characters.
            /// </summary>
            [Required]
            [RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }
        }

        public class RenewEbicsTIdentityAsyncResponse
        {
        }
    }
}
