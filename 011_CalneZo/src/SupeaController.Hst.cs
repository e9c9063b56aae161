/*
 * Models for the history screens: notification, transfer, communication and audit histories each
 * have a paged query whose filter list is checked by its own condition attribute, plus a response
 * row. Detail requests take a single required id, the purge request takes a list of ids, and the
 * exit query adds one required id to the paging fields. FilterValuesSupeaQuery selects a history
 * mode, supervision type and direction, and its response returns lists of entities, protocols,
 * services, clients and other values.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class ResentNtfQuery : PdsHolderQuery
        {
            [Required]
            public int id { get; set; }
        }

        public class PurgeItemQuery : PdsHolderQuery
        {
            /// <summary>
            /// Required together with EnsureOneElement, so a missing list is refused and, going by
            /// its message, so is an empty one.
            /// </summary>
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<int> ids { get; set; }
        }

        /// <summary>
        /// start, end and date are nullable, while retry, order and rc are plain integers that
        /// default to 0 when unset.
        /// </summary>
        public class ExitSupeaResponse
        {
            public string id { get; set; }
            public ExitType type { get; set; }
            public int order { get; set; }
            public string name { get; set; }
            public DateTime? date { get; set; }
            public Int32 retry { get; set; }
            public string user { get; set; }
            public DateTime? start { get; set; }
            public DateTime? end { get; set; }
            public int rc { get; set; }
            public string detail { get; set; }
        }

        /// <summary>
        /// Adds a required id to the inherited paging fields.
        /// </summary>
        public class ExitSupeaQuery : PdsHolderPagingQuery
        {
            [Required]
            public int id { get; set; }
        }

        /// <summary>
        /// Single required id; unlike ExitSupeaQuery it derives from PdsHolderQuery rather than the
        /// paging base.
        /// </summary>
        public class NtfHstDetailQuery : PdsHolderQuery
        {
            [Required]
            public int id { get; set; }
        }

        /// <summary>
        /// Body plus two attachment lists kept as separate string lists; nothing in the type ties
        /// an entry in one list to the same position in the other.
        /// </summary>
        public class NtfHstDetailSupeaResponse
        {
            public int id { get; set; }
            public string body { get; set; }
            public List<string> attachedfilenames { get; set; }
            public List<string> attachedfiles { get; set; }
        }

        public class NtfHstQuery : PdsHolderPagingQuery
        {
            [HST_NTF_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        /// <summary>
        /// Notification history row; protocolname uses NtfProtocol, while transfer rows use
        /// TrnProtocol and communication rows use Protocol.
        /// </summary>
        public class NtfHstSupeaResponse
        {
            public Int32 id { get; set; }
            public HstType type { get; set; }
            public Nullable<DateTime> date { get; set; }
            public string tabentitycode { get; set; }
            public string entityname { get; set; }
            public string alias { get; set; }
            public string objet { get; set; }
            public string tracefile { get; set; }
            public string traceinfo { get; set; }
            public string domain { get; set; }
            public NtfProtocol protocolname { get; set; }
            public string internalref { get; set; }
            public string externalref { get; set; }
        }

        public class TransHstQuery : PdsHolderPagingQuery
        {
            [HST_TRS_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        /// <summary>
        /// Transfer history row, with separate user and administrative return codes, both held as
        /// strings.
        /// </summary>
        public class TransHstSupeaResponse
        {
            public Int32 id { get; set; }
            public HstType type { get; set; }
            public Nullable<DateTime> date { get; set; }
            public string tabentitycode { get; set; }
            public string entityname { get; set; }
            public string user { get; set; }
            public string trnname { get; set; }
            public string fncname { get; set; }
            public string description { get; set; }
            public string usrreturncode { get; set; }
            public string domain { get; set; }
            public TrnProtocol protocolname { get; set; }
            public string internalref { get; set; }
            public string sessionref { get; set; }
            public string admreturncode { get; set; }
        }

        /// <summary>
        /// Communication history row where id is a string while fileid is an Int32.
        /// </summary>
        public class ComHstSupeaResponse
        {
            public string id { get; set; }
            public Int32 fileid { get; set; }
            public HstType type { get; set; }
            public string externalreference { get; set; }
            public string campaign { get; set; }
            public string entitycode { get; set; }
            public string entityname { get; set; }
            public string servicecode { get; set; }
            public string servicename { get; set; }
            public string clientcode { get; set; }
            public string clientname { get; set; }
            public Protocol protocolname { get; set; }
            public Nullable<DateTime> date { get; set; }
            public string error { get; set; }
            public string filename { get; set; }
            public string msgid { get; set; }
            public string snl { get; set; }
        }

        /// <summary>
        /// Uses HST_TRF_FilterConditionList, the same filter attribute as ReceiveFailureSupeaQuery.
        /// </summary>
        public class ComHstSupeaQuery : PdsHolderPagingQuery
        {
            [HST_TRF_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class AuditLogQuery : PdsHolderPagingQuery
        {
            [EVENT_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class AuditLogSupeaResponse
        {
            public Int32 id { get; set; }
            public Nullable<DateTime> date { get; set; }
            public HstType type { get; set; }
            public string domain { get; set; }
            public string module { get; set; }
            public string user { get; set; }
            public string detail { get; set; }
        }

        /// <summary>
        /// None of the three selectors is required; each is checked by EnumDataType, so a number
        /// outside its enum is rejected, and an omitted one keeps its default value.
        /// </summary>
        public class FilterValuesSupeaQuery : PdsHolderPagingQuery
        {
            [EnumDataType(typeof(HstMode))]
            public HstMode hstmode { get; set; }
            [EnumDataType(typeof(SuperVisionType))]
            public SuperVisionType typesv { get; set; }
            [EnumDataType(typeof(HstDirection))]
            public HstDirection dir { get; set; }
        }

        /// <summary>
        /// Lower-case id and name pair shared by most of the lookup lists in
        /// FilterValuesSupeaResponse.
        /// </summary>
        public class codeName
        {
            public string id { get; set; }
            public string name { get; set; }
        }

        /// <summary>
        /// Most lists hold codeName pairs; protocols and secprots hold enum values, and campaigns
        /// and modules hold bare strings.
        /// </summary>
        public class FilterValuesSupeaResponse
        {
            public List<codeName> entities { get; set; }
            public List<codeName> entitytable { get; set; }
            public List<Protocol> protocols { get; set; }
            public List<ComSecurityProtocol> secprots { get; set; }
            public List<codeName> services { get; set; }
            public List<codeName> clients { get; set; }
            public List<codeName> functions { get; set; }
            public List<codeName> tranname { get; set; }
            public List<codeName> users { get; set; }
            public List<codeName> alias { get; set; }
            public List<codeName> domains { get; set; }
            public List<string> campaigns { get; set; }
            public List<string> modules { get; set; }
        }
    }
}
