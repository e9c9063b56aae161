/*
 * Serves the web API's supervision operations: failed receive and send transfers read from the
 * transfer history, resetting file access counters, remediation reports, and a background keyvault
 * update that is started by one call and polled by another. Each public action checks ModelState,
 * then calls a private worker that runs the UserEntity check before any work. The action turns
 * ForbiddenException into 403, UnauthorizedAccessException into 401 and any other exception into
 * 400 with its message. The two keyvault actions share MemoryCache entries keyed "UPDATEKEYVAULT:"
 * plus a generated id, so the start call must run before any poll. The file also declares request
 * and response shapes for file life cycle, events, user lists, supervision contracts and
 * transmitted files.
 */
using CalneZo.Requests;
using CalneZo.Requests.Common;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.Caching;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        #region Entity

        #region FileLifeCycle

        /// <summary>
        /// Query for one file's life cycle; id selects the file and the holder fields come from
        /// PdsHolderQuery.
        /// </summary>
        public class FileLifeCycleQuery : PdsHolderQuery
        {
            [Required] public int id { get; set; }
        }

        /// <summary>
        /// One status step in a file's life cycle, with the date it was reached and the user fields
        /// filled alongside it.
        /// </summary>
        public class FileLifeCycleStatus
        {
            public int id { get; set; }
            public DateTime? status_date { get; set; }
            public FileStatus status { get; set; }

            public string lastname { get; set; }
            public string firstname { get; set; }
            public string statusvuname { get; set; }
        }

        /// <summary>
        /// Page of life-cycle statuses; nextref is returned next to the list.
        /// </summary>
        public class FileLifeCycleSupeaResponse
        {
            public int nextref { get; set; }
            public List<FileLifeCycleStatus> filestatus { get; set; }
        }

        #endregion

        #region EventData

        /// <summary>
        /// One history event of a file: its id, timestamp, HstType and free-text detail.
        /// </summary>
        public class EventDataSupeaResponse
        {
            public int id { get; set; }
            public DateTime? datetime_evt { get; set; }
            public HstType type { get; set; }
            public string detail { get; set; }
        }

        /// <summary>
        /// Answers whether any event exists, without returning the events.
        /// </summary>
        public class EventCountSupeaResponse
        {
            public bool iseventexist { get; set; }
        }

        /// <summary>
        /// Query selecting the events of one file by its id.
        /// </summary>
        public class EventDataQuery : PdsHolderQuery
        {
            [Required] public int id { get; set; }
        }

        #endregion

        #endregion Entity

        #region HST

        #region ReceiveFailureSupea

        /// <summary>
        /// Builds the list of received transfers that failed, newest first, with one SQL statement
        /// over HST_TRF. Rows come back only after the user check passes, and a non-admin sees only
        /// rows reachable through its rights tables.
        /// </summary>
        private List<ReceiveFailureSupeaResponse> getreceivefailures2(ReceiveFailureSupeaQuery oQuery)
        {
            List<ReceiveFailureSupeaResponse> lrfp = new List<ReceiveFailureSupeaResponse>();

            var con = ActionContext.ActionArguments["ConnectionString"] as string;
            using (OleDbConnection connection = new OleDbConnection(con))
            {
                connection.MyOpen();

                // Contrôle utilisateur (existe, actif, pas readonly ni verrouillé)
                // Lève exception si erreur de parsing JSON ou de contrôle
                var oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // Si le compte utilisateur souhaité = admin (valeur $AA$)
                var isAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;

                // Enum.TryParse overwrites the out value on failure, so a missing or unparsable
                // setting yields default(DsnType) rather than SqlServer.
                DsnType temporaryDsnType = DsnType.SqlServer;
                Enum.TryParse<DsnType>(MyConfig.AppSettings("DsnType"), out temporaryDsnType);
                // Oracle rejects AS before a table alias, so "AS " is added before TR only for
                // other providers.
                string asClause = temporaryDsnType == DsnType.Oracle ? "" : "AS ";

                // For a non-admin this join keeps only transfers whose entity, service, client and
                // protocol match a WMRIGHTENTITY row granted to users sharing the caller's
                // ID_UTIL. The single "?" is bound later to holdercode.
                string sjoin = isAdmin ? string.Empty : @"INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=T.VPNAME AND RTRIM(WE.VXNAME)=T.VFNAME
AND WE.VCNAME=T.VCNAME AND WE.PROTOCOLE=T.TYPE_PTC AND WE.CONTRACTMODE=0
AND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                // The two UNION ALL branches pick, for each NUMREQINT, the row with the latest
                // DATETIME: the first for requests with exactly one history row, the second for
                // those with several. Both keep ACCES=1, MODETRF=0 and no NUMREQREL, and the outer
                // query keeps TYPE=2. HST_RCP is left-joined, so a transfer with no campaign still
                // appears, with an empty CAMPAIGNNAME.
                string cmd = $@"SELECT HSTID,DATETIME,VPNAME,ENTITYNAME,TYPE_PTC,VFNAME,LIBELLE,VCNAME,CLIENTNAME,PTCLIBRC,SECLIBRC,NUMREQEX,R.CAMPAIGNNAME FROM
((
	SELECT HSTID,CORRFILEID,TYPE,DATETIME,F.ALIASFIC,T.VPNAME,E.NOM AS ENTITYNAME,T.TYPE_PTC,T.VFNAME,S.LIBELLE,T.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,T.NUMREQEX FROM HST_TRF T 
		LEFT OUTER JOIN ENTITE E ON T.VPNAME=RTRIM(E.VPNAME)
		LEFT OUTER JOIN ENTITE C ON T.VCNAME=C.VPNAME
		LEFT OUTER JOIN SRVC S ON T.VFNAME=RTRIM(S.VXNAME)
        LEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=T.IDFICVFS {sjoin}
		WHERE T.NUMREQREL IS NULL AND T.ACCES=1 AND T.MODETRF=0 AND HSTID IN
		(
			SELECT HSTID FROM HST_TRF T1,(SELECT NUMREQINT,MAX(DATETIME) AS DT FROM HST_TRF GROUP BY NUMREQINT HAVING COUNT(*)=1) T2
				WHERE T1.NUMREQINT=T2.NUMREQINT and T1.DATETIME=T2.DT
		)
)
UNION ALL
(
	SELECT HSTID,CORRFILEID,TYPE,DATETIME,F.ALIASFIC,T.VPNAME,E.NOM AS ENTITYNAME,T.TYPE_PTC,T.VFNAME,S.LIBELLE,T.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,T.NUMREQEX FROM HST_TRF T
		LEFT OUTER JOIN ENTITE E ON T.VPNAME=RTRIM(E.VPNAME)
		LEFT OUTER JOIN ENTITE C ON T.VCNAME=C.VPNAME
		LEFT OUTER JOIN SRVC S ON T.VFNAME=RTRIM(S.VXNAME)
        LEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=T.IDFICVFS {sjoin}
		WHERE T.NUMREQREL IS NULL AND T.ACCES=1 AND T.MODETRF=0 AND HSTID IN 
		(
			SELECT HSTID FROM HST_TRF T1,(SELECT NUMREQINT,MAX(DATETIME) AS DT FROM HST_TRF GROUP BY NUMREQINT HAVING COUNT(*)>1) T2
				WHERE T1.NUMREQINT=T2.NUMREQINT and T1.DATETIME=T2.DT
		)
)) {asClause}TR
LEFT OUTER JOIN HST_RCP R ON TR.NUMREQEX=R.CAMPAIGNRQST
WHERE TR.TYPE=2";

                // The filter object is given the user's language before it turns oQuery.filter
                // into SQL text.
                var hst_trf_filter = new HST_TRF_Filter() { m_language = oUserEntity.m_language };
                // The filter text is appended after the WHERE and before the ORDER BY that is
                // added last, so its conditions become part of that WHERE.
                string outFilterClause = DbFilterClause.ToString(oQuery.filter, hst_trf_filter);
                if (outFilterClause.Length > 0)
                {
                    cmd += outFilterClause;
                }

                // sjoin appears in both UNION branches, so its "?" occurs twice. OleDb binds
                // positionally, so two identical values are added in that order. An admin query
                // has no placeholder and gets no parameters.
                if (!isAdmin)
                {
                    command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                    command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }

                command.CommandText = $"{cmd} ORDER BY TR.DATETIME DESC";
                OleDbDataReader reader = command.ExecuteReader();

                // Each row becomes one response. reader[...].ToString() on a DBNull column gives
                // an empty string, so null names from the left joins end up as "".
                while (reader.Read())
                {
                    var oRF = new ReceiveFailureSupeaResponse();
                    oRF.id = reader["HSTID"].ToString().Trim();
                    oRF.externalreference = reader["NUMREQEX"].ToString().Trim();
                    // DATETIME is read with GetDateTime, so this call throws if the column holds
                    // NULL.
                    oRF.date = reader.GetDateTime(reader.GetOrdinal("DATETIME"));
                    oRF.entitycode = reader["VPNAME"].ToString().Trim();
                    oRF.entityname = reader["ENTITYNAME"].ToString().Trim();
                    // TYPE_PTC is read as an integer and cast straight to Protocol.
                    oRF.protocolname = (Protocol)reader.GetInteger("TYPE_PTC");
                    oRF.servicecode = reader["VFNAME"].ToString().Trim();
                    oRF.servicename = reader["LIBELLE"].ToString().Trim();
                    oRF.clientcode = reader["VCNAME"].ToString().Trim();
                    oRF.clientname = reader["CLIENTNAME"].ToString().Trim();
                    // The error text is built from the row by HST_TRF_Filter, which can read
                    // PTCLIBRC and SECLIBRC because both are in the select list.
                    oRF.error = HST_TRF_Filter.GetFormattedError(reader);
                    oRF.campaign = reader["CAMPAIGNNAME"].ToString().Trim();
                    lrfp.Add(oRF);
                }

                // Reader and command are closed before the connection; the using block disposes
                // the connection even when an exception skips these lines.
                reader.Close();
                command.Dispose();
                connection.Close();
            }

            return lrfp;
        }
        #endregion

        #region SendFailureSupea

        /// <summary>
        /// Requête envoi l'echec SAGE P5R
        /// </summary>
        ///
        [Route("getsendfailures")]
        [HttpPost]
        [ResponseType(typeof(List<SendFailureSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<SendFailureSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getsendfailures(SendFailureSupeaQuery oQuery)
        {
            // Invalid model state returns 400 with the ModelState errors before any database work.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                // The worker throws ForbiddenException or UnauthorizedAccessException from the
                // user check; the catches below map them to 403 and 401.
                var result = getsendfailures2(oQuery);
                return Ok(result);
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
                // Any other failure, including SQL errors, becomes a 400 carrying only the
                // exception message.
                return BadRequest(ex.Message);
            }
        }

        /// <summary>
        /// Same flow as the receive-failure query, but for outgoing transfers (ACCES=0). It returns
        /// the original file name instead of a campaign and has no HST_RCP join.
        /// </summary>
        private List<SendFailureSupeaResponse> getsendfailures2(SendFailureSupeaQuery oQuery)
        {
            List<SendFailureSupeaResponse> lrfp = new List<SendFailureSupeaResponse>();
            
            var con = ActionContext.ActionArguments["ConnectionString"] as string;
            using (OleDbConnection connection = new OleDbConnection(con))
            {
                connection.MyOpen();

                // Contrôle utilisateur (existe, actif, pas readonly ni verrouillé)
                // Lève exception si erreur de parsing JSON ou de contrôle
                var oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // Si le compte utilisateur souhaité = admin (valeur $AA$)
                var isAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;

                DsnType temporaryDsnType = DsnType.SqlServer;
                Enum.TryParse<DsnType>(MyConfig.AppSettings("DsnType"), out temporaryDsnType);
                string asClause = temporaryDsnType == DsnType.Oracle ? "" : "AS ";

                // Non-admin rights join; its "?" appears in both branches and is bound twice with
                // holdercode below.
                string sjoin = isAdmin ? string.Empty : @"INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=T.VPNAME AND RTRIM(WE.VXNAME)=T.VFNAME
AND WE.VCNAME=T.VCNAME AND WE.PROTOCOLE=T.TYPE_PTC AND WE.CONTRACTMODE=0
AND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                // Same latest-row-per-NUMREQINT selection as for receive failures, with ACCES=0
                // and NOMFICORG added to every select list so it reaches the outer query.
                string cmd = $@"SELECT HSTID,DATETIME,VPNAME,ENTITYNAME,TYPE_PTC,VFNAME,LIBELLE,VCNAME,CLIENTNAME,PTCLIBRC,SECLIBRC,NUMREQEX,NOMFICORG FROM
((
	SELECT HSTID,TYPE,DATETIME,F.ALIASFIC,T.VPNAME,E.NOM AS ENTITYNAME,T.TYPE_PTC,T.VFNAME,S.LIBELLE,T.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,T.NUMREQEX,NOMFICORG FROM HST_TRF T 
		LEFT OUTER JOIN ENTITE E ON T.VPNAME=RTRIM(E.VPNAME)
		LEFT OUTER JOIN ENTITE C ON T.VCNAME=C.VPNAME
		LEFT OUTER JOIN SRVC S ON T.VFNAME=RTRIM(S.VXNAME)
        LEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=T.IDFICVFS {sjoin}
		where T.NUMREQREL IS NULL AND T.ACCES=0 AND T.MODETRF=0 AND HSTID IN
		(
			SELECT HSTID FROM HST_TRF T1,(SELECT NUMREQINT,MAX(DATETIME) AS DT FROM HST_TRF GROUP BY NUMREQINT HAVING COUNT(*)=1) T2
				WHERE T1.NUMREQINT=T2.NUMREQINT and T1.DATETIME=T2.dt
		)
)
UNION ALL
(
	SELECT HSTID,TYPE,DATETIME,F.ALIASFIC,T.VPNAME,E.NOM AS ENTITYNAME,T.TYPE_PTC,T.VFNAME,S.LIBELLE,T.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,T.NUMREQEX,NOMFICORG FROM HST_TRF T
		LEFT OUTER JOIN ENTITE E ON T.VPNAME=RTRIM(E.VPNAME)
		LEFT OUTER JOIN ENTITE C ON T.VCNAME=C.VPNAME
		LEFT OUTER JOIN SRVC S ON T.VFNAME=RTRIM(S.VXNAME)
        LEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=T.IDFICVFS {sjoin}
		WHERE T.NUMREQREL IS NULL AND T.ACCES=0 AND T.MODETRF=0 AND HSTID IN 
		(
			SELECT HSTID FROM HST_TRF T1,(SELECT NUMREQINT,MAX(DATETIME) AS DT FROM HST_TRF GROUP BY NUMREQINT HAVING COUNT(*)>1) T2
				WHERE T1.NUMREQINT=T2.NUMREQINT and T1.DATETIME=T2.DT
		)
)) {asClause}TR WHERE TR.TYPE=2";

                var hst_trf_filter = new HST_TRF_Filter() { m_language = oUserEntity.m_language };
                string outFilterClause = DbFilterClause.ToString(oQuery.filter, hst_trf_filter);
                if (outFilterClause.Length > 0)
                {
                    cmd += outFilterClause;
                }

                // Two positional values match the two copies of sjoin, in order.
                if (!isAdmin)
                {
                    command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                    command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }

                command.CommandText = $"{cmd} ORDER BY TR.DATETIME DESC";
                OleDbDataReader reader = command.ExecuteReader();

                while (reader.Read())
                {
                    var oRF = new SendFailureSupeaResponse();
                    oRF.id = reader["HSTID"].ToString().Trim();
                    oRF.externalreference = reader["NUMREQEX"].ToString().Trim();
                    oRF.date = reader.GetDateTime(reader.GetOrdinal("DATETIME"));
                    oRF.entitycode = reader["VPNAME"].ToString().Trim();
                    oRF.entityname = reader["ENTITYNAME"].ToString().Trim();
                    oRF.protocolname = (Protocol)reader.GetInteger("TYPE_PTC");
                    oRF.servicecode = reader["VFNAME"].ToString().Trim();
                    oRF.servicename = reader["LIBELLE"].ToString().Trim();
                    oRF.clientcode = reader["VCNAME"].ToString().Trim();
                    oRF.clientname = reader["CLIENTNAME"].ToString().Trim();
                    oRF.error = HST_TRF_Filter.GetFormattedError(reader);
                    // Only the last path segment of NOMFICORG is kept; for example
                    // "C:\out\data\file.txt" gives "file.txt".
                    oRF.filename = Path.GetFileName(reader["NOMFICORG"].ToString().Trim());

                    lrfp.Add(oRF);
                }

                reader.Close();
                command.Dispose();
                connection.Close();
            }

            return lrfp;
        }

        #endregion

        #region ReinitFileAccess

        /// <summary>
        /// Requête réinitialiser le compteur d'accéss à un fichier qui posait problème (envoi SAGE)
        /// </summary>
        ///
        [Route("reinitfileaccess")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult reinitfileaccess(ReinitFileAccessQuery oQuery)
        {
            // The worker throws "nodata" when no row was updated, and the generic catch returns it
            // as a 400 with that message.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                reinitfileaccess2(oQuery);
                return Ok();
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
        /// Sets NBRACCACK to 0 on every TRF_FIC row whose ID_FIC is in oQuery.ids, after the user
        /// check, in a single UPDATE.
        /// </summary>
        private void reinitfileaccess2(ReinitFileAccessQuery oQuery)
        {
            var con = ActionContext.ActionArguments["ConnectionString"] as string;
            using (OleDbConnection connection = new OleDbConnection(con))
            {
                connection.MyOpen();

                // Contrôle utilisateur (existe, actif, pas readonly ni verrouillé)
                // Lève exception si erreur de parsing JSON ou de contrôle
                var oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                string arg = "?";
                // Builds one placeholder per id: for three ids, "?" plus ",?,?" gives "?,?,?".
                if (oQuery.ids.Count > 1) arg += String.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));

                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;

                command.CommandText = $"UPDATE TRF_FIC SET NBRACCACK=0 WHERE ID_FIC IN({arg})";
                foreach (var id in oQuery.ids)
                {
                    // Ids are bound in list order, one Integer parameter for each "?" of the IN
                    // list.
                    command.Parameters.Add("?", OleDbType.Integer).Value = id;
                }

                // Zero affected rows means none of the ids exists, and it is reported as an
                // exception. If at least one id matches, the call succeeds even when some ids do
                // not.
                if (command.ExecuteNonQuery() == 0)
                {
                    throw new Exception("nodata");
                }

                command.Dispose();
                connection.Close();
            }
        }

        #endregion

        #region SetReport

        /// <summary>
        /// Requête mettre à jour le statut de remédiation
        /// </summary>
        ///
        [Route("setreport")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult setreport(SetReport.SetReportQuery oQuery)
        {
            // The report update, user check included, is done by SetReport.Set with the action
            // context; this action only maps its exceptions.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // A new SetReport is created per request, so no state is kept between calls.
                var set_report = new SetReport();
                set_report.Set(ActionContext, oQuery);
                return Ok();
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

        #region UpdateKeyvaultAsync

        /// <summary>
        /// Requête mettre à jour le keyvault de P5R asynchronement
        /// </summary>
        [Route("updatekeyvaultasync")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult updatekeyvaultasync(PdsHolderQuery oQuery)
        {
            // Returns the generated id at once; the update keeps running, and its outcome is read
            // through getkeyvaultupdateasyncresult with that id.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var result = updatekeyvaultasync2(oQuery);
                return Ok(result);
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
        /// Builds the tool arguments, launches the keyvault update and caches its task under a new
        /// id. Like the other handlers, it runs the user check first.
        /// </summary>
        private UpdateKeyvaultAsyncResponse updatekeyvaultasync2(PdsHolderQuery oQuery)
        {
            var oResult = new UpdateKeyvaultAsyncResponse();

            // Contrôle utilisateur (existe, actif, pas readonly ni verrouillé)
            // Lève exception si erreur de parsing JSON ou de contrôle
            var oUserEntity = new UserEntity();
            // This overload of Check takes no connection; no database connection is opened here.
            oUserEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            try
            {
                // The tenant name comes from the action arguments; when it is null or empty the
                // tool runs without a /SERVER switch.
                var hold_name = ActionContext.ActionArguments["Tenant"] as string;
                // For tenant "T1" the arguments become "/DBEXP: /SERVER:T1"; without a tenant they
                // stay "/DBEXP:".
                string arg = "/DBEXP:";
                if (!String.IsNullOrEmpty(hold_name))
                {
                    arg += " /SERVER:" + hold_name;
                }

                // A fresh GUID string is the id the caller must send back to poll the result.
                oResult.id = Guid.NewGuid().ToString();
                // The process is started and its task is kept without awaiting, so the request
                // returns while the tool is still running.
                var task = ProcessAsyncHelper.ExecuteShellCommand("p5wcert.exe", arg, -1);

                string key = $"UPDATEKEYVAULT:{oResult.id}";
                // The entry expires 60 minutes after the start. A poll after that time finds
                // nothing and fails with "id", even if the tool finished.
                MemoryCache.Default.Set(key, task, DateTimeOffset.Now.AddMinutes(60.0));
            }
            catch (Exception)
            {
                throw;
            }
            
            return oResult;
        }

        #endregion

        #region GetKeyvaultUpdateAsyncResult

        /// <summary>
        /// Requête récuperer le résultat de la mise à jour asynchrone du keyvault
        /// </summary>
        [Route("getkeyvaultupdateasyncresult")]
        [HttpPost]
        [ResponseType(typeof(GetKeyvaultUpdateAsyncResultResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(GetKeyvaultUpdateAsyncResultResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getkeyvaultupdateasyncresult(GetKeyvaultUpdateAsyncResultQuery oQuery)
        {
            // Errors from the worker, including "id" for an unknown or expired id and the tool's
            // output on a non-zero exit code, come back as 400 with that message.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var result = getkeyvaultupdateasyncresult2(oQuery);
                return Ok(result);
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
        /// Looks up the cached task of a keyvault update by id and reports whether it has finished.
        /// On a successful end it also returns the status taken from the tool's output and the
        /// output text.
        /// </summary>
        private GetKeyvaultUpdateAsyncResultResponse getkeyvaultupdateasyncresult2(GetKeyvaultUpdateAsyncResultQuery oQuery)
        {
            var oResult = new GetKeyvaultUpdateAsyncResultResponse();

            // Contrôle utilisateur (existe, actif, pas readonly ni verrouillé)
            // Lève exception si erreur de parsing JSON ou de contrôle
            var oUserEntity = new UserEntity();
            oUserEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            // The key must match the one built in updatekeyvaultasync2 exactly, including the
            // prefix.
            string key = $"UPDATEKEYVAULT:{oQuery.id}";
            try
            {
                // MemoryCache.Get returns null for an absent or expired key, which is turned into
                // an "id" error below.
                var task = (Task<ProcessAsyncHelper.ProcessResult>)MemoryCache.Default.Get(key);
                if (task == null)
                {
                    throw new Exception("id");
                }

                // Result is read only once the external process has ended, so a poll on a
                // running update returns done=false at once.
                if (task.IsCompleted && task.Result.Completed)
                {
                    string res = task.Result.Output;

                    string output = null;

                    // The output is split on '\n', so any '\r' stays at the end of each line.
                    var lines = res.Split('\n');
                    // With fewer than three lines the whole output is returned as is and status is
                    // left unset.
                    if (lines.Length < 3)
                    {
                        output = res;
                    }
                    else
                    {
                        // Scans from the last line upward (i=1 is the last line) and stops at the
                        // first line that has a '('.
                        for (int i = 1; i < lines.Length; ++i)
                        {
                            int pos = lines[lines.Length - i].IndexOf('(');
                            if (pos != -1)
                            {
                                int pos2 = lines[lines.Length - i].IndexOf(')');
                                if (pos2 == -1)
                                {
                                    // No ')' on the line: the status is everything after '('.
                                    oResult.status = lines[lines.Length - i].Substring(pos + 1);
                                }
                                else
                                {
                                    // The status is the text between the first '(' and the first
                                    // ')'; for "Result (OK)" it is "OK".
                                    oResult.status = lines[lines.Length - i].Substring(pos + 1, pos2 - pos - 1);
                                }

                                output = String.Join("\n", lines.Skip(3).Take(lines.Length - 3 - i));
                                break;
                            }
                        }
                    }

                    // Exit code 0 is the only success: the entry is removed, so a second poll with
                    // the same id fails with "id".
                    if (task.Result.ExitCode == 0)
                    {
                        oResult.done = true;
                        oResult.output = output;
                        MemoryCache.Default.Remove(key);
                        task.Dispose();
                    }
                    else
                    {
                        // On a non-zero exit code the output becomes the exception message, and
                        // the catch below removes the entry.
                        task.Dispose();
                        throw new Exception(output);
                    }
                }
            }
            catch (Exception)
            {
                // Every failure removes the entry before rethrowing, so an error is reported only
                // once and later polls with the same id get "id".
                MemoryCache.Default.Remove(key);
                throw;
            }

            return oResult;
        }

        #endregion

        #region UserListByEntity

        /// <summary>
        /// One user in a user list, identified by its own code and the code of its entity.
        /// </summary>
        public class CodeUserElement
        {
            /// <summary>user code</summary>
            public string code { get; set; }

            /// <summary>entity code</summary>
            public string entitycode { get; set; }

            /// <summary>user last name</summary>
            public string lastname { get; set; }

            /// <summary>user first name</summary>
            public string firstname { get; set; }
        }

        /// <summary>
        /// Response that carries entities and users in two separate lists.
        /// </summary>
        public class EntityListResponse
        {
            /// <summary>liste des entités</summary>
            public List<CodeElement> entities { get; set; }

            /// <summary>liste des utilisateurs</summary>
            public List<CodeUserElement> users { get; set; }
        }

        #endregion

        #region AccessContract

        /// <summary>
        /// Optional supervisor entity and user. RegularExpressionAttribute requires a match over
        /// the whole value, so the entity accepts exactly "$AA$" or 1 to 8 letters, digits or
        /// underscores. Null or empty values pass these checks.
        /// </summary>
        public class AccessContractSupQuery : PdsHolderQuery
        {
            /// <summary>Entité superviseur</summary>
            [RegularExpression("\\$AA\\$|^[a-zA-Z0-9_]{1,8}$")]
            public string sup_entitycode { get; set; }

            /// <summary>Utilisateur superviseur</summary>
            [RegularExpression("^[a-zA-Z0-9$]{1,8}$")]
            public string sup_usercode { get; set; }
        }

        /// <summary>
        /// Requête liste des contrats d'accès de supervision
        /// </summary>
        public class AccessContractSupResponse
        {
            /// <summary>identifiant du droit de supervision</summary>
            public int id { get; set; }

            /// <summary>droit accordé</summary>
            public bool selected { get; set; }

            /// <summary>label du flux</summary>
            public string label { get; set; }

            /// <summary>code de l'entité</summary>
            public string entitycode { get; set; }

            /// <summary>nom de l'entité</summary>
            public string entityname { get; set; }

            /// <summary>protocole du flux</summary>
            public Protocol protocolname { get; set; }

            /// <summary>code du service</summary>
            public string servicecode { get; set; }

            /// <summary>nom du service</summary>
            public string servicename { get; set; }

            /// <summary>code du client/site</summary>
            public string clientcode { get; set; }

            /// <summary>nom du client/site</summary>
            public string clientname { get; set; }

            /// <summary>contrat "sortant" ou "entrant"</summary>
            public HstMode contractmode { get; set; }
        }

        #endregion AccessContract

        #region SaveContractSups

        /// <summary>
        /// Requête mettre à jour les contrats d'accès de supervision
        /// </summary>
        public class SaveContractSupsQuery : PdsHolderQuery
        {
            /// <summary>
            /// Same pattern as in AccessContractSupQuery, but [Required] also rejects a missing or
            /// empty value.
            /// </summary>
            [RegularExpression("\\$AA\\$|^[a-zA-Z0-9_]{1,8}$")]
            [Required]
            public string sup_entitycode { get; set; }

            /// <summary>
            /// The user code allows '$' but not '_', unlike the entity code.
            /// </summary>
            [RegularExpression("^[a-zA-Z0-9$]{1,8}$")]
            [Required]
            public string sup_usercode { get; set; }

            /// <summary>liste des identifiants des contrats d'accès de supervision autorisés</summary>
            public List<long> selids { get; set; }
        }

        /// <summary>
        /// Single text field describing how the save went.
        /// </summary>
        public class SaveContractSupsSupeaResponse
        {
            /// <summary>issue</summary>
            public string issue { get; set; }
        }

        #endregion SaveContractSups

        #endregion HST

        #region TransmittedFile

        /// <summary>
        /// Fichier transmis
        /// </summary>
        public partial class TransmittedFileResponse
        {
            /// <summary>identifiant</summary>
            public string id { get; set; }

            /// <summary>EAI logical identifier</summary>
            public string guid { get; set; }

            /// <summary>P5 identifier</summary>
            public string corrid { get; set; }

            /// <summary>identifiant de la ligne DTE/APE</summary>
            public string idfic { get; set; }

            /// <summary>Référence du fichier d'origine avant remédiation</summary>
            public string previousreference { get; set; }

            /// <summary>Status du fichier : 2 = succes, 3 = fail</summary>
            public FileStatus status { get; set; }

            /// <summary>
            /// Entity code of the transmitted file; this class is partial, so more members may be
            /// declared elsewhere.
            /// </summary>
            public string entitycode { get; set; }
        }

        #endregion TransmittedFile
    }
}
