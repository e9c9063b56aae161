/*
 * Models for the order status list and its lock history: a paged, filtered query returns
 * StatusOrderSupeaResponse rows with signature progress, amounts, dates, circuit steps, state and
 * lock flags, and a second paged query takes a required id and returns lock history rows.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class StatusOrderSupeaResponse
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
            public int signaturerank { get; set; }
            public int nbrsignatureneed { get; set; }
            public string externalreference { get; set; }
            public string filename { get; set; }
            public string vtotamount { get; set; }
            public string currency { get; set; }
            public string amountdev { get; set; }
            public SignatureSecurityProtocol secprottype { get; set; }
            public DateTime? adddate { get; set; }
            public DateTime? prepadate { get; set; }
            /// <summary>
            /// List of SignCircuitStep entries; it is null unless something fills it.
            /// </summary>
            public List<SignCircuitStep> steps { get; set; }
            public StatusOrderState state { get; set; }
            /// <summary>
            /// These flags are non-nullable bools, whereas TransmittedFileResponse declares the
            /// same flags as bool?.
            /// </summary>
            public bool withrejects { get; set; }
            public bool withrefusals { get; set; }
            public bool islocked { get; set; }
            public string holdercodelock { get; set; }
            public bool isantifraudrejected { get; set; }
        }

        /// <summary>
        /// Same S_TFI filter attribute as the locked-orders and being-signed queries.
        /// </summary>
        public class GetStatusOrdersListSupeaQuery : PdsHolderPagingQuery
        {
            [S_TFI_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class OrdersLockHstQuery : PdsHolderPagingQuery
        {
            [Required]
            public int id { get; set; }
        }

        public class OrdersLockHstSupeaResponse
        {
            public string fileref { get; set; }
            public Int32 locktype { get; set; }
            /// <summary>
            /// lockdate is a string here, while LockedOrderSupeaResponse declares lockdate as
            /// DateTime?; locktype is an integer in both.
            /// </summary>
            public string lockdate { get; set; }
            public string lockuser { get; set; }
            public string lockerror { get; set; }
        }
    }
}
