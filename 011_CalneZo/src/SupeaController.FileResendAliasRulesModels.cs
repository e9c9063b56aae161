/*
 * Exposes HTTP POST actions on the partial controller for resending and sending files, renaming
 * file aliases, listing S_TFI rows whose CNTR_TFI is 2, applying rules to files and managing
 * display models. Each public action first rejects an invalid ModelState with 400. It then hands
 * the work to a private helper or to a shared request object. It maps ForbiddenException to 403,
 * UnauthorizedAccessException to 401 and any other exception to 400 carrying the exception
 * message. The private helpers read the connection string, tenant and computer name from
 * ActionContext.ActionArguments, and they call UserEntity.Check before they read or change any
 * data.
 */
using static CalneZo.Requests.Common.Model;
using CalneZo.Requests.Common;
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml.Serialization;
using SERVERCOMLib;
using Newtonsoft.Json;
using XSWebApiLib;
using XSWebApiLib.XSAPI;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        #region file/resend

        /// <summary>
        /// Builds the job list handed to ReRecvFile3. A job without a campaign name passes through
        /// as sent. A job with a campaign name contributes only that name, and its own id and codes
        /// are dropped. It is replaced by one job per matching HST_TRF row. For example, jobs [A
        /// with campaign "X", B with none] become [B, then every row found for "X"]. Pass-through
        /// jobs therefore always come before looked-up ones.
        /// </summary>
        private List<CommsaController.JobCommResponse> ReRecvFile2(ReRecvCommsaStandardQuery oQuery)
        {
            // Look for campaignname
            ReRecvCommsaStandardQuery myquery = new ReRecvCommsaStandardQuery();
            myquery.jobs = new List<ReRecvJobCommsaStandardQuery>();
            var campaignnameList = new List<string>();

            UserEntity user = new UserEntity();
            // This overload gets no connection, so the check runs before any database work. A
            // ForbiddenException or UnauthorizedAccessException it throws leaves this method
            // unhandled.
            user.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            foreach (ReRecvJobCommsaStandardQuery i in oQuery.jobs)
            {
                if (!string.IsNullOrEmpty(i.campaign))
                {
                    campaignnameList.Add(i.campaign);
                }
                else
                {
                    myquery.jobs.Add(i);
                }
            }

            // The database is opened only when at least one job named a campaign. A request made
            // only of pass-through jobs runs no query.
            if (campaignnameList.Count > 0)
            {
                using (OleDbConnection cnn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                {
                    cnn.MyOpen();

                    OleDbCommand cmd = new OleDbCommand();
                    cmd.Connection = cnn;

                    // OleDb binds parameters by position, so the SQL needs one "?" per campaign
                    // name. For example, 3 names give "?" plus ",?,?", which is "?,?,?".
                    var sqlCampaign = "?";
                    if (campaignnameList.Count > 1)
                    {
                        sqlCampaign += string.Concat(Enumerable.Repeat(",?", campaignnameList.Count - 1));
                    }

                    // Each half of the union keeps HST_TRF rows with NUMREQREL null, ACCES=1 and
                    // MODETRF=0 whose DATETIME equals the latest DATETIME of their NUMREQINT
                    // group. The first half takes groups with exactly one row and the second takes
                    // groups with more than one. The rows are then left-joined to HST_RCP on
                    // NUMREQEX = CAMPAIGNRQST and kept where TYPE=2 and the campaign name is in
                    // the list.
                    cmd.CommandText = string.Format(@"SELECT HSTID,VPNAME,TYPE_PTC,VFNAME,VCNAME,R.CAMPAIGNNAME FROM
((
	SELECT HSTID,TYPE,VPNAME,TYPE_PTC,VFNAME,VCNAME,NUMREQEX from HST_TRF
		WHERE NUMREQREL IS NULL AND ACCES=1 AND MODETRF=0 AND HSTID IN
		(
			SELECT HSTID FROM HST_TRF T1,(SELECT NUMREQINT,max(datetime) AS dt from HST_TRF group by NUMREQINT having count(*) = 1) T2
				WHERE T1.NUMREQINT = T2.NUMREQINT and T1.DATETIME= T2.dt
		)
)
UNION ALL
(
	SELECT HSTID,TYPE,VPNAME,TYPE_PTC,VFNAME,VCNAME,NUMREQEX from HST_TRF
		WHERE NUMREQREL IS NULL AND ACCES=1 AND MODETRF=0 AND HSTID IN 
		(
			SELECT HSTID FROM HST_TRF T1,(select NUMREQINT,max(datetime) AS dt from HST_TRF group by NUMREQINT having count(*) > 1) T2
				WHERE T1.NUMREQINT = T2.NUMREQINT and T1.DATETIME= T2.dt
		)
)) TR
LEFT OUTER JOIN HST_RCP R on TR.NUMREQEX=R.CAMPAIGNRQST
WHERE TR.TYPE=2 AND CAMPAIGNNAME IN ({0})", sqlCampaign);

                    foreach (string campaignname in campaignnameList)
                    {
                        // Parameters are added in list order, so the n-th value fills the n-th
                        // placeholder. Because the names go into an IN list, a campaign name given
                        // twice does not make its rows appear twice.
                        cmd.Parameters.Add("?", OleDbType.VarWChar, 35).Value = campaignname;
                    }

                    OleDbDataReader dr = cmd.ExecuteReader();
                    while (dr.Read())
                    {
                        ReRecvJobCommsaStandardQuery job = new ReRecvJobCommsaStandardQuery();
                        // Entity, service and client codes for these jobs come from the row, not
                        // from the request. Text columns are trimmed, and TYPE_PTC is cast
                        // straight to Protocol.
                        job.id = dr.GetInteger("HSTID");
                        job.entitycode = dr["VPNAME"].ToString().Trim();
                        job.protocol = (Protocol)dr.GetInteger("TYPE_PTC");
                        job.servicecode = dr["VFNAME"].ToString().Trim();
                        job.clientcode = dr["VCNAME"].ToString().Trim();
                        myquery.jobs.Add(job);
                    }

                    dr.Close();
                    cmd.Dispose();
                    cnn.Close();
                }
            }

            // The result is whatever ReRecvFile3 returns for the merged job list.
            return ReRecvFile3(myquery);
        }

        /// <summary>
        /// Resend File
        /// </summary>
        [Route("resendfile")]
        [HttpPost, ResponseType(typeof(CommsaController.JobCommResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommsaController.JobCommResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult ReSendFile(ReSendCommsaStandardQuery oQuery)
        {
            // The catch clauses run from most specific to most general. ForbiddenException and
            // UnauthorizedAccessException must stay ahead of Exception, or they would come back as
            // 400 instead of 403 and 401.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // If any job fails to resend, the exception replaces the whole list. The ids of
                // jobs already resent in the same request are then not returned to the caller.
                List<CommsaController.JobCommResponse> jobCommResponseList = ReSendFile2(oQuery);
                return Ok(jobCommResponseList);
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

        private List<CommsaController.JobCommResponse> ReSendFile2(ReSendCommsaStandardQuery oQuery)
        {
            List<CommsaController.JobCommResponse> jobCommResponseList = new List<CommsaController.JobCommResponse>();

            UserEntity user = new UserEntity();
            user.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            // One File object serves every job. Each property set in the loop is reassigned on
            // every pass, so those values always belong to the current job.
            SERVERCOMLib.File file = new SERVERCOMLib.File();
            foreach (ReSendJobCommsaStandardQuery job in oQuery.jobs)
            {
                file.HstId = job.id;
                file.Options = 2048;
                // ActionArguments is a dictionary. A missing key throws KeyNotFoundException,
                // which the action turns into 400, and the "as string" casts yield null for a
                // value that is not a string.
                file.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
                file.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
                file.ServerName = ActionContext.ActionArguments["Tenant"] as string;
                file.EntityName = job.entitycode;
                file.ServiceName = job.servicecode;
                file.ClientName = job.clientcode;
                // The protocol enum goes to the File object as its underlying integer.
                file.Protocol = (int)job.protocol;

                try
                {
                    // FullRequestID is read right after ReSend, so each response holds the id
                    // produced for that job.
                    file.ReSend();
                    CommsaController.JobCommResponse res = new CommsaController.JobCommResponse();
                    res.id = file.FullRequestID;
                    jobCommResponseList.Add(res);
                }
                catch(Exception)
                {
                    // The exception is rethrown unchanged, so the first failing job ends the loop
                    // and reaches ReSendFile's exception mapping.
                    throw;
                }
            }

            // Responses follow the order of oQuery.jobs, one per job.
            return jobCommResponseList;
        }

        /// <summary>
        /// Send a file with Commsa (for supea web app)
        /// </summary>
        [Route("sendfile")]
        [HttpPost, ResponseType(typeof(CommsaController.JobCommResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommsaController.JobCommResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Sendfile(CommsaController.SendCommsaStandardQuery oQuery)
        {
            // All sending work, including any user checks, happens inside FileTransfer.Send. This
            // action only validates the model and maps exceptions to status codes.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                Requests.Common.FileTransfer fileTransfer = new Requests.Common.FileTransfer();
                CommsaController.JobCommResponse response = fileTransfer.Send(ActionContext, oQuery);
                return Ok(response);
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

        #region updatefilealias

        /// <summary>
        /// Update file alias of file
        /// </summary>
        [Route("updatefilealias")]
        [HttpPost, ResponseType(typeof(NoPayloadResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult updatefilealias(UpdateFileAliasQuery oQuery)
        {
            // On success this returns 200 with no body.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                updatefilealias2(oQuery);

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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Renames file aliases by running one parameterized UPDATE per entry in oQuery.files. No
        /// transaction is opened here, so each update stands alone. If a later update throws, the
        /// earlier ones stay applied.
        /// </summary>
        private void updatefilealias2(UpdateFileAliasQuery oQuery)
        {
            using (OleDbConnection cnn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                // The connection is opened before the check because this Check overload uses that
                // same open connection.
                cnn.MyOpen();

                UserEntity user = new UserEntity();
                user.Check(ActionContext, cnn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand cmd = new OleDbCommand();

                cmd.Connection = cnn;
                cmd.CommandText = @"UPDATE TRF_FIC SET ALIASFIC=? WHERE ID_FIC=?";

                // An id that matches no TRF_FIC row updates nothing. The row count from
                // ExecuteNonQuery is not inspected, so no error is raised.
                foreach (FileAlias file in oQuery.files)
                {
                    // Alias then id must be added in this order to match the two positional "?" in
                    // the SQL.
                    cmd.Parameters.Add("?", OleDbType.VarChar, 128).Value = file.alias;
                    cmd.Parameters.Add("?", OleDbType.Integer).Value = file.id;
                    cmd.ExecuteNonQuery();
                    // Clearing is needed because the command is reused. Without it, the second
                    // file would bind four parameters and the first two values would fill the
                    // placeholders again.
                    cmd.Parameters.Clear();
                }

                cmd.Dispose();
                cnn.Close();
            }
        }

        #endregion

        #region getbeingsignedfile

        /// <summary>
        /// Get being signed supea files
        /// </summary>
        [Route("getbeingsignedfile")]
        [HttpPost, ResponseType(typeof(List<BeingSignedFileResponse>))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<BeingSignedFileResponse>))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetBeingSignedFile(BeingSignedFileSupeaQuery oQuery)
        {
            // The list comes back as-is; an empty result gives 200 with an empty array.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<BeingSignedFileResponse> beingSignedFileResponseList = GetBeingSignedFile2(oQuery);
                return Ok(beingSignedFileResponseList);
            }

            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Lists S_TFI rows whose CNTR_TFI is 2, narrowed by the caller's filter conditions. Unless
        /// entitycode equals "$AA$", the rows are also limited by a condition tied to the holder.
        /// Rows are mapped to BeingSignedFileResponse with joined entity, client, service and
        /// currency names, newest REF_TFI first.
        /// </summary>
        private List<BeingSignedFileResponse> GetBeingSignedFile2(BeingSignedFileSupeaQuery oQuery)
        {
            List<BeingSignedFileResponse> beingSignedFileResponseList = new List<BeingSignedFileResponse>();

            using (OleDbConnection cnn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                cnn.MyOpen();

                UserEntity user = new UserEntity();
                user.Check(ActionContext, cnn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand cmd = new OleDbCommand();

                cmd.Connection = cnn;

                // The comparison ignores case, so "$aa$" also takes the branch without the holder
                // condition. Calling Equals needs a non-null entitycode.
                var filterByAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);
                string comCdt;

                // The filter object carries the user's language into DbFilterClause.ToString,
                // which turns oQuery.filter into SQL text.
                S_TFI_Filter filter2 = new S_TFI_Filter();
                filter2.m_language = user.m_language;
                var filter = DbFilterClause.ToString(oQuery.filter, filter2);

                var whereOptions = string.Empty;
                // The filter text is appended straight after "WHERE CNTR_TFI=2". It must therefore
                // start with its own connector, such as " AND ...", for the statement to parse. An
                // empty filter adds nothing.
                if (filter.Length > 0)
                {
                    whereOptions += filter;
                }

                if (!filterByAdmin)
                {
                    comCdt = "SELECT REF_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,ISA_TFI,SIGNINT_TFI,PRED_TFI,PRET_TFI,PRD_TFI,PRT_TFI,NBPTR_TFI,RAN_TFI,FILN_TFI,\r\nTOT_TFI,D.DEVISE,AMOUNTDEV_TFI,REFEXT_TFI,S1A_TFI,S1D_TFI,S1T_TFI,ALI_TFI,S2D_TFI,S2T_TFI \r\nFROM WMRIGHTENTITY,S_TFI\r\nLEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\nLEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME\r\nLEFT OUTER JOIN DEVISE_REF_WEB D ON D.VPNAME=VC_TFI\r\nWHERE CNTR_TFI=2";
                    // This branch adds WMRIGHTENTITY to the FROM list. It appends the condition
                    // from AddCloison, which gets the command by reference along with the holder
                    // code, after the filter text and joined by AND.
                    whereOptions += " AND " + filter2.AddCloison(ref cmd, oQuery.holdercode);
                }
                else
                {
                    // Same columns and joins as the other branch, but without WMRIGHTENTITY and
                    // with no holder condition.
                    comCdt = "SELECT REF_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,ISA_TFI,SIGNINT_TFI,PRED_TFI,PRET_TFI,PRD_TFI,PRT_TFI,NBPTR_TFI,RAN_TFI,FILN_TFI,\r\nTOT_TFI,D.DEVISE,AMOUNTDEV_TFI,REFEXT_TFI,S1A_TFI,S1D_TFI,S1T_TFI,ALI_TFI,S2D_TFI,S2T_TFI FROM S_TFI\r\nLEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\nLEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME\r\nLEFT OUTER JOIN DEVISE_REF_WEB D ON D.VPNAME=VC_TFI\r\nWHERE CNTR_TFI=2";
                }
                // For example, the base query, then " AND <filter>", then " AND <holder
                // condition>", then " ORDER BY REF_TFI DESC".
                cmd.CommandText = string.Format("{0}{1} ORDER BY REF_TFI DESC", comCdt, whereOptions);

                OleDbDataReader dr = cmd.ExecuteReader();
                // This nullable value wraps DateTime's default and serves as the receiver for
                // FromJulian below.
                DateTime? defaultDateTime = new DateTime?(default(DateTime));

                while (dr.Read())
                {
                    BeingSignedFileResponse beingSignedFile = new BeingSignedFileResponse();
                    beingSignedFile.id = dr["REF_TFI"].ToString().Trim();
                    beingSignedFile.previousreference = dr["REFANT_TFI"].ToString().Trim();
                    beingSignedFile.entitycode = dr["VPS_TFI"].ToString().Trim();
                    beingSignedFile.entityname = dr["ENTITYNAME"].ToString().Trim();                    
                    beingSignedFile.servicecode = dr["VFS_TFI"].ToString().Trim();
                    beingSignedFile.servicename = dr["LIBELLE"].ToString().Trim();
                    beingSignedFile.clientcode = dr["VC_TFI"].ToString().Trim();
                    beingSignedFile.clientname = dr["CLIENTNAME"].ToString().Trim();
                    beingSignedFile.protocolname = (SignatureProtocol)dr.GetInteger("PROL_TFI");
                    // Any positive SIGNINT_TFI counts as an internal signature. Zero or a negative
                    // value does not.
                    beingSignedFile.isinternalsignature = dr.GetInteger("SIGNINT_TFI") > 0;
                    beingSignedFile.secprottype = (SignatureSecurityProtocol)dr.GetInteger("ISA_TFI");
                    beingSignedFile.externalreference = dr["REFEXT_TFI"].ToString().Trim();

                    var val_filename = dr["FILN_TFI"].ToString().Trim();
                    // Only the last path segment is returned. For example, "in\\batch\\pay.xml"
                    // becomes "pay.xml".
                    beingSignedFile.filename = System.IO.Path.GetFileName(val_filename);

                    // A PRED_TFI that reads "0" leaves adddate unset. Otherwise, the day in
                    // PRED_TFI and the time in PRET_TFI are combined by FromJulian.
                    if (dr["PRED_TFI"].ToString().Trim() != "0")
                    {
                        var xdateJulian = dr.GetInteger("PRED_TFI");
                        var xdateTime = dr.GetInteger("PRET_TFI");
                        beingSignedFile.adddate = defaultDateTime.FromJulian(xdateJulian, xdateTime);
                    }

                    // The value is read as dynamic so that ToString(IFormatProvider) binds at run
                    // time to the column's actual type. Invariant culture always gives a "."
                    // decimal separator, so 1234.5 becomes "1234.5" whatever the server culture. A
                    // DBNull value yields an empty string.
                    dynamic val_totalAmount = dr["TOT_TFI"];
                    beingSignedFile.vtotamount = val_totalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture);
                    // Unlike the total, AMOUNTDEV_TFI is passed on as trimmed text with no culture
                    // formatting.
                    beingSignedFile.amountdev = dr["AMOUNTDEV_TFI"].ToString().Trim();
                    beingSignedFile.currency = dr["DEVISE"].ToString().Trim();

                    beingSignedFileResponseList.Add(beingSignedFile);
                }

                dr.Close();
                cmd.Dispose();
                cnn.Close();
            }

            return beingSignedFileResponseList;
        }

        #endregion

        #region UpdateRules

        /// <summary>
        /// Update rules
        /// </summary>
        [Route("updaterules")]
        [HttpPost, ResponseType(typeof(RuleResultsSupeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(RuleResultsSupeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult UpdateRules(UpdateRulesQuery oQuery)
        {
            // The helper already returns JSON text. Putting it in a StringContent marked
            // application/json sends it as-is, rather than letting Web API serialize it again as a
            // quoted string.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var response = UpdateRules2(oQuery);
                var res = this.Request.CreateResponse(HttpStatusCode.OK);
                res.Content = new StringContent(response, Encoding.UTF8, "application/json");
                return this.ResponseMessage(res);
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
        /// Checks the user, switches the rules workgroup configured for the tenant, then applies
        /// the rules to the given ids through XSAPIDocManager acting as the entity and holder. When
        /// ApplyRules returns 0 the result is "{}". Otherwise the result is the manager's
        /// FileDetail text with the workspace path removed and backslashes doubled.
        /// </summary>
        private string UpdateRules2(UpdateRulesQuery oQuery)
        {
            string jsonResult = "{}";

            UserEntity user = new UserEntity();
            user.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            var tenant = ActionContext.ActionArguments["Tenant"] as string;
            // The workgroup comes from the tenant's "UmapiWorkGroup" setting. The GUID returned by
            // ChangeWorkgroupAndGetGUID is not kept.
            var umapiWorkGroup = MyConfig.AppSettings(tenant, "UmapiWorkGroup");
            var XSAPIConnect = new XSWebApiLib.XSAPIConnect();
            XSAPIConnect.ChangeWorkgroupAndGetGUID(umapiWorkGroup, tenant);

            var instance = new XSAPIDocManager();
            instance.Entity = oQuery.entitycode;
            instance.UserName = oQuery.holdercode;

            try
            {
                var ids = string.Empty;
                foreach(var id in oQuery.ids)
                {
                    // The ids are joined with commas. For example, [4, 7, 9] gives "4,7,9", and an
                    // empty list gives "".
                    ids = (ids == "") ? id.ToString() : ids + "," + id.ToString();
                }
                var ret = instance.ApplyRules(ids);
                if (ret != 0)
                {
                    // The workspace setting is looked up with JsonRestDevice.Tenant, not with the
                    // tenant read from ActionArguments above.
                    var workSpace = MyConfig.AppSettings(JsonRestDevice.Tenant, "PDSWorkSpace");
                    // Every occurrence of the workspace path is removed, then each backslash is
                    // doubled. For example, with workspace "D:\ws", "D:\ws\out\f.txt" becomes
                    // "\out\f.txt" and then "\\out\\f.txt" in the returned text.
                    jsonResult = instance.FileDetail.Replace(workSpace, "");
                    jsonResult = jsonResult.Replace("\\", "\\\\"); // Escape backslashes for JSON.
                }
            }
            catch (Exception )
            {
                // The rethrow lets the exception reach UpdateRules, which maps it to 403, 401 or
                // 400.
                throw;
            }


            return jsonResult;
        }

        #endregion

        #region model

        /// <summary>
        /// Get model list
        /// </summary>
        [Route("getmodellist")]
        [HttpPost, ResponseType(typeof(PageSettingsResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(PageSettingsResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetDisplaySettings(GetQuery oQuery)
        {
            // The Model object is tagged with the Supervision web service name before Get, so the
            // page settings it returns belong to this service.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                Requests.Common.Model model = new Requests.Common.Model
                {
                    webServiceName = WebServiceName.Supervision
                };
                PageSettingsResponse pageSettingsResponse = model.Get(ActionContext, oQuery);

                return Ok(pageSettingsResponse);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Save model
        /// </summary>
        [Route("savemodel")]
        [HttpPost, ResponseType(typeof(NoPayloadResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult SaveModel(SaveQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // The same Supervision tag is set before Save. On success the action answers 200
                // with no body.
                Requests.Common.Model model = new Requests.Common.Model
                {
                    webServiceName = WebServiceName.Supervision
                };
                model.Save(ActionContext, oQuery);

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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Select model
        /// </summary>
        [Route("selectmodel")]
        [HttpPost, ResponseType(typeof(NoPayloadResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult SelectModel(SelectQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // The same Supervision tag is set before Select. On success the action answers 200
                // with no body.
                Requests.Common.Model model = new Requests.Common.Model
                {
                    webServiceName = WebServiceName.Supervision
                };
                model.Select(ActionContext, oQuery);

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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        #endregion

    }

}
