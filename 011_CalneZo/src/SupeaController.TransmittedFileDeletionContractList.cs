/*
 * Serves controller actions that list sent transmitted files, delete file records, and return a
 * contract tree. Each worker opens an OleDb connection using the connection string from the action
 * arguments and runs UserEntity.Check before any query. It then tests whether the entity code is
 * "$AA$", ignoring case; if it is not, a rights join or subquery keyed on the holder code is
 * added. Because OleDb binds "?" placeholders by position, the holder parameter is added before
 * any id parameters. Each public action wraps a private worker and maps ForbiddenException to 403,
 * UnauthorizedAccessException to 401 and any other exception to 400 with its message.
 */
using System.Data;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using System.Data.OleDb;
using System.Linq;
using System;
using System.IO;
using System.Globalization;
using Swashbuckle.Swagger.Annotations;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        /// <summary>
        /// Reads file rows with CONTRACTMODE 0 and SENS 0, joined to entity, client and service
        /// names and to their S_TFI details. It appends the caller's filter clause, orders by
        /// REFTFI descending, and maps each row into a TransmittedFileResponse. When no row
        /// matches, it returns an empty list.
        /// </summary>
        private System.Collections.Generic.List<TransmittedFileResponse> GetTransmittedFile2(TransmittedFileSupeaQuery oQuery)
        {
            System.Collections.Generic.List<TransmittedFileResponse> respones = new System.Collections.Generic.List<TransmittedFileResponse>();
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // When this is true, the unrestricted query is used and no holder parameter is
                // bound.
                bool bsup = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = oConnection;

                string sql;
                if (bsup)
                {
                    // The AFLISTANOVIR join only matches rows whose status is in the listed set. A
                    // file with no such row gets AFSTATUS 0 through the CASE. DISTINCT removes
                    // rows that the joins duplicate identically.
                    sql = @"SELECT DISTINCT CASE WHEN AFLISTANOVIR.STATUS IS NULL THEN 0 ELSE AFLISTANOVIR.STATUS END AS AFSTATUS,
WMFILE.CORRID,WMFILE.REFTFI,WMFILE.IDFIC,WMFILE.STATUS_DATE,WMFILE.STATUS,WMFILE.VPNAME,WMFILE.TYPEPTC,
WMFILE.VXNAME,WMFILE.VCNAME,WMFILE.REFEXT,WMFILE.AMOUNT,WMFILE.NBR_TRANS,WMFILE.DEVREF,
E.NOM AS ENTITYNAME,C.NOM AS CLIENTNAME,S.LIBELLE,
T.REFANT_TFI,T.SIGNINT_TFI,T.ISA_TFI,T.FILN_TFI,T.PRED_TFI,T.PRET_TFI,T.PRD_TFI,T.PRT_TFI,T.NBPTR_TFI,T.RAN_TFI,T.AMOUNTDEV_TFI,
T.REJET_TFI,T.REFUS_TFI,T.USRLCK_TFI,T.CNTR_TFI,T.TOT_TFI,T.GUID_TFI,T.CUT_TFI,T.PARAPH_OPE_UNIT_ACC_TFI   
FROM WMFILEDE WMFILE 
LEFT OUTER JOIN AFLISTANOVIR ON (WMFILE.IDFIC = AFLISTANOVIR.ID_FIC OR WMFILE.REFTFI = AFLISTANOVIR.REF_TFI) AND AFLISTANOVIR.STATUS IN (10012,10013,10014,10015,10016) 
LEFT OUTER JOIN ENTITE E ON WMFILE.VPNAME=E.VPNAME
LEFT OUTER JOIN ENTITE C ON WMFILE.VCNAME=C.VPNAME
LEFT OUTER JOIN SRVC S ON WMFILE.VXNAME=S.VXNAME
LEFT OUTER JOIN S_TFI T ON WMFILE.REFTFI=T.REF_TFI
WHERE WMFILE.CONTRACTMODE = 0 
AND WMFILE.SENS = 0";
                }
                else
                {
                    // Same column list as the unrestricted query, but rows are kept only when a
                    // WMRIGHTENTITY row matches entity, service, client, protocol and contract
                    // mode. That row must also belong to a rights group of a user sharing the
                    // holder's ID_UTIL. The single "?" receives the holder code.
                    sql = @"SELECT DISTINCT Case When AFLISTANOVIR.STATUS Is NULL Then 0 Else AFLISTANOVIR.STATUS End As AFSTATUS,
WMFILE.CORRID,WMFILE.REFTFI,WMFILE.IDFIC,WMFILE.STATUS_DATE,WMFILE.STATUS,WMFILE.VPNAME,WMFILE.TYPEPTC,
WMFILE.VXNAME,WMFILE.VCNAME,WMFILE.REFEXT,WMFILE.AMOUNT,WMFILE.NBR_TRANS,WMFILE.DEVREF,
E.NOM AS ENTITYNAME,C.NOM AS CLIENTNAME,S.LIBELLE, 
T.REFANT_TFI,T.SIGNINT_TFI,T.ISA_TFI,T.FILN_TFI,T.PRED_TFI,T.PRET_TFI,T.PRD_TFI,T.PRT_TFI,T.NBPTR_TFI,T.RAN_TFI,T.AMOUNTDEV_TFI,
T.REJET_TFI,T.REFUS_TFI,T.USRLCK_TFI,T.CNTR_TFI,T.TOT_TFI,T.GUID_TFI,T.CUT_TFI,T.PARAPH_OPE_UNIT_ACC_TFI  
FROM WMRIGHTENTITY,WMFILEDE WMFILE 
LEFT OUTER JOIN AFLISTANOVIR ON (WMFILE.IDFIC = AFLISTANOVIR.ID_FIC OR WMFILE.REFTFI = AFLISTANOVIR.REF_TFI) AND AFLISTANOVIR.STATUS IN (10012,10013,10014,10015,10016) 
LEFT OUTER JOIN ENTITE E ON WMFILE.VPNAME=E.VPNAME
LEFT OUTER JOIN ENTITE C ON WMFILE.VCNAME=C.VPNAME
LEFT OUTER JOIN SRVC S ON WMFILE.VXNAME=S.VXNAME
LEFT OUTER JOIN S_TFI T ON WMFILE.REFTFI=T.REF_TFI
WHERE WMRIGHTENTITY.VPNAME = WMFILE.VPNAME 
AND WMRIGHTENTITY.VXNAME = WMFILE.VXNAME 
AND WMRIGHTENTITY.VCNAME = WMFILE.VCNAME 
AND WMRIGHTENTITY.PROTOCOLE = WMFILE.TYPEPTC 
AND WMRIGHTENTITY.CONTRACTMODE = WMFILE.CONTRACTMODE 
AND WMRIGHTENTITY.WMREID IN (SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))
AND WMFILE.CONTRACTMODE = 0 
AND WMFILE.SENS = 0";
                    // This is the only parameter, so the placeholders in the filter text add no
                    // bound values here.
                    cmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                }

                WMFILE_TFI_Filter fc = new WMFILE_TFI_Filter();
                fc.m_language = user.m_language;
                // The clause text is concatenated right after "WMFILE.SENS = 0", so a non-empty
                // clause has to bring its own leading space and connective. It is built with the
                // user's language taken from the earlier check.
                string filter1 = DbFilterClause.ToString(oQuery.filter, fc);
                string filterGlobal = string.Empty;
                if (filter1.Length > 0)
                {
                    filterGlobal += filter1;
                }
                cmd.CommandText = string.Format("{0}{1} ORDER BY REFTFI DESC", sql, filterGlobal);
                // Only serves as the receiver for the FromJulian calls below, which take a day
                // column and a time column.
                DateTime? mindate = new DateTime?(DateTime.MinValue);
                OleDbDataReader reader = cmd.ExecuteReader();

                // Reassigned for every row before use, so no value carries over from the previous
                // row.
                int nCutOffPresignature, nDRMode;

                while (reader.Read())
                {
                    TransmittedFileResponse trf = new TransmittedFileResponse(); ;
                    // ToString on a NULL column (DBNull) gives "", so missing text values end up
                    // as empty strings rather than null.
                    trf.id = reader["REFTFI"].ToString().Trim();
                    trf.guid = reader["GUID_TFI"].ToString().Trim();
                    trf.corrid = reader["CORRID"].ToString().Trim();
                    trf.previousreference = reader["REFANT_TFI"].ToString().Trim();

                    trf.idfic = reader["IDFIC"].ToString().Trim();
                    trf.entitycode = reader["VPNAME"].ToString().Trim();
                    trf.entityname = reader["ENTITYNAME"].ToString().Trim();
                    trf.servicecode = reader["VXNAME"].ToString().Trim();
                    trf.servicename = reader["LIBELLE"].ToString().Trim();
                    trf.clientcode = reader["VCNAME"].ToString().Trim();
                    trf.clientname = reader["CLIENTNAME"].ToString().Trim();
                    // GetInteger reads TYPEPTC by name, and the raw number is cast to Protocol
                    // without a range check.
                    trf.protocolname = (Protocol)reader.GetInteger("TYPEPTC");

                    // When the column is NULL or blank, the flag keeps its default value instead
                    // of being set to false explicitly.
                    if (reader["SIGNINT_TFI"].ToString().Trim() != "")
                        trf.isinternalsignature = (reader.GetInteger("SIGNINT_TFI") > 0);

                    // A missing ISA_TFI becomes 0 before the cast, so the response always carries
                    // some SignatureSecurityProtocol value.
                    int nSecprotype = (reader["ISA_TFI"].ToString().Trim() == "" ? 0 : reader.GetInteger("ISA_TFI"));
                    trf.secprottype = (SignatureSecurityProtocol)nSecprotype;

                    trf.externalreference = reader["REFEXT"].ToString().Trim();

                    // statusdate is only assigned when STATUS_DATE holds a value; otherwise it
                    // keeps its default.
                    if (reader["STATUS_DATE"].ToString().Trim() != "") trf.statusdate = reader.GetDateTime(reader.GetOrdinal("STATUS_DATE"));

                    trf.status = (FileStatus)reader.GetInteger("STATUS");

                    string sRemotePath = reader["FILN_TFI"].ToString().Trim();
                    // Only the last path segment is kept, for example "/out/batch/pay.xml" gives
                    // "pay.xml".
                    if (sRemotePath != "") trf.filename = Path.GetFileName(sRemotePath);

                    string sprdate = reader["PRED_TFI"].ToString().Trim();
                    // A day value of "0" or empty means no add date, and the time column is then
                    // not read. The same rule applies to the prepared date below.
                    if (sprdate != "0" && sprdate != "")
                    {
                        int dJu = reader.GetInteger("PRED_TFI");
                        int dHo = reader.GetInteger("PRET_TFI");
                        trf.adddate = mindate.FromJulian(dJu, dHo);
                    }
                    sprdate = reader["PRD_TFI"].ToString().Trim();
                    if (sprdate != "0" && sprdate != "")
                    {
                        int dJu = reader.GetInteger("PRD_TFI");
                        int dHo = reader.GetInteger("PRT_TFI");
                        trf.prepadate = mindate.FromJulian(dJu, dHo);
                    }

                    string dTmp = reader["NBR_TRANS"].ToString().Trim();
                    // -1 marks a missing transaction count, so a real zero count can be told apart
                    // from no data.
                    trf.vnbrtrn = (dTmp == "" ? -1 : reader.GetInteger("NBR_TRANS"));

                    dTmp = reader["AMOUNT"].ToString().Trim();
                    // Amounts stay strings. With the invariant culture the decimal separator is
                    // always a dot, so 1234.5 gives "1234.5" whatever the server culture is. "-1"
                    // marks a missing amount.
                    if (dTmp == "") trf.vtotamount = "-1";
                    else trf.vtotamount = Convert.ToString(reader["AMOUNT"], CultureInfo.InvariantCulture).Trim();

                    trf.currency = reader["DEVREF"].ToString().Trim();

                    string recordcount = reader["NBPTR_TFI"].ToString().Trim();
                    trf.nbrsignatureneed = (recordcount == "" ? -1 : reader.GetInteger("NBPTR_TFI"));

                    string sRang = reader["RAN_TFI"].ToString().Trim();
                    trf.signaturerank = (sRang == "" ? -1 : reader.GetInteger("RAN_TFI"));

                    // A missing cut-off value becomes -1, which the next line treats as not
                    // positive.
                    nCutOffPresignature = (reader["CUT_TFI"].ToString().Trim() == "" ? -1
                                              : reader.GetInteger("CUT_TFI"));
                    // Waiting is allowed only at signature rank 0 with a positive cut-off. For
                    // example, rank 0 with CUT_TFI 1 gives true, while rank 0 with a NULL cut-off
                    // gives -1 and so false.
                    trf.isallowedwaiting = ((trf.signaturerank == 0) && (nCutOffPresignature > 0));

                    nDRMode = (reader["PARAPH_OPE_UNIT_ACC_TFI"].ToString().Trim() == "" ? -1
                                              : reader.GetInteger("PARAPH_OPE_UNIT_ACC_TFI"));
                    // Only a positive PARAPH_OPE_UNIT_ACC_TFI enables unitary operation; NULL,
                    // giving -1, and 0 both give false.
                    trf.isallowedunitaryoperation = (nDRMode > 0);

                    dTmp = reader["TOT_TFI"].ToString().Trim();
                    // Follows the same "-1" and invariant-culture rule as AMOUNT above, applied to
                    // the S_TFI total.
                    if (dTmp == "") trf.dbvtotamount = "-1";
                    else trf.dbvtotamount = Convert.ToString(reader["TOT_TFI"], CultureInfo.InvariantCulture).Trim();

                    trf.amountdev = reader["AMOUNTDEV_TFI"].ToString().Trim();

                    if (reader["REJET_TFI"].ToString().Trim() != "")
                        trf.withrejects = (reader.GetInteger("REJET_TFI") > 0);

                    if (reader["REFUS_TFI"].ToString().Trim() != "")
                        trf.withrefusals = (reader.GetInteger("REFUS_TFI") > 0);

                    trf.holdercodelock = reader["USRLCK_TFI"].ToString().Trim();

                    // Lock state depends only on NULL. A non-NULL but blank USRLCK_TFI counts as
                    // locked even though holdercodelock is then "".
                    trf.islocked = !reader.IsDBNull(reader.GetOrdinal("USRLCK_TFI"));

                    if (reader["CNTR_TFI"].ToString().Trim() != "")
                    {
                        // The raw control status is mapped to an order state, and only the
                        // antifraud state sets the flag. A NULL column leaves the flag at its
                        // default.
                        int nAntifraudStatus = reader.GetInteger("CNTR_TFI");
                        trf.isantifraudrejected = (S_TFI_Filter.ToState(nAntifraudStatus) == StatusOrderState.antifraud);
                    }

                    respones.Add(trf);
                }
                // The reader is closed before the command and connection, while the using block
                // still disposes the connection afterwards.
                reader.Close();
                cmd.Dispose();
                oConnection.Close();
            }
            return respones;
        }

        /// <summary>
        /// Validates the body, then deletes. A "nodata" exception from the worker reaches the
        /// caller as a 400 response carrying that message.
        /// </summary>
        [Route("deletefilefid"), HttpPost, ResponseType(typeof(NoPayloadResponse)), SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult deletefilefid(DeleteFileFIDQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                deletefilefid2(oQuery);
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

        // The files (TRF_FIC F) within the contract rights of the holder given as its parameter.
        private const string m_strFileRightsJoin = @" INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=F.VPNAMEFIC AND RTRIM(WE.VXNAME)=F.VXNAMEFIC
AND WE.PROTOCOLE=F.TYPE_PTC AND WE.CONTRACTMODE=F.MODEFIC
AND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";

        /// <summary>
        /// Deletes the FIDEBICS and FIDSWIFT rows whose TRF_ID_FIC is in the requested ids. For
        /// non-"$AA$" entities, the id list is replaced by a subquery over TRF_FIC limited to files
        /// within the holder's contract rights. Both statements share one parameter collection, so
        /// their placeholder order has to stay identical.
        /// </summary>
        private void deletefilefid2(DeleteFileFIDQuery oQuery)
        {
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                bool bsup = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                // Builds one placeholder per id, for example 3 ids give "?,?,?".
                string sIds = "?";
                if (oQuery.ids.Count > 1)
                {
                    sIds += string.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));
                }

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = oConnection;

                if (!bsup)
                {
                    // The holder "?" sits in the rights join, ahead of the id placeholders in the
                    // text. That is why its parameter is added before the id loop.
                    sIds = "SELECT F.ID_FIC FROM TRF_FIC F" + m_strFileRightsJoin + " WHERE F.ID_FIC IN(" + sIds + ")";
                    cmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                foreach (int nId in oQuery.ids)
                {
                    cmd.Parameters.Add("?", OleDbType.Integer).Value = nId;
                }
                cmd.CommandText = string.Format("DELETE FROM FIDEBICS WHERE TRF_ID_FIC IN({0})", sIds);
                // The second statement reuses the same parameters in the same order, since both
                // texts embed the same sIds.
                int nDeleted = cmd.ExecuteNonQuery();
                cmd.CommandText = string.Format("DELETE FROM FIDSWIFT WHERE TRF_ID_FIC IN({0})", sIds);
                // Throws "nodata" only when neither table lost a row. Deleting from just one of
                // the two tables counts as success.
                if (nDeleted + cmd.ExecuteNonQuery() == 0)
                    throw new Exception("nodata");
                cmd.Dispose();
                oConnection.Close();
            }
        }

        /// <summary>
        /// Same validation and status mapping as deletefilefid, applied to deleting TRF_FIC rows.
        /// </summary>
        [Route("deletesrvfile"), HttpPost, ResponseType(typeof(NoPayloadResponse)), SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult deletesrvfile(DeleteSrvFileQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                deletesrvfile2(oQuery);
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
        /// Deletes TRF_FIC rows whose ids are listed and whose MODEFIC is 1. For non-"$AA$"
        /// entities, the rows must also pass the holder rights join. Because that join matches
        /// WE.CONTRACTMODE to F.MODEFIC, the holder needs rights recorded for mode 1.
        /// </summary>
        private void deletesrvfile2(DeleteSrvFileQuery oQuery)
        {
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                bool bsup = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = oConnection;

                string sIds = "?";
                if (oQuery.ids.Count > 1)
                {
                    sIds += string.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));
                }

                // For "$AA$", the subquery has no join and binds only the id parameters.
                string join = string.Empty;
                if (!bsup)
                {
                    join = m_strFileRightsJoin;
                    cmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                // The subquery selects from the same table under alias F. The holder "?" in the
                // join comes before the ids, matching the order in which parameters are added.
                cmd.CommandText = string.Format(@"DELETE FROM TRF_FIC WHERE ID_FIC IN(SELECT F.ID_FIC FROM TRF_FIC F {0} WHERE F.MODEFIC=1 AND F.ID_FIC IN({1}))",
                    join, sIds);
                foreach (int nId in oQuery.ids)
                {
                    cmd.Parameters.Add("?", OleDbType.Integer).Value = nId;
                }

                // Zero affected rows covers unknown ids, ids with a MODEFIC other than 1, and
                // files outside the holder's rights; all of them become "nodata".
                if (cmd.ExecuteNonQuery() == 0)
                    throw new Exception("nodata");
                cmd.Dispose();
                oConnection.Close();
            }
        }

        /// <summary>
        /// Unlike the delete actions, this one also maps HttpResponseException to a 500 response
        /// before the general 400 fallback.
        /// </summary>
        [Route("getcontractlist"), HttpPost, ResponseType(typeof(ContractListResponse)), SwaggerResponse(HttpStatusCode.OK, Type = typeof(ContractListResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetContractList(GetContractListQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                ContractListResponse oResponse = GetContractList2(oQuery);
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
            catch (HttpResponseException)
            {
                return InternalServerError();
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Merges one result row into a four-level tree: entity, then protocol, then service, then
        /// client. At each level it looks up a node by code with a linear search and adds one if
        /// none is found. Child lists are created on first use. Labels come from the row that first
        /// creates a node, and a repeated row adds nothing.
        /// </summary>
        private void BuildContractList(ContractListResponse oResponse, OleDbDataReader reader)
        {
            string entitycode = reader["VPNAME"].ToString().Trim();
            ContractEntityElement entitynode = oResponse.contracts.FirstOrDefault(x => x.code == entitycode);
            if (entitynode == null)
            {
                entitynode = new ContractEntityElement();
                entitynode.label = reader["NOM"].ToString().Trim();
                entitynode.code = entitycode;
                oResponse.contracts.Add(entitynode);
            }
            // Protocol nodes are keyed by the converted SignatureProtocol. Two raw PROTOCOLE
            // values that convert to the same value therefore share one node.
            SignatureProtocol protocolName = ItemProtocolQuery.ConvertComProtocol((Protocol)reader.GetInteger("PROTOCOLE"));

            ProtocolElement protocolnode = null;
            if (entitynode.ptc == null)
                entitynode.ptc = new System.Collections.Generic.List<ProtocolElement>();
            else
                protocolnode = entitynode.ptc.FirstOrDefault(x => x.code == protocolName);

            if (protocolnode == null)
            {
                protocolnode = new ProtocolElement();
                protocolnode.code = protocolName;
                entitynode.ptc.Add(protocolnode);
            }
            string servicecode = reader["VXNAME"].ToString().Trim();
            ServiceElement servicenode = null;
            if (protocolnode.svc == null)
                protocolnode.svc = new System.Collections.Generic.List<ServiceElement>();
            else
                servicenode = protocolnode.svc.FirstOrDefault(x => x.code == servicecode);

            if (servicenode == null)
            {
                servicenode = new ServiceElement();
                servicenode.code = servicecode;
                servicenode.label = reader["LIBELLE"].ToString().Trim();
                protocolnode.svc.Add(servicenode);
            }
            string clientcode = reader["VCNAME"].ToString().Trim();
            ClientElement clientnode = null;
            if (servicenode.cli == null)
                servicenode.cli = new System.Collections.Generic.List<ClientElement>();
            else
                clientnode = servicenode.cli.FirstOrDefault(x => x.code == clientcode);

            if (clientnode == null)
            {
                string name = reader["CLINAME"].ToString().Trim();
                // CLINAME comes from a LEFT OUTER JOIN, so a client code with no ENTITE row falls
                // back to showing its own code as label.
                if (string.IsNullOrEmpty(name))
                {
                    name = clientcode;
                }
                clientnode = new ClientElement();
                clientnode.code = clientcode;
                clientnode.label = name;
                servicenode.cli.Add(clientnode);
            }
        }

        /// <summary>
        /// Selects mode-0 contracts whose client code is not "$AA$" and that have matching entity,
        /// service and INFSFIC rows. For non-"$AA$" callers, the contracts are further limited to
        /// those covered by the holder's rights. It filters by direction, then folds the rows into
        /// the contract tree.
        /// </summary>
        private ContractListResponse GetContractList2(GetContractListQuery oQuery)
        {
            ContractListResponse oResponse = new ContractListResponse();
            oResponse.contracts = new System.Collections.Generic.List<ContractEntityElement>();
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();
                UserEntity user = new UserEntity();
                user.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                bool bsup = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = oConnection;
                string exist = string.Empty;
                if (!bsup)
                {
                    // Limits contracts to WMRIGHTENTITY rows matching all five contract keys,
                    // within rights groups of users sharing the holder's ID_UTIL. The single "?"
                    // receives the holder code.
                    exist = @"INNER JOIN WMRIGHTENTITY W ON W.VPNAME=A.VPNAME AND W.VXNAME=A.VXNAME
AND W.VCNAME=A.VCNAME AND W.PROTOCOLE=A.PROTOCOLE AND W.CONTRACTMODE=A.CONTRACTMODE
AND W.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                    cmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                cmd.CommandText = string.Format(@"SELECT A.VPNAME,A.PROTOCOLE,A.VXNAME,A.VCNAME,B.NOM,S.LIBELLE,E.NOM AS CLINAME FROM WMCONTRACT A
INNER JOIN ENTITE B ON B.VPNAME=A.VPNAME
INNER JOIN SRVC S ON S.VXNAME=A.VXNAME
INNER JOIN INFSFIC I ON I.VXNAME=A.VXNAME
LEFT OUTER JOIN ENTITE E ON E.VPNAME=A.VCNAME {0}
WHERE A.VCNAME<>'$AA$' AND A.CONTRACTMODE=0", exist);
                // Send keeps services flagged EMITONLY. Every other direction value falls to the
                // RECEPTONLY branch.
                if (oQuery.dir == HstDirection.Send)
                {
                    cmd.CommandText += " AND I.EMITONLY=1";
                }
                else
                {
                    cmd.CommandText += " AND I.RECEPTONLY=1";
                }
                // The direction condition was appended after WHERE, so the command text is
                // complete at this point.
                OleDbDataReader reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    BuildContractList(oResponse, reader);
                }

                // Only the top entity level is sorted by label, with a culture-sensitive compare.
                // Protocol, service and client lists keep the order in which rows arrived.
                oResponse.contracts.Sort((x, y) => x.label.CompareTo(y.label));

                reader.Close();
                cmd.Dispose();
                oConnection.Close();
            }
            return oResponse;
        }
    }
}
