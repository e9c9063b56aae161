/*
 * Exposes HTTP POST actions on the controller that list services, contracts and entities, fetch a
 * trace file, and start file preparation, receive, re-receive and exit re-runs. Each public action
 * first validates the model. It then hands the work to a private helper or to FileTransfer. It
 * maps ForbiddenException to 403, UnauthorizedAccessException to 401 and any other exception to
 * 400 with the exception message. The database helpers open an OLE DB connection from the
 * ConnectionString action argument, call UserEntity.Check before querying, and build their results
 * row by row from readers. Actions that drive the server component set its Dsn, ComputerName and
 * ServerName from action arguments before starting work.
 */
using Newtonsoft.Json.Serialization;
using CalneZo.Requests.Common;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Data.OleDb;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Security.Claims;
using System.Web.Http;
using System.Web.Http.Description;
using System.Linq;
using System.Collections.Generic;

namespace CalneZo
{
	public partial class SupeaController : System.Web.Http.ApiController
	{
        #region SERVICE LIST

        /// <summary>
        /// Get service list (for current user)
        /// </summary>
        /// <param name="oQuery">Query</param>
        /// <returns>Service list</returns>
        [Route("getservicelist")]
        [ResponseType(typeof(List<CodeElement>))]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(List<CodeElement>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult getServiceList(PdsHolderQuery oQuery)
        {
            try
            {
                // Model binding errors are returned as 400 before any database work starts.
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // The helper returns every type-0 service that has a matching INFSFIC row, after
                // the holder check; the list is not narrowed further by the caller's rights.
                List<CodeElement> oResponse = getServiceList2(oQuery);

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
            catch (Exception E)
            {
                // Any other failure, including database errors or a missing action argument,
                // becomes 400 with the exception message, not 500.
                return BadRequest(E.Message);
            }
        }

        /// <summary>
        /// Add service to list 
        /// </summary>
        /// <param name="oResponse"></param>
        /// <param name="reader"></param>
        private void BuildServiceList(List<CodeElement> oResponse, OleDbDataReader reader)
        {
            // Codes are trimmed, so values that differ only by leading or trailing whitespace
            // collapse into one entry.
            string servicecode = reader["VXNAME"].ToString().Trim();

            // The linear search keeps the first row seen for each code, so with the query's ORDER
            // BY LIBELLE the list stays in label order; the cost grows with the square of the row
            // count.
            CodeElement? element = oResponse.FirstOrDefault(x => x.code == servicecode);
            if (element == null)
            {
                element = new CodeElement();
                element.code = servicecode;
                element.label = reader["LIBELLE"].ToString().Trim();
                // Rows with an empty label are dropped. Because the element is not added, a later
                // row with the same code is checked again and is still added if its label is
                // non-empty.
                if (!string.IsNullOrEmpty(element.label))
                    oResponse.Add(element);
            }
        }

        /// <summary>
        /// Get the service list
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns>list of service code and label</returns>
        private List<CodeElement> getServiceList2(PdsHolderQuery oQuery)
        {
            List<CodeElement> oResponse = new List<CodeElement>();

            // The connection string is read from the ActionArguments entry ConnectionString; the
            // cast throws if that entry holds a non-string value.
            using (OleDbConnection oConnection = new OleDbConnection((String)ActionContext.ActionArguments["ConnectionString"]))
            {
                oConnection.MyOpen();

                var userEntity = new UserEntity();
                // The holder and function check runs on the open connection before any SELECT, so
                // anything it throws surfaces before data is read.
                userEntity.Check(this.ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;
                // The WHERE condition S.VXNAME=I.VXNAME turns the LEFT OUTER JOIN into a
                // match-only filter: unmatched rows carry a null I.VXNAME and fail the equality,
                // so only services with an INFSFIC row are returned.
                oCommand.CommandText = @"SELECT S.VXNAME,S.LIBELLE FROM SRVC S
LEFT OUTER JOIN INFSFIC I ON I.VXNAME=S.VXNAME
WHERE S.TYPE_SERVICE=0 AND S.VXNAME=I.VXNAME ORDER BY S.LIBELLE";

                OleDbDataReader reader = oCommand.ExecuteReader();
                while (reader.Read() == true)
                {
                    BuildServiceList(oResponse, reader); 
                }

                // These explicit Close and Dispose calls are skipped when an exception is thrown;
                // in that case only the using block closes the connection.
                reader.Close();
                oCommand.Dispose();

                oConnection.Close();
            }
            return oResponse;
        }
        #endregion
        #region CONTRACT LIST
        /// <summary>
        /// Get contract list (for current user)
        /// </summary>
        /// <param name="oQuery">Query</param>
        /// <returns>Service list</returns>
        [Route("getsrvcontractlist")]
        [ResponseType(typeof(SrvContractListResponse))]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(SrvContractListResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult getSrvContractlist(PdsHolderQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // Three independent lists are returned: contracts grouped by entity with their
                // service codes, services with labels, and entities with names.
                SrvContractListResponse oResponse = getSrvContractlist2(oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }

        /// <summary>
        /// Add contract to list 
        /// </summary>
        /// <param name="oResponse"></param>
        /// <param name="reader"></param>
        private void BuildContractList(SrvContractListResponse oResponse, OleDbDataReader reader)
        {
            // Rows are grouped by trimmed VPNAME. The first row for an entity creates its
            // ContractElement and later rows append to it. Example: rows (E1,S1), (E1,S2), (E2,S1)
            // give E1 with svc [S1,S2] and E2 with [S1].
            string entitycode = reader["VPNAME"].ToString().Trim();
            ContractElement? element = oResponse.contracts.FirstOrDefault(x => x.code == entitycode);
            if (element == null)
            {
                element = new ContractElement();
                element.code = entitycode;
                oResponse.contracts.Add(element);
            }

            string servicecode = reader["VXNAME"].ToString().Trim();
            int i = -1;
            // svc is created on the first service for an element. FindIndex runs only when the
            // list already exists, so for a new list i stays -1 and the first code is always
            // added.
            if (element.svc == null)
                element.svc = new List<string>();
            else
                i = element.svc.FindIndex(x => x == servicecode);
            // A service code already present for the entity is not added twice, which matters when
            // trimming makes two distinct rows equal.
            if (i == -1)
                element.svc.Add(servicecode);
        }
        /// <summary>
        /// Add service to list 
        /// </summary>
        /// <param name="oResponse"></param>
        /// <param name="reader"></param>
        private void BuildServiceList(SrvContractListResponse oResponse, OleDbDataReader reader)
        {
            // Same de-duplication and empty-label rule as the List overload, but it writes into
            // the response's services list.
            string servicecode = reader["VXNAME"].ToString().Trim();

            CodeElement? element = oResponse.services.FirstOrDefault(x => x.code == servicecode);
            if (element == null)
            {
                element = new CodeElement();
                element.code = servicecode;
                element.label = reader["LIBELLE"].ToString().Trim();
                if (!string.IsNullOrEmpty(element.label))
                    oResponse.services.Add(element);
            }
        }
        /// <summary>
        /// Get the contract list
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns>list of entity code and label</returns>
        private SrvContractListResponse getSrvContractlist2(PdsHolderQuery oQuery)
        {
            // All three lists are created before any query, so the Build helpers can add to them
            // directly and an empty result still carries empty lists.
            SrvContractListResponse oResponse = new SrvContractListResponse();
            oResponse.contracts = new List<ContractElement>();
            oResponse.entities = new List<CodeElement>();
            oResponse.services = new List<CodeElement>();

            using (OleDbConnection oConnection = new OleDbConnection((String)ActionContext.ActionArguments["ConnectionString"]))
            {
                oConnection.MyOpen();

                var userEntity = new UserEntity();
                userEntity.Check(this.ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // The entity code $AA$, compared without regard to case, switches off the rights
                // joins in the contract and entity queries; it still passes through
                // UserEntity.Check first.
                bool isAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                string right = string.Empty;
                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                // For other callers, contracts are limited to those matching a WMRIGHTENTITY row
                // with the same entity, service, protocol and contract mode, whose right id
                // belongs to a user sharing the caller's ID_UTIL in IUT.
                if (!isAdmin)
                {
                    right = @"INNER JOIN WMRIGHTENTITY W ON 
W.VPNAME=C.VPNAME AND W.VXNAME=C.VXNAME AND W.PROTOCOLE=C.PROTOCOLE AND W.CONTRACTMODE=C.CONTRACTMODE
AND W.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";

                    // OLE DB parameters are positional: this value binds to the only ? in the
                    // rights fragment. The $AA$ path adds no parameter and its SQL has no
                    // placeholder.
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;

                }

                // The rights fragment is inserted between the join and the WHERE clause. Only
                // contract mode 1 rows whose INFSFIC entry has ACCES_LECT_OK=1 are kept.
                oCommand.CommandText = string.Format(@"SELECT DISTINCT C.VPNAME,C.VXNAME FROM WMCONTRACT C 
LEFT OUTER JOIN INFSFIC I ON I.VXNAME=C.VXNAME {0}
WHERE C.CONTRACTMODE=1 AND I.ACCES_LECT_OK=1", right);

                OleDbDataReader reader = oCommand.ExecuteReader();

                while (reader.Read() == true)
                {
                    this.BuildContractList(oResponse, reader);
                }

                reader.Close();

                // The command object is reused, so the holder parameter from the contract query is
                // cleared; the service query has no placeholders.
                oCommand.Parameters.Clear();
                // Unlike getServiceList2, this query also requires ACCES_LECT_OK=1, matching the
                // readability filter applied to contracts.
                oCommand.CommandText = @"SELECT S.VXNAME,S.LIBELLE FROM SRVC S
LEFT OUTER JOIN INFSFIC I ON I.VXNAME=S.VXNAME
WHERE S.TYPE_SERVICE=0 AND S.VXNAME=I.VXNAME AND I.ACCES_LECT_OK=1 ORDER BY S.LIBELLE";

                reader = oCommand.ExecuteReader();
                while (reader.Read() == true)
                {
                    BuildServiceList(oResponse, reader);
                }
                reader.Close();

                // liste des organismes
                oCommand.CommandText = @"SELECT DISTINCT E.VPNAME,NOM FROM ENTITE E";
                // The rights join has to come before the WHERE appended below, so the text is
                // built in three pieces. The holder parameter is added again because it was
                // cleared earlier.
                if (!isAdmin)
                {
                    oCommand.CommandText += @" INNER JOIN WMRIGHTENTITY W ON W.VPNAME=E.VPNAME AND W.CONTRACTMODE=1
AND W.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                // The $AA$ entity row itself is excluded for every caller, admins included.
                oCommand.CommandText += @" WHERE E.VPNAME<>'$AA$' ORDER BY E.VPNAME";

                reader = oCommand.ExecuteReader();
                while (reader.Read() == true)
                {
                    // Entities are added as read, without the in-code de-duplication used for
                    // contracts and services; SELECT DISTINCT removes the duplicate rows the
                    // rights join would produce.
                    CodeElement element = new CodeElement();
                    element.label = reader["NOM"].ToString().Trim();
                    element.code = reader["VPNAME"].ToString().Trim();

                    oResponse.entities.Add(element); 
                }

                reader.Close();

                oCommand.Dispose();

                oConnection.Close();
            }
            return oResponse;
        }
        #endregion

        #region GET TRACE FILE

        /// <summary>
        /// Get trace file
        /// </summary>
        /// <param name="oQuery">Query</param>
        /// <returns>File data object</returns>
        [Route("gettracedata")]
        [ResponseType(typeof(CommsaController.FileDataCommsaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(CommsaController.FileDataCommsaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult GetTraceData(TraceCommsaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // The helper throws "nodata" when no trace file name is found, and the client
                // receives it as 400 with that text.
                CommsaController.FileDataCommsaResponse oResponse = GetTraceData2(oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }

        /// <summary>
        /// Get the trace filename
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns>filename</returns>
        private string? getTraceFileName(TraceCommsaStandardQuery oQuery)
        {
            // Stays null when no row matches, whether because of an unknown id or missing rights,
            // or when NOMFICTRACE is NULL.
            string? filename = null;

            using (OleDbConnection oConnection = new OleDbConnection((String)ActionContext.ActionArguments["ConnectionString"]))
            {
                oConnection.MyOpen();

                var userEntity = new UserEntity();
                userEntity.Check(this.ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                bool isAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                // histoname selects the history table. "notification" reads HST_NTF by IDHSTNTF;
                // "transfert" or any other value, including null, reads HST_TRF by HSTID.
                switch (oQuery.histoname)
                {
                    case "notification":
                        if (isAdmin)
                        {
                            oCommand.CommandText = "SELECT NOMFICTRACE FROM HST_NTF WHERE IDHSTNTF=?";
                        }
                        else
                        {
                            // Non-admin notification lookups require the row's VPNAME to be one of
                            // the entities linked to users sharing the caller's ID_UTIL, and never
                            // return rows of the $AA$ entity.
                            oCommand.CommandText = @"SELECT NOMFICTRACE FROM HST_NTF N WHERE N.VPNAME IN
(SELECT VPNAME FROM UTILS, IUT WHERE UTILS.VUNAME= IUT.VUNAME AND IUT.ID_UTIL= (SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))
AND N.VPNAME<>'$AA$' AND IDHSTNTF=?";
                            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                        }
                        break;

                    case "transfert":
                    default:
                        string right = string.Empty;
                        if (!isAdmin)
                        {
                            // RTRIM on the rights columns lets padded WMRIGHTENTITY codes match
                            // the HST_TRF values. The join also matches client, protocol and
                            // transfer mode.
                            right = @" INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=TR.VPNAME AND RTRIM(WE.VXNAME)=TR.VFNAME
AND WE.VCNAME=TR.VCNAME AND WE.PROTOCOLE=TR.TYPE_PTC AND WE.CONTRACTMODE=TR.MODETRF
AND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";

                            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                        }

                        oCommand.CommandText = string.Format("SELECT NOMFICTRACE FROM HST_TRF TR {0} WHERE HSTID=?", right);
                        break;
                }

                // Added last because the id placeholder is the final ? in every variant. Example:
                // a non-admin transfer lookup binds holdercode to the first ? and hstid to the
                // second, while an admin lookup has only the hstid ?.
                oCommand.Parameters.Add("?", OleDbType.Integer).Value = oQuery.hstid;
                OleDbDataReader reader = oCommand.ExecuteReader();

                // Only the first returned row is used.
                if (reader.Read() == true && reader["NOMFICTRACE"] != System.DBNull.Value)
                {
                    filename = reader["NOMFICTRACE"].ToString().Trim();
                }

                reader.Close();

                oCommand.Dispose();
            }
            return filename;
        }

        /// <summary>
        /// Get the trace file and build the response object
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns>file data object</returns>
        /// <exception cref="Exception"></exception>
        private CommsaController.FileDataCommsaResponse GetTraceData2(TraceCommsaStandardQuery oQuery)
        {
            CommsaController.FileDataCommsaResponse oResponse = new CommsaController.FileDataCommsaResponse();

            try
            {
                string? filename = getTraceFileName(oQuery);
                // A missing name becomes the "nodata" exception. The file is then read whole into
                // memory; a relative name resolves against the process working directory.
                if (filename == null) throw new Exception("nodata");

                // lire le fichier
                Byte[] filedata = System.IO.File.ReadAllBytes(filename);

                //compression limitee à 2Gb
                if (oQuery.filedatacompression != MyCompression.CompressionType.None)
                {
                    string tempfilepath = null!;
                    try
                    {
                        // Compression goes through a temporary file: Compress writes its output to
                        // that path, which is then read back into filedata, replacing the raw
                        // bytes.
                        tempfilepath = Path.GetTempFileName();

                        MyCompression.Compress(oQuery.filedatacompression, filedata, tempfilepath);

                        filedata = System.IO.File.ReadAllBytes(tempfilepath);
                    }
                    finally
                    {
                        // Deletion errors are swallowed so they do not replace the result or the
                        // original exception. If GetTempFileName itself failed, the null path
                        // makes Delete throw, and that is swallowed too.
                        try
                        {
                            System.IO.File.Delete(tempfilepath);
                        }
                        catch { }
                    }
                }

                // The response echoes the requested compression type so the client knows how to
                // decode the Base64 data; with None, the raw file bytes are encoded.
                oResponse.filedatacompression = oQuery.filedatacompression;
                oResponse.filedata = System.Convert.ToBase64String(filedata);
            }
            catch (Exception)
            {
                // Rethrown unchanged; the public action maps it to a status code.
                throw;
            }
            return oResponse;
        }
        #endregion

        #region PREP FILE

        /// <summary>
        /// Prep file
        /// </summary>
        /// <param name="oQuery">Query</param>
        /// <returns></returns>
        [Route("prepfile")]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult Prepfile(CommsaController.PrepCommsaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // Preparation is handed entirely to FileTransfer.Prep with the action context; on
                // success the action returns 200 with no body.
                CalneZo.Requests.Common.FileTransfer oPrepTaskRequest = new CalneZo.Requests.Common.FileTransfer();
                oPrepTaskRequest.Prep(this.ActionContext, oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }
        #endregion
        #region RECV FILE

        /// <summary>
        /// Receive file
        /// </summary>
        /// <param name="oQuery">Query</param>
        /// <returns>Job object</returns>
        [Route("recvfile")]
        [ResponseType(typeof(CommsaController.JobCommResponse))]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(CommsaController.JobCommResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult recvfile(CommsaController.RecvCommsaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                CalneZo.Requests.Common.FileTransfer oSendFileRequest = new CalneZo.Requests.Common.FileTransfer();
                // FileTransfer.Receive produces the job response that is sent back as the body.
                CommsaController.JobCommResponse oResponse = oSendFileRequest.Receive(this.ActionContext, oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }
        #endregion

        #region RE EXIT FILE
        /// <summary>
        /// ReExit
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("reexit")]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult ReExit(ReExitCommsaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // ReExit2 throws one combined exception when any exit fails, so a partial failure
                // still returns 400 even though the other exits ran.
                ReExit2(oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }
        /// <summary>
        /// ReExit
        /// </summary>
        /// <param name="oQuery"></param>
        /// <exception cref="Exception"></exception>
        private void ReExit2(ReExitCommsaStandardQuery oQuery)
        {
            // The server component object is configured once here and reused for every exit order
            // below.
            var oFile = new SERVERCOMLib.File();

            // Specify configuration parameters
            oFile.Dsn = (String)ActionContext.ActionArguments["ConnectionString"];
            oFile.ComputerName = (String)ActionContext.ActionArguments["ComComputerName"];
            oFile.ServerName = (String)ActionContext.ActionArguments["Tenant"];

            oFile.FileID = oQuery.fileid;

            try
            {
                // pour chaque order concerné relancer l'exit
                if (oQuery.exits != null)
                {
                    new UserEntity().Check(this.ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                }
                if (oQuery.exits == null)
                {
                    using (OleDbConnection oConnection = new OleDbConnection((String)ActionContext.ActionArguments["ConnectionString"]))
                    {
                        // The list is filled from HST_EXITS with all exit orders recorded for the
                        // file and exit type, in ascending order. Writing into oQuery.exits lets
                        // the loop below treat both paths alike.
                        oQuery.exits = new List<int>();
                        oConnection.MyOpen();

                        var userEntity = new UserEntity();
                        // Rights are checked here on this path. When the caller supplies the exit
                        // list, the UserEntity check is done above instead.
                        userEntity.Check(this.ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                        OleDbCommand oCommand = new OleDbCommand();
                        oCommand.Connection = oConnection;
                        oCommand.CommandText = "SELECT ORDEREXIT FROM HST_EXITS WHERE ID_FIC=? AND TYPEEXIT=? ORDER BY ORDEREXIT";
                        oCommand.Parameters.Add("?", OleDbType.Integer).Value = oQuery.fileid;
                        // Parameters bind in text order: the file id first, then the ExitType cast
                        // to its integer value.
                        oCommand.Parameters.Add("?", OleDbType.Integer).Value = (int)oQuery.type;

                        OleDbDataReader reader = oCommand.ExecuteReader();

                        while (reader.Read() == true)
                        {
                            oQuery.exits.Add(reader.GetInteger("ORDEREXIT"));
                        }

                        reader.Close();
                        oCommand.Dispose();

                        oConnection.Close();
                    }
                }

                string? error = null;
                // An empty list starts nothing and returns without error.
                foreach (int exitorder in oQuery.exits)
                {
                    try
                    {
                        // ExitType.Pre starts pre-exits; every other type starts regular exits.
                        if (oQuery.type == ExitType.Pre)
                        {
                            oFile.StartPreExit(exitorder);
                        }
                        else
                        {
                            oFile.StartExit(exitorder);
                        }
                    }
                    catch (Exception E)
                    {
                        // Failures do not stop the loop; their messages are concatenated. Example:
                        // for orders 1, 2 and 3 where 2 and 3 fail, the message is "Order 2 : msgA
                        // ,Order 3 : msgB", and order 1 still ran.
                        if (error == null)
                        {
                            error = $"Order {exitorder} : {E.Message}";
                        }
                        else
                        {
                            error += $" ,Order {exitorder} : {E.Message}";
                        }
                    }
                }

                if (error != null)
                {
                    // Thrown only after every order has been tried.
                    throw new Exception(error);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        #endregion

        #region RE RECV FILE
        /// <summary>
        /// ReRecvFile
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("rerecvfile")]
        [ResponseType(typeof(CommsaController.JobCommResponse))]
        [SwaggerResponse(HttpStatusCode.OK, type: typeof(CommsaController.JobCommResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, type: typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, type: typeof(InternalServerResult))]
        [HttpPost]
        public IHttpActionResult ReRecvFile(ReRecvCommsaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // The helper returns one job response per re-received job, in request order.
                List<CommsaController.JobCommResponse> oResponse = ReRecvFile2(oQuery);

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
            catch (Exception E)
            {
                return BadRequest(E.Message);
            }
        }
        /// <summary>
        /// ReRecvFile
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        private List<CommsaController.JobCommResponse> ReRecvFile3(ReRecvCommsaStandardQuery oQuery)
        {
            List<CommsaController.JobCommResponse> oResponse = new List<CommsaController.JobCommResponse>();
            var oFile = new SERVERCOMLib.File();

            // One server component object is reused across jobs, and the same properties are set
            // again on each iteration before ReRecv.
            foreach (ReRecvJobCommsaStandardQuery job in oQuery.jobs)
            {
                oFile.HstId = job.id;
                oFile.Options = 2048;

                // Specify configuration parameters
                oFile.Dsn = (String)ActionContext.ActionArguments["ConnectionString"];
                oFile.ComputerName = (String)ActionContext.ActionArguments["ComComputerName"];
                // In P5api, only one Tenant is possible for an instance
                oFile.ServerName = (String)ActionContext.ActionArguments["Tenant"];

                oFile.EntityName = job.entitycode;
                oFile.ServiceName = job.servicecode;
                oFile.ClientName = job.clientcode;
                oFile.Protocol = (int)job.protocol;

                try
                {
                    // ReRecv uses the properties set above, and its FullRequestID becomes the job
                    // id in the response.
                    oFile.ReRecv();

                    CommsaController.JobCommResponse response = new CommsaController.JobCommResponse();
                    response.id = oFile.FullRequestID;
                    oResponse.Add(response);
                }
                catch (Exception)
                {
                    // A failure stops the loop and propagates. Jobs already re-received are not
                    // undone, and their responses are not returned.
                    throw;
                }
            }
            return oResponse;
        }
        #endregion
    }
}
