/*
 * Stores, loads, selects and deletes saved grid models for a holder, each keyed by a GUID-style
 * id. A model joins a filter (a FILTERPAY row with ELEMENTPAY rows) and a column pattern (a
 * PATTERNEXP row with PATTERNEXPELMNT rows) through one MODEL_SETTINGS row. getModelType first
 * turns the request's type string into a numeric code for the current webServiceName; reads match
 * both that code and code+100, and new rows are written with code+100. Get builds one list of
 * GridModel from two queries, filters first and then columns, matching rows to models by id. Save
 * and Delete work inside a ReadCommitted transaction and call GetIds first, which rejects a model
 * owned by another holder, while Select records the last chosen model per holder and type in
 * MODEL_LASTSELECTED.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Data.OleDb;
using System.Web;
using System.Web.Http.Controllers;

namespace CalneZo.Requests.Common
{
    /// <summary>
    /// Keeps only per-instance state (webServiceName, dsnType and _random), and every statement
    /// uses positional OLE DB parameters on a connection built from
    /// ActionArguments["ConnectionString"].
    /// </summary>
    public class Model
    {
        /// <summary>
        /// Must be set before getModelType runs, because it picks which of the three string tables
        /// applies.
        /// </summary>
        public WebServiceName webServiceName { get; set; }
        /// <summary>
        /// Chooses between Oracle-specific SQL text or parameter types and the default forms; the
        /// constructor overwrites this initial value from configuration.
        /// </summary>
        private DsnType dsnType = DsnType.SqlServer;
        /// <summary>
        /// Save draws one number from this per call and writes it with the timestamp on each
        /// inserted FILTERPAY or PATTERNEXP row, so the row can be found again to read its
        /// generated id.
        /// </summary>
        private readonly Random _random = new Random();
        /// <summary>
        /// Maps the request's type string to the numeric code stored in TYPE and TYPETRANS. For
        /// example, "sig-sign" under Signature gives 1003, so reads match 1003 and 1103 and new
        /// rows get 1103. An unknown string throws ArgumentException.
        /// </summary>
        public int getModelType(string type) {
            int t = 0;
            // Each service accepts only its own prefix, so "sup-..." strings throw under Signature
            // and the other way round.
            if (webServiceName == WebServiceName.Signature)
            {
                switch (type)
                {
                    case "sig-prepare":
                        t=1001;
                    break;
                    case "sig-rejects":
                        t = 1002;
                    break;
                    case "sig-sign":
                        t = 1003;
                    break;
                    case "sig-refusals":
                        t = 1004;
                    break;
                    case "sig-send":
                        t = 1005;
                    break;
                    case "sig-archives":
                        t = 1006;
                    break;
                    case "sig-locks":
                        t = 1007;
                    break;
                    case "sig-blocks":
                        t = 1010;
                    break;
					case "sig-add":
                        t = 1026;
                    break;
                    default:
                        // The text "type" is passed as the exception message, not as a parameter
                        // name.
                        throw new ArgumentException("type");
                }
            }
            else if (webServiceName == WebServiceName.Supervision)
            {
                switch (type)
                {
                    case "sup-sig-status":
                        t = 1008;
                    break;
                    case "sup-sig-locks":
                        t = 1009;
                    break;
                    case "sup-com-send-failures":
                        t = 1011;
                    break;
                    case "sup-com-recv-failures":
                        t = 1012;
                    break;
                    case "sup-com-hst-send":
                        t = 1013;
                    break;
                    case "sup-com-hst-recv":
                        t = 1014;
                    break;
                    case "sup-audit-log":
                        t = 1015;
                    break;
                    case "sup-audit-hst-trans":
                        t = 1016;
                    break;
                    case "sup-audit-hst-ntf":
                        t = 1017;
                    break;
                    case "sup-sig-applyrules":
                        t = 1018;
                    break;
                    case "sup-srv-files-av":
                        t = 1019;
                    break;
                    case "sup-srv-files-recv":
                        t = 1020;
                    break;
                    case "sup-srv-hst-av":
                        t = 1021;
                    break;
                    case "sup-srv-hst-recv":
                        t = 1022;
                    break;
                    case "sup-ebics-bank":
                        t = 1023;
                    break;
                    case "sup-ebics-t-mgr":
                        t = 1024;
                    break;
                    case "sup-audit-transmitted-file":
                        t = 1025;
                    break;
					case "sup-prepfile":
                        t = 1027;
                    break;
					case "sup-com-send":
                        t = 1028;
                    break;
					case "sup-com-recv":
                        t = 1029;
                    break;
                    default:
                        throw new ArgumentException("type");
                }
            }
            else if (webServiceName == WebServiceName.File)
            {
                switch (type)
                {
                    case "file-srv-files-av":
                        t = 1030;
                    break;
                    case "file-srv-hst-av":
                        t = 1031;
                    break;
                    case "file-srv-hst-recv":
                        t = 1032;
                    break;
                    default:
                        throw new ArgumentException("type");
                }
            }
            // t is still 0 only when webServiceName matches none of the three branches; Get, Save
            // and Select treat 0 as "do nothing", and Get then returns models as null.
            return t;
        }
        /// <summary>
        /// Input for Get; type must be one of the strings getModelType accepts for the current
        /// service.
        /// </summary>
        public class GetQuery : PdsHolderQuery
        {
            [Required]
            [MaxLength(32)]
            public string type { get; set; }
        }
        /// <summary>
        /// Built here with f set to the field name and i set to a 1-based position; w is nullable
        /// and is not assigned by the methods in this class.
        /// </summary>
        public class ColumnItem {
            public string f { get; set; }
            public int i { get; set; }
            public int? w { get; set; }
        }
        /// <summary>
        /// One filter condition of a model, built either from an ELEMENTPAY row or from the stored
        /// filter JSON.
        /// </summary>
        public class FilterItem
        {
            /// <summary>
            /// Rows from the database never set op, so every item built by addFilterItem keeps
            /// "eq". values starts empty so addFilterItem can call Add at once.
            /// </summary>
            public FilterItem() {
                this.values = new List<string>();
                this.op = "eq";
            }
            public string field { get; set; }
            public string op { get; set; }
            public List<string> values { get; set; }
        }
        /// <summary>
        /// Sort entries reach a model only through the stored JSON pattern read in addJsonPattern.
        /// </summary>
        public class SortItem
        {
            public string field { get; set; }
            public OrderByType dir { get; set; }
        }
        /// <summary>
        /// One saved model as returned by Get. filter comes from getFilters, and columns, sort and
        /// take come from getColumns. A model found by only one of the two queries keeps the other
        /// list null.
        /// </summary>
        public class GridModel
        {
            public string id { get; set; }
            public string label { get; set; }
            public List<FilterItem> filter { get; set; }
            public List<ColumnItem> columns { get; set; }
            public List<SortItem> sort { get; set; }
            /// <summary>
            /// Set from the SELECTED column, which is 1 when MODEL_LASTSELECTED has a row for this
            /// model and the calling holder.
            /// </summary>
            public bool selected { get; set; }
            /// <summary>
            /// Filled only in getFilters, from FILTERPAY.UTILISATION, where 1 marks a filter shared
            /// inside the entity.
            /// </summary>
            public bool shared { get; set; }
            public int take { get; set; }
        }
        /// <summary>
        /// Response body of Get; models is created only after the type maps to a non-zero code.
        /// </summary>
        public class PageSettingsResponse
        {
            public List<GridModel> models { get; set; }
        }
        /// <summary>
        /// Input for Save; filter and pattern are JSON texts stored as-is and parsed again by Get
        /// into GridModel fields.
        /// </summary>
        public class SaveQuery : PdsHolderQuery
        {
            [Required]
            [MaxLength(32)]
            public string type { get; set; }
            /// <summary>
            /// Accepts 32 hex digits in 8-4-4-4-12 groups, with hyphens and surrounding braces each
            /// optional. Save upper-cases the value, so ids that differ only in letter case name
            /// the same model.
            /// </summary>
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string id { get; set; }
            [Required]
            [MaxLength(255)]
            public string label { get; set; }
            /// <summary>
            /// Stored whole in ELEMENTPAY.SELECTION with NATURE 1100; the parameter is declared as
            /// 4000 characters, which matches this limit.
            /// </summary>
            [Required]
            [MaxLength(4000)]
            public string filter { get; set; }
            /// <summary>
            /// Stored whole in PATTERNEXPELMNT.FIELDNAME with XMLID 1100, declared as 2000
            /// characters, the same as this limit.
            /// </summary>
            [Required]
            [MaxLength(2000)]
            public string pattern { get; set; }
            /// <summary>
            /// Written as FILTERPAY.UTILISATION, 1 for shared and 0 for private.
            /// </summary>
            public bool shared { get; set; }
        }
        /// <summary>
        /// Input for Select; id carries no Required attribute, and a missing or empty id clears the
        /// holder's selection for the type without choosing a new one.
        /// </summary>
        public class SelectQuery : PdsHolderQuery {
            [Required]
            [MaxLength(32)]
            public string type { get; set; }
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string id { get; set; }
        }
        /// <summary>
        /// Delete takes no type: the model is found by id alone, and GetIds checks its owner.
        /// </summary>
        public class DeleteQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string id { get; set; }
        }
        /// <summary>
        /// Result of GetIds for one MODEL_SETTINGS row. A zero id means the model has no filter or
        /// no pattern, and exists stays false when the id is not found.
        /// </summary>
        public class ModelIds
        {
            public int idFilter { get; set; }
            public int idPattern { get; set; }
            public bool exists { get; set; } = false;
            public string label { get; set; } = "";
            /// <summary>
            /// Holds "", "legacy" or "model", following the CASE in GetIds; patternType below uses
            /// the same three values.
            /// </summary>
            public string filterType { get; set; } = "";
            public string patternType { get; set; } = "";
            public bool shared { get; set; } = false;
        }
        public Model()
        {
            // When the setting does not parse, TryParse still writes default(DsnType) into the
            // field, so the SqlServer initializer does not survive a failed parse.
            Enum.TryParse(MyConfig.AppSettings("DsnType"), out dsnType);
        }
        /// <summary>
        /// Replaces model.filter with the list parsed from the JSON. Items added from earlier rows
        /// are discarded, and the other properties in the JSON are ignored.
        /// </summary>
        private void addJsonFilter(String jsonString, GridModel model) {
            var jsonModel = Newtonsoft.Json.JsonConvert.DeserializeObject<GridModel>(jsonString);
            model.filter = jsonModel.filter;
        }
        /// <summary>
        /// Copies columns, take and sort from the stored pattern, so the column list built so far,
        /// static columns included, is replaced rather than merged.
        /// </summary>
        private void addJsonPattern(String jsonString, GridModel model)
        {
            var jsonModel = Newtonsoft.Json.JsonConvert.DeserializeObject<GridModel>(jsonString);
            model.columns = jsonModel.columns;
            model.take = jsonModel.take;
            model.sort = jsonModel.sort;
        }
        /// <summary>
        /// Turns one ELEMENTPAY row from getFilters into a filter entry. A "filter" row replaces
        /// the whole list from JSON; any other row adds one FilterItem whose values come from a
        /// parenthesised list in SELECTION.
        /// </summary>
        private void addFilterItem(OleDbDataReader reader, GridModel model)
        {
            FilterItem fItem = new FilterItem();
            fItem.field = reader["FIELD"].ToString();
            // No FilterItem is added for this row, because the JSON already holds the full list.
            if (fItem.field == "filter")
            {
                addJsonFilter(reader["SELECTION"].ToString(), model);
                return;
            }
            else if (fItem.field == "protocol")
            {
                // Split('(', ')') leaves the text between the first '(' and the next ')' at index
                // 1. "IN (2,5)" gives "2" and "5", and each is cast to SignatureProtocol and
                // stored by its enum name. SELECTION without '(' has no index 1, and the call
                // throws.
                string[] protocolArray = reader["SELECTION"].ToString().Split('(', ')')[1].Split(',');
                foreach (string protocol in protocolArray)
                {
                    // An entry that Convert.ToUInt32 cannot parse throws, and the empty catch
                    // drops it, so the item keeps only the entries that parsed.
                    try
                    {
                        SignatureProtocol eProtocol = (SignatureProtocol)Convert.ToUInt32(protocol);
                        fItem.values.Add(eProtocol.ToString());
                    }
                    catch
                    {
                    }
                }
            }
            else
            {
                // Same parsing as for protocol, but the entries are kept as text: "('A1','B2')"
                // gives A1 and B2.
                string[] elmntArray = reader["SELECTION"].ToString().Split('(', ')')[1].Split(',');
                foreach (string elmnt in elmntArray)
                {
                    // Only quote characters at the ends are stripped, so a space after a comma
                    // stays part of the next value.
                    fItem.values.Add(elmnt.Trim('\''));
                }
            }
            // Reached for every field except "filter", so each appid, entitycode, protocol,
            // servicecode or clientcode row adds one item, in the order the query returns the
            // rows.
            model.filter.Add(fItem);
        }
        /// <summary>
        /// Reads one row per filter element of each model the holder can see and groups the rows
        /// into response.models by IDMODEL. The first half of the UNION covers the holder's private
        /// filters (UTILISATION=0 with the holder's VUNAME), and the second half covers filters
        /// shared in the entity (UTILISATION=1). Both halves accept FILTERPAY.TYPE of type or
        /// type+100 and pattern TYPETRANS of 1000, type or type+100. The inner joins on FILTERPAY
        /// and ELEMENTPAY leave models without filter rows to getColumns.
        /// </summary>
        private void getFilters(OleDbConnection connection, int type, PdsHolderQuery oQuery, ref PageSettingsResponse response)
        {
            OleDbCommand command = new OleDbCommand();
            command.Connection = connection;
            // On Oracle the column is passed through TO_NCHAR, and on other DSN types it is read
            // as stored; the same text fills both {0} slots of the UNION.
            string select = (dsnType == DsnType.Oracle ? "TO_NCHAR(ELEMENTPAY.SELECTION) AS SELECTION" : "ELEMENTPAY.SELECTION");
            // The CASE names each row's field by NATURE. NATURE 1100 becomes "filter", the value
            // Save writes for the JSON filter, and addFilterItem handles it apart from the rest.
            command.CommandText = string.Format(
                @"SELECT IDMODEL,MODEL_SETTINGS.LABEL,
CASE WHEN ELEMENTPAY.NATURE=1001 THEN 'appid'
WHEN ELEMENTPAY.NATURE=1002 THEN 'entitycode'
WHEN ELEMENTPAY.NATURE=1003 THEN 'protocol'
WHEN ELEMENTPAY.NATURE=1004 THEN 'servicecode'
WHEN ELEMENTPAY.NATURE=1005 THEN 'clientcode'
WHEN ELEMENTPAY.NATURE=1100 THEN 'filter'
END FIELD,FILTERPAY.UTILISATION,{0},
CASE WHEN EXISTS (SELECT 1 FROM MODEL_LASTSELECTED WHERE MODEL_LASTSELECTED.IDMODEL=MODEL_SETTINGS.IDMODEL AND MODEL_LASTSELECTED.VUNAME=?) 
THEN 1 ELSE 0
END AS SELECTED 
FROM MODEL_SETTINGS,FILTERPAY,ELEMENTPAY 
WHERE MODEL_SETTINGS.IDFILTER=ELEMENTPAY.IDFILTER 
AND MODEL_SETTINGS.IDFILTER=FILTERPAY.IDFILTER
AND MODEL_SETTINGS.IDMODEL in 
(SELECT distinct MODEL_SETTINGS.IDMODEL FROM MODEL_SETTINGS,FILTERPAY,PATTERNEXP
WHERE (MODEL_SETTINGS.PID=0 
OR (PATTERNEXP.TYPETRANS IN (1000,?,?) 
AND PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.VPNAME=? 
AND PATTERNEXP.VUNAME=?)) 
AND (MODEL_SETTINGS.IDFILTER IS NULL OR (FILTERPAY.TYPE in (?,?) 
AND FILTERPAY.IDFILTER=MODEL_SETTINGS.IDFILTER 
AND FILTERPAY.VPNAME=? 
AND FILTERPAY.UTILISATION=0 
AND FILTERPAY.VUNAME=?)))
UNION
SELECT IDMODEL,MODEL_SETTINGS.LABEL,
CASE WHEN ELEMENTPAY.NATURE=1001 THEN 'appid'
WHEN ELEMENTPAY.NATURE=1002 THEN 'entitycode'
WHEN ELEMENTPAY.NATURE=1003 THEN 'protocol'
WHEN ELEMENTPAY.NATURE=1004 THEN 'servicecode'
WHEN ELEMENTPAY.NATURE=1005 THEN 'clientcode'
WHEN ELEMENTPAY.NATURE=1100 THEN 'filter'
END FIELD,FILTERPAY.UTILISATION,{0},
CASE WHEN EXISTS (SELECT 1 FROM MODEL_LASTSELECTED WHERE MODEL_LASTSELECTED.IDMODEL=MODEL_SETTINGS.IDMODEL AND MODEL_LASTSELECTED.VUNAME=?) 
THEN 1 ELSE 0
END AS SELECTED 
FROM MODEL_SETTINGS,FILTERPAY,ELEMENTPAY 
WHERE MODEL_SETTINGS.IDFILTER=ELEMENTPAY.IDFILTER 
AND MODEL_SETTINGS.IDFILTER=FILTERPAY.IDFILTER
AND MODEL_SETTINGS.IDMODEL in 
(SELECT distinct MODEL_SETTINGS.IDMODEL FROM MODEL_SETTINGS,FILTERPAY,PATTERNEXP
WHERE (MODEL_SETTINGS.PID=0 
OR (PATTERNEXP.TYPETRANS IN (1000,?,?) 
AND PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.VPNAME=?)) 
AND (MODEL_SETTINGS.IDFILTER IS NULL OR (FILTERPAY.TYPE in (?,?) 
AND FILTERPAY.IDFILTER=MODEL_SETTINGS.IDFILTER 
AND FILTERPAY.VPNAME=? 
AND FILTERPAY.UTILISATION=1)))", select);

            // OLE DB binds '?' by position, so these Add calls must follow the placeholder order
            // exactly. The first half takes nine values: the MODEL_LASTSELECTED holder, the two
            // pattern types, the pattern entity and holder, the two filter types, and the filter
            // entity, with the filter holder added below.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;

            // The ninth value, matched to FILTERPAY.VUNAME, ends the first half of the UNION.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            // The second half needs seven values; it matches the holder only in
            // MODEL_LASTSELECTED, not on PATTERNEXP or FILTERPAY.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            // The reader is not closed here; only the command is disposed when the loop ends.
            OleDbDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                string idModel = reader["IDMODEL"].ToString().Trim();
                // A linear search over the models found so far, so rows for one model may arrive
                // in any order and still end up under the same GridModel.
                GridModel model = response.models.Find(m => { return m.id == idModel; });
                if (model == null)
                {
                    model = new GridModel();
                    model.id = idModel;
                    model.label = reader["LABEL"].ToString().Trim();
                    // SELECTED depends only on the model and the holder, so the first row of a
                    // model is enough.
                    model.selected = reader.GetInteger("SELECTED") == 1;
                    // UTILISATION comes from the union half that returned the row: 1 for shared
                    // and 0 for private.
                    model.shared = reader.GetInteger("UTILISATION") == 1;
                    model.filter = new List<FilterItem>();
                    // model.filter must exist before this call, because addFilterItem adds to it
                    // directly.
                    addFilterItem(reader, model);
                    response.models.Add(model);
                }
                else
                {
                    addFilterItem(reader, model);
                }
            }
            // Disposes the command after the loop; the reader returned by ExecuteReader is not
            // closed in this method.
            command.Dispose();
        }
        /// <summary>
        /// Seeds a column list with id, filestatus and fileinfos at positions 1, 2 and 3, so
        /// addColumnItem numbers any later columns from 4.
        /// </summary>
        private void addStaticColumns(List<ColumnItem> columns)
        {
            string[] staticColumns = { "id", "filestatus", "fileinfos" };
            int i = 1;
            foreach (string s in staticColumns)
            {
                ColumnItem item = new ColumnItem();
                item.f = s;
                item.i = i++;
                columns.Add(item);
            }
        }
        /// <summary>
        /// Adds one PATTERNEXPELMNT row to a model's columns, except that the "pattern" row
        /// replaces columns, take and sort from JSON.
        /// </summary>
        private void addColumnItem(OleDbDataReader reader, GridModel model)
        {
            string field = reader["FIELD"].ToString();
            if (field == "pattern")
            {
                addJsonPattern(reader["FIELDNAME"].ToString(), model);
            }
            else
            {
                ColumnItem item = new ColumnItem();
                item.f = field;
                // The position follows the current count: after the three static columns, a
                // "filename" row gets i = 4.
                item.i = model.columns.Count + 1;
                model.columns.Add(item);
            }
        }
        /// <summary>
        /// Reads one row per pattern element of each visible model and adds the elements as columns
        /// to the models in response.models, creating any model that getFilters did not return. Its
        /// UNION is split the same way as in getFilters, with private models matched by holder in
        /// the first half and shared models in the second.
        /// </summary>
        private void getColumns(OleDbConnection connection, int type, PdsHolderQuery oQuery, ref PageSettingsResponse response)
        {
            OleDbCommand command = new OleDbCommand();
            command.Connection = connection;
            // The CASE names each field by XMLID. 1100 becomes "pattern", the value Save writes
            // for the JSON pattern, and any XMLID not listed, 1006 included, becomes "unknown" and
            // is added as a column of that name.
            command.CommandText =
@"SELECT IDMODEL, MODEL_SETTINGS.LABEL,
CASE WHEN PATTERNEXPELMNT.XMLID=1001 THEN 'appid'
WHEN PATTERNEXPELMNT.XMLID=1002 THEN 'entitylib'
WHEN PATTERNEXPELMNT.XMLID=1003 THEN 'secprottype'
WHEN PATTERNEXPELMNT.XMLID=1004 THEN 'servicelib'
WHEN PATTERNEXPELMNT.XMLID=1005 THEN 'clientcode'
WHEN PATTERNEXPELMNT.XMLID=1007 THEN 'filename'
WHEN PATTERNEXPELMNT.XMLID=1008 THEN 'filelength'
WHEN PATTERNEXPELMNT.XMLID=1009 THEN 'credate'
WHEN PATTERNEXPELMNT.XMLID=1010 THEN 'prepadate'	
WHEN PATTERNEXPELMNT.XMLID=1011 THEN 'signaturerank'	
WHEN PATTERNEXPELMNT.XMLID=1012 THEN 'externalreference'
WHEN PATTERNEXPELMNT.XMLID=1013 THEN 'previousreference'
WHEN PATTERNEXPELMNT.XMLID=1014 THEN 'signdate'
WHEN PATTERNEXPELMNT.XMLID=1015 THEN 'vexecutiondate'
WHEN PATTERNEXPELMNT.XMLID=1016 THEN 'vurgent'
WHEN PATTERNEXPELMNT.XMLID=1017 THEN 'vtotamount'
WHEN PATTERNEXPELMNT.XMLID=1018 THEN 'vnbrtrn'
WHEN PATTERNEXPELMNT.XMLID=1019 THEN 'description'
WHEN PATTERNEXPELMNT.XMLID=1020 THEN 'extreference0'
WHEN PATTERNEXPELMNT.XMLID=1021 THEN 'extreference1'
WHEN PATTERNEXPELMNT.XMLID=1022 THEN 'extreference2'
WHEN PATTERNEXPELMNT.XMLID=1023 THEN 'extreference3'
WHEN PATTERNEXPELMNT.XMLID=1024 THEN 'extreference4'
WHEN PATTERNEXPELMNT.XMLID=1025 THEN 'extreference5'
WHEN PATTERNEXPELMNT.XMLID=1026 THEN 'extreference6'
WHEN PATTERNEXPELMNT.XMLID=1027 THEN 'extreference7'
WHEN PATTERNEXPELMNT.XMLID=1028 THEN 'extreference8'
WHEN PATTERNEXPELMNT.XMLID=1029 THEN 'extreference9'
WHEN PATTERNEXPELMNT.XMLID=1030 THEN 'initamount'
WHEN PATTERNEXPELMNT.XMLID=1100 THEN 'pattern'
ELSE 'unknown'
END FIELD,PATTERNEXPELMNT.FIELDNAME,
CASE WHEN EXISTS (SELECT 1 FROM MODEL_LASTSELECTED WHERE MODEL_LASTSELECTED.IDMODEL=MODEL_SETTINGS.IDMODEL AND MODEL_LASTSELECTED.VUNAME=?) 
THEN 1 ELSE 0
END AS SELECTED
FROM PATTERNEXP,PATTERNEXPELMNT,MODEL_SETTINGS
WHERE PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXPELMNT.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.TYPETRANS in (1000,?,?)
AND PATTERNEXP.VUNAME=? 
AND PATTERNEXP.VPNAME=? 
AND MODEL_SETTINGS.IDMODEL in 
(SELECT distinct MODEL_SETTINGS.IDMODEL 
FROM MODEL_SETTINGS,FILTERPAY,PATTERNEXP
WHERE (MODEL_SETTINGS.PID=0 
OR (PATTERNEXP.TYPETRANS IN (1000,?,?) 
AND PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.VPNAME=? 
AND PATTERNEXP.VUNAME=?)) 
AND (MODEL_SETTINGS.IDFILTER IS NULL OR (FILTERPAY.TYPE in (?,?) 
AND FILTERPAY.IDFILTER=MODEL_SETTINGS.IDFILTER 
AND FILTERPAY.VPNAME=? 
AND FILTERPAY.UTILISATION=0 AND FILTERPAY.VUNAME=?)))
UNION
SELECT IDMODEL, MODEL_SETTINGS.LABEL,
CASE WHEN PATTERNEXPELMNT.XMLID=1001 THEN 'appid'
WHEN PATTERNEXPELMNT.XMLID=1002 THEN 'entitylib'
WHEN PATTERNEXPELMNT.XMLID=1003 THEN 'secprottype'
WHEN PATTERNEXPELMNT.XMLID=1004 THEN 'servicelib'
WHEN PATTERNEXPELMNT.XMLID=1005 THEN 'clientcode'
WHEN PATTERNEXPELMNT.XMLID=1007 THEN 'filename'
WHEN PATTERNEXPELMNT.XMLID=1008 THEN 'filelength'
WHEN PATTERNEXPELMNT.XMLID=1009 THEN 'credate'
WHEN PATTERNEXPELMNT.XMLID=1010 THEN 'prepadate'	
WHEN PATTERNEXPELMNT.XMLID=1011 THEN 'signaturerank'	
WHEN PATTERNEXPELMNT.XMLID=1012 THEN 'externalreference'
WHEN PATTERNEXPELMNT.XMLID=1013 THEN 'previousreference'
WHEN PATTERNEXPELMNT.XMLID=1014 THEN 'signdate'
WHEN PATTERNEXPELMNT.XMLID=1015 THEN 'vexecutiondate'
WHEN PATTERNEXPELMNT.XMLID=1016 THEN 'vurgent'
WHEN PATTERNEXPELMNT.XMLID=1017 THEN 'vtotamount'
WHEN PATTERNEXPELMNT.XMLID=1018 THEN 'vnbrtrn'
WHEN PATTERNEXPELMNT.XMLID=1019 THEN 'description'
WHEN PATTERNEXPELMNT.XMLID=1020 THEN 'extreference0'
WHEN PATTERNEXPELMNT.XMLID=1021 THEN 'extreference1'
WHEN PATTERNEXPELMNT.XMLID=1022 THEN 'extreference2'
WHEN PATTERNEXPELMNT.XMLID=1023 THEN 'extreference3'
WHEN PATTERNEXPELMNT.XMLID=1024 THEN 'extreference4'
WHEN PATTERNEXPELMNT.XMLID=1025 THEN 'extreference5'
WHEN PATTERNEXPELMNT.XMLID=1026 THEN 'extreference6'
WHEN PATTERNEXPELMNT.XMLID=1027 THEN 'extreference7'
WHEN PATTERNEXPELMNT.XMLID=1028 THEN 'extreference8'
WHEN PATTERNEXPELMNT.XMLID=1029 THEN 'extreference9'
WHEN PATTERNEXPELMNT.XMLID=1030 THEN 'initamount'
WHEN PATTERNEXPELMNT.XMLID=1100 THEN 'pattern'
ELSE 'unknown'
END FIELD,PATTERNEXPELMNT.FIELDNAME,
CASE WHEN EXISTS (SELECT 1 FROM MODEL_LASTSELECTED WHERE MODEL_LASTSELECTED.IDMODEL=MODEL_SETTINGS.IDMODEL AND MODEL_LASTSELECTED.VUNAME=?) 
THEN 1 ELSE 0
END AS SELECTED
FROM PATTERNEXP,PATTERNEXPELMNT,MODEL_SETTINGS
WHERE PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXPELMNT.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.TYPETRANS in (1000,?,?)
AND PATTERNEXP.VPNAME=? 
AND MODEL_SETTINGS.IDMODEL in 
(SELECT distinct MODEL_SETTINGS.IDMODEL 
FROM MODEL_SETTINGS,FILTERPAY,PATTERNEXP
WHERE (MODEL_SETTINGS.PID=0 
OR (PATTERNEXP.TYPETRANS IN (1000,?,?) 
AND PATTERNEXP.PID=MODEL_SETTINGS.PID 
AND PATTERNEXP.VPNAME=?)) 
AND (MODEL_SETTINGS.IDFILTER IS NULL OR (FILTERPAY.TYPE in (?,?) 
AND FILTERPAY.IDFILTER=MODEL_SETTINGS.IDFILTER 
AND FILTERPAY.VPNAME=? 
AND FILTERPAY.UTILISATION=1)))";
            // Twenty-three positional values in placeholder order. The first thirteen fill the
            // private half, including holder and entity on both PATTERNEXP levels and
            // FILTERPAY.VUNAME.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            // The shared half starts here and needs ten values, with no holder match except in
            // MODEL_LASTSELECTED.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            command.Parameters.Add("?", OleDbType.Integer).Value = type;
            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
            OleDbDataReader reader = command.ExecuteReader();
            while (reader.Read())
            {
                string idModel = reader["IDMODEL"].ToString().Trim();
                GridModel model = response.models.Find(m => { return m.id == idModel; });
                if (model == null)
                {
                    model = new GridModel();
                    model.id = idModel;
                    model.label = reader["LABEL"].ToString().Trim();
                    // A model first seen here has no filter row, so filter and shared keep their
                    // defaults.
                    model.selected = reader.GetInteger("SELECTED") == 1;
                    model.columns = new List<ColumnItem>();
                    // The static columns go in before the first row's column, so stored columns
                    // follow at 4 and up unless a "pattern" row replaces the list.
                    addStaticColumns(model.columns);
                    addColumnItem(reader, model);
                    response.models.Add(model);
                }
                else
                {
                    // Models created by getFilters arrive with columns null, so the static columns
                    // are added on their first pattern row here.
                    if (model.columns == null)
                    {
                        model.columns = new List<ColumnItem>();
                        addStaticColumns(model.columns);
                    }
                    // SELECTED is taken again for each row; it gives the same value for every row
                    // of one model.
                    model.selected = reader.GetInteger("SELECTED") == 1;
                    addColumnItem(reader, model);
                }
            }
            command.Dispose();
        }
        /// <summary>
        /// Checks the caller, then loads every model for the type: filters first, then columns. A
        /// type string that maps to 0 returns an empty response with models null.
        /// </summary>
        public PageSettingsResponse Get(HttpActionContext ActionContext, GetQuery oQuery)
        {
            PageSettingsResponse response = new PageSettingsResponse();
            // An unknown type string throws here, before any connection is opened.
            int type = getModelType(oQuery.type);
            if (type != 0)
            {
                using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                {
                    connection.MyOpen();
                    UserEntity userEntity = new UserEntity();
                    // Checked on the open connection before any model is read, using the holder,
                    // entity and function codes from the query.
                    userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                    // Created only on this path, so the response for a type that maps to 0 keeps
                    // models null.
                    response.models = new List<GridModel>();
                    // getFilters must run first. Its branch for an existing model calls
                    // addFilterItem without creating model.filter, which works only while every
                    // model in the list was created by getFilters itself.
                    getFilters(connection, type, oQuery, ref response);
                    // Runs second, adding columns to the models from getFilters and creating new
                    // models that have a pattern but no filter.
                    getColumns(connection, type, oQuery, ref response);
                }
            }
            return response;
        }

        /// <summary>
        /// Random.Next excludes max, so Save's call with 1 and 999999999 yields 1 to 999999998.
        /// </summary>
        private int RandomNumber(int min, int max)
        {
            return _random.Next(min, max);
        }
        /// <summary>
        /// Creates a model or updates an existing one, in one transaction. A new id gets a fresh
        /// filter, pattern and MODEL_SETTINGS row. An existing id has its label, sharing flag,
        /// filter text and pattern text rewritten, and legacy filters or patterns are replaced by
        /// new rows rather than edited. Any failure is logged, rolled back and rethrown.
        /// </summary>
        public void Save(HttpActionContext ActionContext, SaveQuery oQuery)
        {
            OleDbTransaction transaction = null;
            try
            {
                int type = getModelType(oQuery.type);
                if (type != 0)
                {
                    using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                    {
                        connection.MyOpen();
                        UserEntity userEntity = new UserEntity();
                        userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                        OleDbCommand command = new OleDbCommand();
                        command.Connection = connection;
                        // Every statement below runs on this command inside one transaction, so a
                        // failure at any step leaves none of the inserts or updates behind.
                        transaction = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                        command.Transaction = transaction;

                        // Upper-casing matches the id stored by earlier saves, since GetIds and
                        // MODEL_SETTINGS look it up as-is.
                        string id = oQuery.id.ToUpper();
                        // Throws ForbiddenException when the model belongs to another holder,
                        // before anything is written.
                        ModelIds ids = GetIds(command, id, oQuery.holdercode);
                        // The random number and the timestamp truncated to one second act together
                        // as the lookup key for rows inserted in this call.
                        int random = RandomNumber(1, 999999999);
                        DateTime creatDate = DateTime.Now;
                        // The same truncated value goes into each INSERT and each lookup SELECT,
                        // so the WHERE clause compares the very value that was written.
                        creatDate = creatDate.Truncate(TimeSpan.FromSeconds(1));

                        // A new model needs five inserts: FILTERPAY, its ELEMENTPAY, PATTERNEXP,
                        // its PATTERNEXPELMNT, and MODEL_SETTINGS linking them. Each generated id
                        // is read back before the row that refers to it is written.
                        if (ids.exists == false)
                        {
                            command.Parameters.Clear();
                            command.CommandText = "INSERT INTO FILTERPAY(VUNAME,VPNAME,RANDOM,DATE_TIME_CREAT,LIBELLE,TYPE,UTILISATION) VALUES(?,?,?,?,?,?,?)";
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                            command.Parameters.AddWithValue("?", creatDate);
                            command.Parameters.Add("?", OleDbType.VarWChar, 255).Value = oQuery.label;
                            // Written as type+100; "sig-sign" gives 1003, so the filter gets TYPE
                            // 1103, which GetIds classes as "model" because it is outside 1000 to
                            // 1006.
                            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
                            // Oracle gets the flag as a one-digit number and other DSN types as a
                            // Boolean parameter; both carry 1 for shared and 0 for private, which
                            // getFilters and GetIds read as UTILISATION=1 or 0.
                            if (dsnType == DsnType.Oracle)
                            {
                                command.Parameters.Add("?", OleDbType.Numeric, 1).Value = (oQuery.shared ? 1 : 0);
                            }
                            else
                            {
                                command.Parameters.Add("?", OleDbType.Boolean).Value = (oQuery.shared ? 1 : 0);
                            }

                            command.ExecuteNonQuery();
                            command.Parameters.Clear();
                            // Finds the row just inserted by holder, entity, random number and
                            // timestamp, and reads its generated IDFILTER.
                            command.CommandText = "SELECT CAST(IDFILTER AS INTEGER) FROM FILTERPAY WHERE VUNAME=? AND VPNAME=? AND RANDOM=? AND DATE_TIME_CREAT=?";
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                            command.Parameters.AddWithValue("?", creatDate);
                            // GetId throws NotFoundException when the lookup finds no row; the
                            // catch below then rolls the transaction back.
                            ids.idFilter = GetId(command);

                            command.Parameters.Clear();
                            // NATURE 1100 is the element getFilters names "filter", so Get parses
                            // this text as JSON.
                            command.CommandText = "INSERT INTO ELEMENTPAY (IDFILTER,SELECTION,NATURE) VALUES (?,?,1100)";
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                            command.Parameters.Add("?", OleDbType.VarWChar, 4000).Value = oQuery.filter;
                            command.ExecuteNonQuery();

                            command.Parameters.Clear();
                            // TYPEDATA is written as 1001; GetIds treats only TYPEDATA 1000 as
                            // legacy, so this pattern counts as "model".
                            command.CommandText = "INSERT INTO PATTERNEXP (LABEL,TYPETRANS,TYPEDATA,VUNAME,VPNAME,RANDOM,DATE_TIME_CREAT) VALUES(?,?,1001,?,?,?,?)";

                            // The label is cut to its first 35 characters to fit the 35-character
                            // parameter; MODEL_SETTINGS below keeps the full label.
                            command.Parameters.Add("?", OleDbType.VarWChar, 35).Value = (oQuery.label.Length > 35 ? oQuery.label.Substring(0, 35) : oQuery.label);
                            command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                            command.Parameters.AddWithValue("?", creatDate);
                            command.ExecuteNonQuery();

                            command.Parameters.Clear();
                            command.CommandText = "SELECT CAST(PID AS INTEGER) FROM PATTERNEXP WHERE VUNAME=? AND VPNAME=? AND RANDOM=? AND DATE_TIME_CREAT=?";
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                            command.Parameters.AddWithValue("?", creatDate);
                            ids.idPattern = GetId(command);

                            command.Parameters.Clear();
                            // XMLID 1100 is the element getColumns names "pattern", so Get parses
                            // FIELDNAME as JSON for columns, take and sort.
                            command.CommandText = "INSERT INTO PATTERNEXPELMNT (PID,XMLID,FIELDNAME) VALUES (?, 1100,?)";
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                            command.Parameters.Add("?", OleDbType.VarWChar, 2000).Value = oQuery.pattern;
                            command.ExecuteNonQuery();

                            command.Parameters.Clear();
                            // Links the model id to the new filter and pattern ids; Get finds the
                            // model through these ids.
                            command.CommandText = "INSERT INTO MODEL_SETTINGS(IDMODEL,IDFILTER,PID,LABEL) VALUES (?,?,?,?)";
                            command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                            command.Parameters.Add("?", OleDbType.VarWChar, 255).Value = oQuery.label;
                            command.ExecuteNonQuery();
                        }
                        else
                        {
                            // ids.label comes from MODEL_SETTINGS, and the same comparison also
                            // decides whether the FILTERPAY and PATTERNEXP labels are rewritten
                            // below.
                            if (ids.label != oQuery.label)
                            {
                                command.Parameters.Clear();
                                command.CommandText = "UPDATE MODEL_SETTINGS SET LABEL=? WHERE IDMODEL=?";
                                command.Parameters.Add("?", OleDbType.VarWChar, 255).Value = oQuery.label;
                                command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                                command.ExecuteNonQuery();
                            }

                            // When the model has no filter (idFilter 0), the filter text of this
                            // request is not stored at all.
                            if (ids.idFilter != 0)
                            {
                                // A legacy filter (TYPE 1000 to 1006) is left untouched. A new
                                // FILTERPAY row is made with type+100, MODEL_SETTINGS is pointed
                                // at it, and the new filter text then goes under the new id.
                                if (ids.filterType == "legacy")
                                {
                                    command.Parameters.Clear();
                                    command.CommandText = "INSERT INTO FILTERPAY(VUNAME,VPNAME,RANDOM,DATE_TIME_CREAT,LIBELLE,TYPE,UTILISATION) VALUES(?,?,?,?,?,?,?)";
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                                    command.Parameters.AddWithValue("?", creatDate);
                                    command.Parameters.Add("?", OleDbType.VarWChar, 255).Value = oQuery.label;
                                    command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
                                    if (dsnType == DsnType.Oracle)
                                    {
                                        command.Parameters.Add("?", OleDbType.Numeric, 1).Value = (oQuery.shared ? 1 : 0);
                                    }
                                    else
                                    {
                                        command.Parameters.Add("?", OleDbType.Boolean).Value = (oQuery.shared ? 1 : 0);
                                    }
                                    command.ExecuteNonQuery();
                                    command.Parameters.Clear();
                                    command.CommandText = "SELECT CAST(IDFILTER AS INTEGER) FROM FILTERPAY WHERE VUNAME=? AND VPNAME=? AND RANDOM=? AND DATE_TIME_CREAT=?";
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                                    command.Parameters.AddWithValue("?", creatDate);
                                    ids.idFilter = GetId(command);
                                    command.Parameters.Clear();
                                    command.CommandText = "UPDATE MODEL_SETTINGS SET IDFILTER=? WHERE IDMODEL=?";
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                                    command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                                    command.ExecuteNonQuery();
                                }
                                else
                                {
                                    // A filter of this model's own is edited in place: sharing
                                    // flag and label only when they changed, then its elements are
                                    // removed.
                                    if (ids.shared != oQuery.shared)
                                    {
                                        command.Parameters.Clear();
                                        command.CommandText = "UPDATE FILTERPAY SET UTILISATION=? WHERE IDFILTER=?";
                                        if (dsnType == DsnType.Oracle)
                                        {
                                            command.Parameters.Add("?", OleDbType.Numeric, 1).Value = (oQuery.shared ? 1 : 0);
                                        }
                                        else
                                        {
                                            command.Parameters.Add("?", OleDbType.Boolean).Value = (oQuery.shared ? 1 : 0);
                                        }
                                        command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                                        command.ExecuteNonQuery();
                                    }

                                    if (ids.label != oQuery.label)
                                    {
                                        command.Parameters.Clear();
                                        command.CommandText = "UPDATE FILTERPAY SET LIBELLE=? WHERE IDFILTER=?";
                                        command.Parameters.Add("?", OleDbType.VarWChar, 255).Value = oQuery.label;
                                        command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                                        command.ExecuteNonQuery();
                                    }

                                    // All old elements are removed, so after the insert below the
                                    // filter has exactly one NATURE 1100 row holding the new JSON.
                                    command.Parameters.Clear();
                                    command.CommandText = "DELETE FROM ELEMENTPAY WHERE IDFILTER=?";
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                                    command.ExecuteNonQuery();
                                }

                                // Shared by both branches; idFilter is either the model's own
                                // filter or the one created from a legacy filter.
                                command.Parameters.Clear();
                                command.CommandText = "INSERT INTO ELEMENTPAY (IDFILTER,SELECTION,NATURE) VALUES (?,?,1100)";
                                command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                                command.Parameters.Add("?", OleDbType.VarWChar, 4000).Value = oQuery.filter;
                                command.ExecuteNonQuery();
                            }

                            // Same rule as for the filter: a model without a pattern (idPattern 0)
                            // gets no pattern text from this request.
                            if (ids.idPattern != 0)
                            {
                                // Cut to 35 characters, the same limit as for a new pattern.
                                string label = (oQuery.label.Length > 35 ? oQuery.label.Substring(0, 35) : oQuery.label);

                                // A legacy pattern (TYPEDATA 1000) is replaced by a new PATTERNEXP
                                // row, and MODEL_SETTINGS.PID is repointed; the old row is not
                                // changed.
                                if (ids.patternType == "legacy")
                                {
                                    command.Parameters.Clear();
                                    command.CommandText = "INSERT INTO PATTERNEXP (LABEL,TYPETRANS,TYPEDATA,VUNAME,VPNAME,RANDOM,DATE_TIME_CREAT) VALUES(?,?,1001,?,?,?,?)";
                                    command.Parameters.Add("?", OleDbType.VarChar, 35).Value = label;
                                    command.Parameters.Add("?", OleDbType.Integer).Value = type + 100;
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                                    command.Parameters.AddWithValue("?", creatDate);
                                    command.ExecuteNonQuery();
                                    command.Parameters.Clear();
                                    command.CommandText = "SELECT CAST(PID AS INTEGER) FROM PATTERNEXP WHERE VUNAME=? AND VPNAME=? AND RANDOM=? AND DATE_TIME_CREAT=?";
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = random;
                                    command.Parameters.AddWithValue("?", creatDate);
                                    ids.idPattern = GetId(command);
                                    command.Parameters.Clear();
                                    command.CommandText = "UPDATE MODEL_SETTINGS SET PID=? WHERE IDMODEL=?";
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                                    command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                                    command.ExecuteNonQuery();
                                }
                                else
                                {
                                    if (ids.label != oQuery.label)
                                    {
                                        command.Parameters.Clear();
                                        command.CommandText = "UPDATE PATTERNEXP SET LABEL=? WHERE PID=?";
                                        command.Parameters.Add("?", OleDbType.VarChar, 35).Value = label;
                                        command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                                        command.ExecuteNonQuery();
                                    }

                                    // Old elements go first so the pattern ends with only the
                                    // XMLID 1100 row inserted below.
                                    command.Parameters.Clear();
                                    command.CommandText = "DELETE FROM PATTERNEXPELMNT WHERE PID=?";
                                    command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                                    command.ExecuteNonQuery();
                                }

                                // Shared by both branches, writing the new JSON pattern under the
                                // current pattern id.
                                command.Parameters.Clear();
                                command.CommandText = "INSERT INTO PATTERNEXPELMNT (PID,XMLID,FIELDNAME) VALUES (?, 1100,?)";
                                command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                                command.Parameters.Add("?", OleDbType.VarWChar, 2000).Value = oQuery.pattern;
                                command.ExecuteNonQuery();
                            }
                        }

                        // Reached only when every statement succeeded; when the type maps to 0, no
                        // transaction is started and nothing is written.
                        transaction.Commit();
                        transaction.Dispose();
                        command.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs only the message, and the original exception is rethrown below.
                ApiEventSource.Log.Warning("Save model : " + ex.Message);
                try
                {
                    // transaction is null when the failure came before BeginTransaction, for
                    // example an unknown type or a failed user check, so there is nothing to roll
                    // back.
                    if (transaction != null)
                    {
                        transaction.Rollback();
                        transaction.Dispose();
                    }
                }
                catch
                {
                    //Silent
                }
                // Rethrows the first error even when the rollback also failed, since errors in the
                // rollback are swallowed above.
                throw;
            }
        }
        /// <summary>
        /// Replaces the holder's last-selected model for one type: the old MODEL_LASTSELECTED row
        /// is deleted, and when an id is given a new row is inserted. Errors after the connection
        /// is created are logged and do not reach the caller.
        /// </summary>
        private void manageSelection(HttpActionContext ActionContext, int type, SelectQuery oQuery)
        {
            using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                OleDbTransaction transaction = null;
                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;
                // The null-conditional call keeps a missing id as null instead of throwing, so the
                // request clears the selection.
                string id = oQuery.id?.ToUpper();
                // Only a non-empty id starts a transaction; clearing the selection is a single
                // DELETE without one.
                bool isSelected = !String.IsNullOrEmpty(id);
                try
                {
                    connection.MyOpen();
                    command.Connection = connection;
                    if (isSelected)
                    {
                        transaction = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                        command.Transaction = transaction;
                    }
                    // TYPE here holds the plain code from getModelType, for example 1003, not
                    // code+100.
                    command.CommandText = "DELETE FROM MODEL_LASTSELECTED WHERE VUNAME=? AND TYPE=?";
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                    command.Parameters.Add("?", OleDbType.Integer).Value = type;
                    command.ExecuteNonQuery();

                    if (isSelected)
                    {
                        // The parameters are not cleared: the holder code and the type from the
                        // DELETE fill the first two placeholders, and id is added as the third.
                        command.CommandText = "INSERT INTO MODEL_LASTSELECTED (VUNAME,TYPE,IDMODEL) VALUES(?,?,?)";
                        command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                        command.ExecuteNonQuery();
                        transaction.Commit();
                        transaction.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    ApiEventSource.Log.Warning("Select model : " + ex.Message);
                    // Without an id there is no transaction, so the error is only logged.
                    if (isSelected)
                    {
                        try
                        {
                            if (transaction != null)
                            {
                                transaction.Rollback();
                                transaction.Dispose();
                            }
                            // This rethrow is caught by the catch just below, so the error ends in
                            // the log and Select returns normally.
                            throw;
                        }
                        catch (Exception internalEx)
                        {
                            ApiEventSource.Log.Warning("Select model : " + internalEx.Message);
                        }
                    }
                }
                // Also runs after a logged error, since the catch above does not rethrow.
                command.Dispose();
            }
        }
        /// <summary>
        /// Records which model the holder last chose for a type. The caller is checked before the
        /// type is mapped, and a type that maps to 0 changes nothing.
        /// </summary>
        public void Select(HttpActionContext ActionContext, SelectQuery oQuery)
        {
            UserEntity userEntity = new UserEntity();
            // Uses the Check overload without a connection, since manageSelection opens its own.
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            int type = getModelType(oQuery.type);
            if (type != 0)
            {
                manageSelection(ActionContext, type, oQuery);
            }
        }
        /// <summary>
        /// Deletes a model owned by the caller, together with its filter and pattern when they are
        /// "model" rows, in one transaction. Errors are logged, rolled back and rethrown.
        /// </summary>
        public void Delete(HttpActionContext ActionContext, DeleteQuery oQuery)
        {
            OleDbTransaction transaction = null;
            try
            {
                using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                {
                    connection.MyOpen();
                    UserEntity userEntity = new UserEntity();
                    userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                    OleDbCommand command = new OleDbCommand();
                    command.Connection = connection;
                    transaction = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                    command.Transaction = transaction;
                    string id = oQuery.id.ToUpper();
                    // Throws ForbiddenException before any delete when another holder owns the
                    // model.
                    ModelIds ids = GetIds(command, id, oQuery.holdercode);
                    // An unknown id deletes nothing, and the empty transaction is still committed,
                    // so deleting the same id twice is not an error.
                    if (ids.exists == true)
                    {
                        command.Parameters.Clear();
                        command.CommandText = "DELETE FROM MODEL_SETTINGS WHERE IDMODEL=?";
                        command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
                        command.ExecuteNonQuery();

                        // Legacy filters are kept, since only rows of type "model" are removed.
                        if ((ids.idFilter != 0) && (ids.filterType == "model"))
                        {
                            command.Parameters.Clear();
                            command.CommandText = "DELETE FROM FILTERPAY WHERE IDFILTER=?";
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idFilter;
                            command.ExecuteNonQuery();
                        }
                        // The pattern row and its elements are removed only when the pattern is of
                        // type "model"; legacy patterns stay.
                        if ((ids.idPattern != 0)&&(ids.patternType == "model"))
                        {
                            command.Parameters.Clear();
                            command.CommandText = "DELETE FROM PATTERNEXP WHERE PID=?";
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                            command.ExecuteNonQuery();

                            command.Parameters.Clear();
                            command.CommandText = "DELETE FROM PATTERNEXPELMNT WHERE PID=?";
                            command.Parameters.Add("?", OleDbType.Numeric, 16).Value = ids.idPattern;
                            command.ExecuteNonQuery();
                        }
                    }
                    // Commits the removal of the MODEL_SETTINGS row and of each "model" filter and
                    // pattern row in one step.
                    transaction.Commit();
                    transaction.Dispose();
                    command.Dispose();
                }
            }
            catch (Exception ex)
            {
                // The rollback below runs only when BeginTransaction was reached, and a failed
                // rollback is logged in its own catch.
                ApiEventSource.Log.Warning("Delete model : " + ex.Message);
                try
                {
                    if (transaction != null)
                    {
                        transaction.Rollback();
                        transaction.Dispose();
                    }
                }
                catch (Exception internalEx)
                {
                    ApiEventSource.Log.Warning("Delete model : " + internalEx.Message);
                }
                // Rethrows the original error so the caller sees the failed delete.
                throw;
            }
        }
        /// <summary>
        /// Runs the command's current SELECT and returns the integer in the first column of the
        /// first row, throwing NotFoundException when there is no row.
        /// </summary>
        private int GetId(OleDbCommand command)
        {
            int id = 0;
            // The reader is closed on both paths, so the same command and connection can run the
            // next statement.
            OleDbDataReader reader = command.ExecuteReader();
            if (reader.Read())
            {
                id = reader.GetInteger(0);
            }
            else
            {
                // Closed before the throw, so the transaction can still be rolled back on this
                // connection.
                reader.Close();
                throw new NotFoundException();
            }
            reader.Close();
            return id;
        }
        // The ids of model id, which is saved or deleted by the holder who made it only.
        private ModelIds GetIds(OleDbCommand command, string id, string holdercode)
        {
            // All fields start at their defaults (0, "" and false), so a column that is NULL keeps
            // the default.
            ModelIds ids = new ModelIds();
            // Stays null when neither FILTERPAY nor PATTERNEXP supplies an owner, and then no
            // ownership check is made.
            string owner = null;
            // The outer joins return the model row even without a filter or pattern. FILTERTYPE is
            // "legacy" for FILTERPAY.TYPE 1000 to 1006, and PATTERNTYPE is "legacy" for TYPEDATA
            // 1000; anything else is "model". OWNER is the filter's VUNAME or, failing that, the
            // pattern's.
            command.CommandText =
@"SELECT CAST(MODEL_SETTINGS.IDFILTER AS INTEGER), 
CAST(MODEL_SETTINGS.PID AS INTEGER), 
MODEL_SETTINGS.LABEL,
CASE WHEN MODEL_SETTINGS.IDFILTER IS NULL THEN '' 
WHEN FILTERPAY.TYPE in (1000,1001,1002,1003,1004,1005,1006) THEN 'legacy' 
ELSE 'model' 
END AS FILTERTYPE,
CASE WHEN MODEL_SETTINGS.PID=0 THEN '' 
WHEN PATTERNEXP.TYPEDATA=1000 THEN 'legacy' 
ELSE 'model' 
END AS PATTERNTYPE,
FILTERPAY.UTILISATION,
COALESCE(FILTERPAY.VUNAME,PATTERNEXP.VUNAME) AS OWNER
FROM MODEL_SETTINGS
LEFT OUTER JOIN FILTERPAY ON MODEL_SETTINGS.IDFILTER=FILTERPAY.IDFILTER 
LEFT OUTER JOIN PATTERNEXP ON MODEL_SETTINGS.PID=PATTERNEXP.PID 
WHERE IDMODEL=?";
            // The command must come in with no parameters, since this one is meant to be the only
            // value; callers clear the list before their next statement.
            command.Parameters.Add("?", OleDbType.VarChar, 50).Value = id;
            OleDbDataReader reader = command.ExecuteReader();
            // Only the first row is read, so exists is true whenever MODEL_SETTINGS has the id.
            ids.exists = reader.Read();
            if (ids.exists)
            {
                if (!reader.IsDBNull(0))
                {
                    ids.idFilter = reader.GetInteger(0);
                }
                if (!reader.IsDBNull(1))
                {
                    ids.idPattern = reader.GetInteger(1);
                }
                if (!reader.IsDBNull(2))
                {
                    // Read as stored, and Save compares this with the request label to decide
                    // which labels to rewrite.
                    ids.label = reader.GetString(2);
                }
                if (!reader.IsDBNull(3))
                {
                    ids.filterType = reader.GetString(3);
                }
                if (!reader.IsDBNull(4))
                {
                    ids.patternType = reader.GetString(4);
                }
                if (!reader.IsDBNull(5))
                {
                    // UTILISATION 1 marks a shared filter; any other value counts as private.
                    ids.shared = reader.GetInteger(5) == 1;
                }
                if (!reader.IsDBNull(6))
                {
                    // Trimmed because the owner code may come back padded.
                    owner = reader.GetString(6).Trim();
                }
            }
            reader.Close();
            // Both sides are trimmed and compared case-insensitively, so "ab12" matches "AB12  ".
            // The exception is thrown after the reader is closed, and callers roll back.
            if (owner != null && !owner.Equals(holdercode.Trim(), StringComparison.OrdinalIgnoreCase))
                throw new ForbiddenException("Model of another holder");
            return ids;
        }
    }
}
