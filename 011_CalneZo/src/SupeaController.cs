/*
 * Serves POST endpoints under v1/supea that read file lifecycle statuses, audit events, entity and
 * user lists and contract access rights from an OLE DB database, and that rewrite the contract
 * rights held by a supervision user. Each public action checks the model state, calls a private
 * worker named with a "2" suffix, and turns ForbiddenException into 403,
 * UnauthorizedAccessException into 401 and any other exception into 400 carrying its message. The
 * workers build a connection from the "ConnectionString" action argument and call UserEntity.Check
 * with the query's entity, holder and fn codes before reading or writing anything. Each worker
 * then reuses one OleDbCommand for its statements. The save path runs its delete and all of its
 * inserts in one transaction and cuts the selected ids into groups of at most 999 with splitList.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;
using System.Linq;
using System.Xml.Serialization;
using System.IO;
using static System.Collections.Specialized.BitVector32;
using static System.Net.Mime.MediaTypeNames;
using System.Runtime.Remoting.Messaging;
using Sage.Eb;

namespace CalneZo
{
    [GroupName("Supervision Extended Production Api")]
    [RoutePrefix("v1/supea")]
    [UmapiRole(UmapiRoleLevel.ExtendedApi)]
    [LicenceMode(LicenceProfil.All)]
    public partial class SupeaController : ApiController
    {

        #region File Lifecycle statuses

        /// <summary>Get the lifecycle statuses of a file</summary>
        /// <param name="oQuery">Query</param>
        /// <response code="200">Return the File Lifecycle statuses</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("getfilelifecycle")]
        [HttpPost]
        [ResponseType(typeof(FileLifeCycleSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(FileLifeCycleSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetFileLifeCycle(FileLifeCycleQuery oQuery)
        {
            // The catch clauses go from specific to general, so the two access exceptions get
            // their own status codes before the final Exception clause catches everything else.
            try
            {
                // Binding or validation errors return 400 with the model state, before any
                // connection is opened.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                // Exceptions raised inside the worker, including those from UserEntity.Check, come
                // back here and are mapped to a status code below.
                var oResponse = GetFileLifeCycle2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                // Returns 403 with an empty body. The exception's message is not passed on.
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                // Every other failure, such as an OLE DB error or a bad cast, is reported as 400
                // with only the exception message.
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Builds the response in two steps. It first finds the S_TFI row whose REFANT_TFI points
        /// back at the requested id. It then collects that id's status history from two tables,
        /// newest first.
        /// </summary>
        FileLifeCycleSupeaResponse GetFileLifeCycle2(FileLifeCycleQuery oQuery)
        {
            FileLifeCycleSupeaResponse oResponse = new FileLifeCycleSupeaResponse();
            // -1 marks the case where no S_TFI row has REFANT_TFI equal to the id. The value stays
            // -1 when the first query returns no row.
            oResponse.nextref = -1;

            // The connection string comes from the action arguments. The "as string" cast gives
            // null when that entry is not a string.
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                // Check runs before any query, so a caller it rejects gets an exception and no
                // file data is read.
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                // Only the first row is read. If several rows name this id in REFANT_TFI, the
                // database's row order decides which REF_TFI is returned.
                oCommand.CommandText = string.Format("SELECT REF_TFI FROM S_TFI WHERE REFANT_TFI={0}", oQuery.id);
                OleDbDataReader oReader = oCommand.ExecuteReader();
                if (oReader.Read())
                {
                    oResponse.nextref = oReader.GetInteger("REF_TFI");
                }
                // The first reader is closed before the same command runs its second statement.
                oReader.Close();

                List<FileLifeCycleStatus> oStatuses = new List<FileLifeCycleStatus>();
                // UNION ALL merges status rows from WMSTATUS_S_TFI, with user names joined from
                // UTILS by VUNAME, and status rows from WMFILEDE, which carry no user. The three
                // NULL columns keep both SELECTs the same width. The combined rows take the first
                // SELECT's column names, so WMFILEDE's REFTFI is read as REF_TFI. ORDER BY sorts
                // the merged set with the newest STATUS_DATE first.
                oCommand.CommandText = @"SELECT REF_TFI,STATUS,STATUS_DATE,STATUS_VUNAME,U.NOM_UTIL,U.PRENOM_UTIL FROM WMSTATUS_S_TFI
LEFT OUTER JOIN UTILS U ON STATUS_VUNAME=U.VUNAME
WHERE REF_TFI=?
UNION ALL
SELECT REFTFI,STATUS,STATUS_DATE,NULL,NULL,NULL FROM WMFILEDE WHERE REFTFI=?
ORDER BY STATUS_DATE DESC";
                // OLE DB binds "?" markers by position. These two parameters fill the two
                // REF_TFI=? markers in order, and the name "?" plays no part.
                oCommand.Parameters.Add("?", OleDbType.Integer).Value = oQuery.id;
                oCommand.Parameters.Add("?", OleDbType.Integer).Value = oQuery.id;
                oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    FileLifeCycleStatus oStatus = new FileLifeCycleStatus();
                    oStatus.id = oReader.GetInteger("REF_TFI");
                    // GetDateTime needs a non-null STATUS_DATE on every row. A DBNull value
                    // throws, and the action reports it as 400.
                    oStatus.status_date = oReader.GetDateTime(oReader.GetOrdinal("STATUS_DATE"));
                    // The integer is cast to FileStatus with no range check. A value with no
                    // matching member passes through as an undefined enum value.
                    oStatus.status = (FileStatus)oReader.GetInteger("STATUS");
                    // WMFILEDE rows hold NULL in the user columns. DBNull.ToString() returns an
                    // empty string, so those statuses carry "" for the user code, first name and
                    // last name.
                    oStatus.statusvuname = oReader["STATUS_VUNAME"].ToString().Trim();
                    oStatus.firstname = oReader["PRENOM_UTIL"].ToString().Trim();
                    oStatus.lastname = oReader["NOM_UTIL"].ToString().Trim();
                    oStatuses.Add(oStatus);
                }
                oResponse.filestatus = oStatuses;
                oReader.Close();

                oCommand.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }

        #endregion

        #region Event data

        /// <summary>Get the events of a file</summary>
        /// <param name="oQuery">Query</param>
        /// <response code="200">Return the event data</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("geteventdata")]
        [HttpPost]
        [ResponseType(typeof(EventDataSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EventDataSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetEventData(EventDataQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                var oResponse = GetEventData2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Returns the P5CPDS audit events whose LIBELLE1 contains the file id as a separate token,
        /// newest first. An id with no events yields an empty list, which the action returns as an
        /// empty array.
        /// </summary>
        List<EventDataSupeaResponse> GetEventData2(EventDataQuery oQuery)
        {
            List<EventDataSupeaResponse> oResponse = new List<EventDataSupeaResponse>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                string sSelect = "SELECT AUDITID,DATETIME_EVT,TYPE_EVT,LIBELLE1,LIBELLE2,LIBELLE3,LIBELLE4 FROM EVENT";
                string sWhere = " WHERE NOMMODULE='P5CPDS' AND (LIBELLE1 like ? OR LIBELLE1 like ?)";
                // The two patterns match the id when a space or a colon comes before it and a
                // space comes after it. For id 42, "file 42 sent" and "ref:42 ok" match. "file 420
                // sent" does not match, and neither does a label ending in "42" with no trailing
                // space.
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = string.Format("% {0} %", oQuery.id);
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = string.Format("%:{0} %", oQuery.id);
                sSelect += sWhere;

                // The parameters were added before CommandText was set. Only their order against
                // the two "?" markers matters.
                oCommand.CommandText = string.Format("{0} ORDER BY DATETIME_EVT DESC", sSelect);
                OleDbDataReader oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    EventDataSupeaResponse oEvent = new EventDataSupeaResponse();
                    oEvent.id = oReader.GetInteger("AUDITID");
                    oEvent.datetime_evt = oReader.GetDateTime(oReader.GetOrdinal("DATETIME_EVT"));
                    // TYPE_EVT is cast to HstType without a range check.
                    oEvent.type = (HstType)oReader.GetInteger("TYPE_EVT");
                    // GetFormattedLabel is handed the reader while it is positioned on the current
                    // row, so it must run before the next Read moves the reader on.
                    oEvent.detail = EVENT_Filter.GetFormattedLabel(oReader);
                    oResponse.Add(oEvent);
                }
                oReader.Close();

                oCommand.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }

        #endregion

        #region Test

        /// <summary>Check whether events exist for a file</summary>
        /// <param name="oQuery">Query</param>
        /// <response code="200">Return if event is exist</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("geteventcount")]
        [HttpPost]
        [ResponseType(typeof(EventDataSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EventDataSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetEventCount(EventDataQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                // The response is the EventCountSupeaResponse built by the worker.
                var oResponse = GetEventCount2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Uses the same module filter and the same two LIKE patterns as GetEventData2, so
        /// iseventexist is true exactly when that method would return at least one event for the
        /// same id.
        /// </summary>
        EventCountSupeaResponse GetEventCount2(EventDataQuery oQuery)
        {
            EventCountSupeaResponse oResponse = new EventCountSupeaResponse();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                string sSelect = "SELECT COUNT(*) FROM EVENT";
                string sWhere = " WHERE NOMMODULE='P5CPDS' AND (LIBELLE1 like ? OR LIBELLE1 like ?)";
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = string.Format("% {0} %", oQuery.id);
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = string.Format("%:{0} %", oQuery.id);
                oCommand.CommandText = sSelect + sWhere;
                OleDbDataReader oReader = oCommand.ExecuteReader();
                // COUNT(*) returns one row even when nothing matches. iseventexist becomes true
                // only for a count above zero and otherwise keeps its default of false.
                if (oReader.Read())
                {
                    oResponse.iseventexist = oReader.GetInteger(0) > 0;
                }
                oReader.Close();

                oCommand.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }

        #endregion

        #region Entity User List

        /// <summary>Get the list of entities and users</summary>
        /// <param name="oQuery">Query, mandatory entitycode, holdercode et fncode</param>
        /// <response code="200">Return list of entities and users</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("getentityuserlist")]
        [HttpPost]
        [ResponseType(typeof(EntityListResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EntityListResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getEntityUserList(PdsHolderQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                // The returned object holds two independent lists: entities and users.
                var oResponse = getEntityUserList2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Both lists are created up front, so a query that finds no rows still returns empty
        /// arrays rather than null.
        /// </summary>
        EntityListResponse getEntityUserList2(PdsHolderQuery oQuery)
        {
            EntityListResponse oResponse = new EntityListResponse();
            oResponse.entities = new List<CodeElement>();
            oResponse.users = new List<CodeUserElement>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // "$AA$" is compared without regard to case. When it matches, no entity filter is
                // added and every ENTITE row with TYPE_PARTENAIRE 1 to 4 is listed. Any other code
                // limits the list to that entity and to the entities whose ATTACH_ENTITY names it.
                bool bEntityIsCPT = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                string sSelect = "SELECT VPNAME,NOM FROM ENTITE WHERE TYPE_PARTENAIRE IN (1,2,3,4)";
                string sWhere = string.Empty;
                if (!bEntityIsCPT)
                {
                    sWhere = " AND (RTRIM(VPNAME)=? OR RTRIM(ATTACH_ENTITY)=?)";
                    // The column side is RTRIMmed so trailing blanks in stored values do not
                    // defeat equality. The parameter value itself is sent untrimmed and sized at 8
                    // characters.
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.entitycode;
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.entitycode;
                }

                // With no filter, sWhere is empty and the text becomes the base SELECT followed
                // directly by ORDER BY NOM ASC.
                oCommand.CommandText = string.Format("{0}{1} ORDER BY NOM ASC", sSelect, sWhere);
                OleDbDataReader oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    CodeElement oItem = new CodeElement();
                    oItem.label = oReader["NOM"].ToString().Trim();
                    oItem.code = oReader["VPNAME"].ToString().Trim();
                    oResponse.entities.Add(oItem);
                }
                oReader.Close();

                // The user query has no WHERE clause, so every UTILS row is returned whatever
                // entitycode the caller sent.
                oCommand.CommandText = "SELECT VUNAME,VPNAME,NOM_UTIL,PRENOM_UTIL FROM UTILS ORDER BY NOM_UTIL ASC, PRENOM_UTIL ASC";
                oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    CodeUserElement usr = new CodeUserElement();
                    usr.code = oReader["VUNAME"].ToString().Trim();
                    // Each user carries its VPNAME, so the caller can match users to the entity
                    // codes listed above.
                    usr.entitycode = oReader["VPNAME"].ToString().Trim();
                    usr.firstname = oReader["PRENOM_UTIL"].ToString().Trim();
                    usr.lastname = oReader["NOM_UTIL"].ToString().Trim();
                    oResponse.users.Add(usr);
                }
                oReader.Close();

                oCommand.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }
        #endregion

        #region Contract access

        /// <summary>Get the contract access of a supervision user</summary>
        /// <param name="oQuery">Query</param>
        /// <response code="200">Return contract access per sup</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("getaccesscontractsup")]
        [HttpPost]
        [ResponseType(typeof(AccessContractSupResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(AccessContractSupResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetAccessContractSup(AccessContractSupQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                var oResponse = GetAccessContractSup2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Lists every contract right defined for the supervision entity sup_entitycode. Each right
        /// is flagged as selected when user sup_usercode holds it. The list is ordered by entity,
        /// service, client and protocol.
        /// </summary>
        List<AccessContractSupResponse> GetAccessContractSup2(AccessContractSupQuery oQuery)
        {
            List<AccessContractSupResponse> oResponse = new List<AccessContractSupResponse>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                // WMRIGHTENTITY rows are kept by WMVPNAME. The LEFT JOIN to WMRIGHTUSER is limited
                // to the given user, so ACC is 1 when that user has a row for the right and 0
                // otherwise. ENTITE is joined twice: once for the owning entity's name and once
                // for the client's name. Missing labels or names read back as empty strings. Two
                // WMRIGHTUSER rows for the same user and WMREID would repeat the contract in the
                // list.
                oCommand.CommandText = @"SELECT WE.WMREID,WE.VPNAME,WE.VXNAME,WE.VCNAME,IC.LIBELLE,WE.PROTOCOLE,WE.CONTRACTMODE, 
CASE WHEN WU.WMREID IS NULL THEN 0 ELSE 1 END AS ACC,E.NOM AS ENTITYNAME,C.NOM AS CLIENTNAME,S.LIBELLE AS SERVICENAME 
FROM WMRIGHTENTITY WE 
LEFT OUTER JOIN ICAPI_CNT IC ON RTRIM(IC.VPNAME) = RTRIM(WE.VPNAME) AND RTRIM(IC.VXNAME) = RTRIM(WE.VXNAME) AND IC.PROTOCOLE = WE.PROTOCOLE 
AND IC.VCNAME = RTRIM(WE.VCNAME) 
LEFT OUTER JOIN WMRIGHTUSER WU ON WU.WMREID = WE.WMREID AND RTRIM(WU.VUNAME) = ?
LEFT OUTER JOIN ENTITE E ON RTRIM(WE.VPNAME)=RTRIM(E.VPNAME)
LEFT OUTER JOIN ENTITE C ON RTRIM(WE.VCNAME)=RTRIM(C.VPNAME)
LEFT OUTER JOIN SRVC S ON RTRIM(WE.VXNAME)=RTRIM(S.VXNAME)
WHERE RTRIM(WE.WMVPNAME) = ?
ORDER BY WE.VPNAME ASC,WE.VXNAME ASC,WE.VCNAME ASC,WE.PROTOCOLE ASC";
                // The order of these two lines must follow the markers. The first "?" is the user
                // in the WMRIGHTUSER join, and the second is the entity in WHERE. Both values are
                // trimmed to match the RTRIMmed columns.
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = oQuery.sup_usercode.Trim();
                oCommand.Parameters.Add("?", OleDbType.VarChar).Value = oQuery.sup_entitycode.Trim();

                OleDbDataReader oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    AccessContractSupResponse oContract = new AccessContractSupResponse();

                    oContract.id = oReader.GetInteger("WMREID");
                    oContract.label = oReader["LIBELLE"].ToString().Trim();
                    oContract.entitycode = oReader["VPNAME"].ToString().Trim();
                    oContract.entityname = oReader["ENTITYNAME"].ToString().Trim();
                    oContract.servicecode = oReader["VXNAME"].ToString().Trim();
                    oContract.servicename = oReader["SERVICENAME"].ToString().Trim();
                    oContract.clientcode = oReader["VCNAME"].ToString().Trim();
                    oContract.clientname = oReader["CLIENTNAME"].ToString().Trim();
                    // PROTOCOLE and CONTRACTMODE are cast to their enums without range checks.
                    oContract.protocolname = (Protocol)oReader.GetInteger("PROTOCOLE");
                    oContract.contractmode = (HstMode)oReader.GetInteger("CONTRACTMODE");
                    // ACC comes from the CASE expression, which can only be 0 or 1.
                    oContract.selected = oReader.GetInteger("ACC") == 1;
                    oResponse.Add(oContract);
                }
                oReader.Close();

                oCommand.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }

        /// <summary>Save the contract access of a supervision user</summary>
        /// <param name="oQuery">Query</param>
        /// <response code="200">Return the issue of the save</response>
        /// <response code="400">If problem encountered during method executing</response>
        /// <response code="401">Request unauthorized</response>
        /// <response code="403">Forbidden to access to the entity</response>
        /// <response code="500">Internal error</response>
        [Route("savecontractsups")]
        [HttpPost]
        [ResponseType(typeof(SaveContractSupsSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(SaveContractSupsSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult SaveContractSups(SaveContractSupsQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                var oResponse = SaveContractSups2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Replaces the user's rights under one supervision entity. It deletes every right the user
        /// holds there, then inserts the ids in selids. Both steps run in one transaction that is
        /// committed only at the end.
        /// </summary>
        SaveContractSupsSupeaResponse SaveContractSups2(SaveContractSupsQuery oQuery)
        {
            SaveContractSupsSupeaResponse oResponse = new SaveContractSupsSupeaResponse();

            // The using statement's body is a try whose catch rethrows unchanged, so any failure
            // reaches the action. When a step throws, Commit is never reached.
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                try
                {
                    oConnection.MyOpen();
                    UserEntity user = new UserEntity();
                    // This Check overload receives the action context and the codes but no
                    // connection.
                    user.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                    OleDbCommand oCommand = new OleDbCommand();
                    oCommand.Connection = oConnection;
                    // The transaction is attached to the command, and every later statement runs
                    // on this same command.
                    oCommand.Transaction = oConnection.BeginTransaction();

                    // The delete only touches rights whose WMRIGHTENTITY row belongs to
                    // sup_entitycode. The user's rights under other supervision entities stay as
                    // they are.
                    oCommand.CommandText = @"DELETE FROM WMRIGHTUSER WHERE RTRIM(VUNAME)=? AND WMREID IN 
(SELECT WMREID FROM WMRIGHTENTITY WHERE RTRIM(WMVPNAME)=?)";
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.sup_usercode;
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.sup_entitycode;
                    // The delete runs through ExecuteReader. The reader is closed at once so the
                    // command can be used again.
                    OleDbDataReader oReader = oCommand.ExecuteReader();
                    oReader.Close();
                    // The parameters are cleared so that each following statement starts with an
                    // empty positional list.
                    oCommand.Parameters.Clear();
                    // When selids is empty, the call only revokes rights, and the issue stays
                    // "SuccessRemove".
                    oResponse.issue = "SuccessRemove";

                    if (oQuery.selids.Count > 0)
                    {
                        // Cuts the ids into groups so that no IN list has more than 999 markers.
                        // For example, 2500 ids give groups of 999, 999 and 502, and each group is
                        // inserted by its own statement in the same transaction.
                        List<List<long>> ids = splitList(oQuery.selids, 999);
                        foreach (List<long> portion in ids)
                        {
                            string sParameters = "?";
                            // Builds one marker per id in this group. A group of 3 gives "?"
                            // followed by ",?,?", which is "?,?,?". splitList never yields an
                            // empty group, so Count - 1 is never negative.
                            sParameters += string.Concat(Enumerable.Repeat(",?", portion.Count - 1));

                            // Parameters are added in marker order: first the user code for
                            // "SELECT ?", then one per id in the IN list, then the entity code
                            // added after CommandText. That makes portion.Count + 2 parameters in
                            // all.
                            oCommand.Parameters.Add("?", OleDbType.VarChar).Value = oQuery.sup_usercode.Trim();
                            foreach (long id in portion)
                            {
                                // Ids are bound as 32-bit integers. In the default unchecked
                                // context the cast keeps only the low 32 bits of a long.
                                int eId = (int)id;
                                oCommand.Parameters.Add("?", OleDbType.Integer).Value = eId;
                            }

                            // INSERT ... SELECT inserts only ids that exist in WMRIGHTENTITY under
                            // this supervision entity. Any other id produces no row and raises no
                            // error. A repeated id inside one group yields a single row, but the
                            // same id in two groups is inserted twice.
                            oCommand.CommandText = string.Format(@"INSERT INTO WMRIGHTUSER (VUNAME,WMREID) 
SELECT ?,WMREID FROM WMRIGHTENTITY WHERE WMREID IN ({0}) AND RTRIM(WMVPNAME)=?", 
                                sParameters);
                            // The entity code is sent untrimmed with size 8, and the RTRIMmed
                            // column absorbs trailing blanks in the stored value.
                            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.sup_entitycode;
                            oReader = oCommand.ExecuteReader();
                            oReader.Close();
                            oCommand.Parameters.Clear();
                        }

                        // The issue is set only after every group has been inserted without an
                        // exception.
                        oResponse.issue = "SuccessSave";                       
                    }

                    // The commit makes the delete and all inserts visible together. A failure
                    // before this line leaves nothing committed.
                    oCommand.Transaction.Commit();
                    oCommand.Dispose();
                    oConnection.Close();
                }
                catch (Exception)
                {
                    throw;
                }
            return oResponse;
        }


        /// <summary>
        /// Pairs each element with its index and groups by index / chunkSize, so each group is a
        /// run of consecutive elements in the original order. With chunkSize 999, indexes 0 to 998
        /// form group 0 and indexes 999 to 1997 form group 1. An empty source gives an empty list,
        /// and a chunkSize of 0 throws DivideByZeroException.
        /// </summary>
        public static List<List<long>> splitList(List<long> source, Int32 chunkSize = 999)
        {
            return source
                .Select((x, i) => new { Index = i, Value = x })
                .GroupBy(x => x.Index / chunkSize)
                .Select(x => x.Select(v => v.Value).ToList())
                .ToList();
        }
        #endregion

        #region Transmitted file

        /// <summary>
        /// Returns the worker's result as a list of TransmittedFileResponse. It checks the model
        /// state and maps exceptions to status codes in the same way as the other actions.
        /// </summary>
        [Route("gettransmittedfile")]
        [HttpPost]
        [ResponseType(typeof(List<TransmittedFileResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<TransmittedFileResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetTransmittedFile(TransmittedFileSupeaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                // Any exception from the worker goes through the catch clauses below, like the
                // other actions.
                var oResponse = GetTransmittedFile2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception ex)
            {
                return BadRequest(ex.Message);
            }
        }
        #endregion
    }
}
