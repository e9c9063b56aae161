/*
 * Models for the transmitted-file list: a paged query whose filter conditions are checked by
 * WMFILE_TFI_FilterConditionList, and a partial response class describing one file with its
 * service and client codes, signature progress, amounts, dates, and lock and antifraud flags.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public partial class TransmittedFileResponse
        {
            public string entityname { get; set; }
            public Protocol protocolname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            /// <summary>
            /// Nullable, like withrejects through isantifraudrejected, so these flags can be null,
            /// unlike the two isallowed flags, which are plain bools.
            /// </summary>
            public bool? isinternalsignature { get; set; }
            public int signaturerank { get; set; }
            public int nbrsignatureneed { get; set; }
            public string externalreference { get; set; }
            public string filename { get; set; }
            public int vnbrtrn { get; set; }
            /// <summary>
            /// Amounts are strings; vtotamount and dbvtotamount are separate fields, and vnbrtrn is
            /// an int.
            /// </summary>
            public string vtotamount { get; set; }
            public string currency { get; set; }
            public string dbvtotamount { get; set; }
            public string amountdev { get; set; }
            public SignatureSecurityProtocol secprottype { get; set; }
            public DateTime? statusdate { get; set; }
            public DateTime? adddate { get; set; }
            public DateTime? prepadate { get; set; }
            public bool? withrejects { get; set; }
            public bool? withrefusals { get; set; }
            public bool? islocked { get; set; }
            public string holdercodelock { get; set; }
            public bool? isantifraudrejected { get; set; }
            /// <summary>
            /// Plain bools, so when unset they serialise as false.
            /// </summary>
            public bool isallowedunitaryoperation { get; set; }
            public bool isallowedwaiting { get; set; }
        }

        public class TransmittedFileSupeaQuery : PdsHolderPagingQuery
        {
            [WMFILE_TFI_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }
    }
}
