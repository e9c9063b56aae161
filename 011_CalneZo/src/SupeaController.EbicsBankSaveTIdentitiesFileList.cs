/*
 * Holds EBICS bank configuration, identity listing, certificate renewal and file listing endpoints
 * for the controller, all working over OLE DB on the connection string taken from the action
 * arguments. SaveEbicsBank2 runs inside one ReadCommitted transaction: it writes the bank entity
 * and its two links, asks GetServicesSaveStates which services to create, refresh or drop, applies
 * each choice, then writes the host ID. The public actions first check ModelState, then call a
 * private worker, and map ForbiddenException to 403, UnauthorizedAccessException to 401 and any
 * other exception to 400 with its message. Every worker calls UserEntity.Check before it reads or
 * writes data.
 */
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http.Headers;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.ModelBinding;

namespace CalneZo
{

    public partial class SupeaController : ApiController
    {       
        /// <summary>
        /// Removes the contract row for client '$AA$' of this bank and service. It clears the
        /// parameters first because the command is shared with the caller's other steps. Both
        /// values are bound as 8-character Char parameters.
        /// </summary>
        private void DeleteEbicsContract(ref OleDbCommand command, string bankcode, string service)
        {
            command.Parameters.Clear();
            command.CommandText = "DELETE FROM EBICSMD WHERE VCNAME='$AA$' AND VPNAME=? AND VXNAME=?";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            command.ExecuteNonQuery();
        }


        /// <summary>
        /// Classifies each requested service and also picks up '$AA$' contracts whose service is
        /// not requested. It returns nothing and runs no query when the list is empty, so an empty
        /// list never leads to a deletion. If any requested service is missing from INFSFIC, it
        /// throws one exception that names all missing codes.
        /// </summary>
        private List<ServiceSaveState> GetServicesSaveStates(ref OleDbCommand command, string bankcode, List<string> services)
        {
            var rep = new List<ServiceSaveState>();
            var warning = new List<string>();
            if (services.Count != 0)
            {
                command.Parameters.Clear();
                // Builds one "(?)" placeholder per service. For services ["PSR","HAC"] this gives
                // "(?),(?)", which is used both as the VALUES rows and inside the NOT IN list.
                string serviceValList = string.Empty;
                foreach (string service in services) serviceValList += string.IsNullOrEmpty(serviceValList) ? "(?)" : ",(?)";
                // The first SELECT yields one row per requested service with DEL=0 and 0/1 flags:
                // created (a '$AA$' contract exists for this bank), exist (the service is in
                // INFSFIC) and dir (INFSFIC has RECEPTONLY=1). The UNION ALL part adds each other
                // '$AA$' contract service with DEL=1 and the flags fixed at created=1, exist=1,
                // dir=0.
                command.CommandText = string.Format(@"SELECT S.VXNAME,0 AS DEL,
CASE WHEN EXISTS(SELECT 1 FROM EBICSMD E WHERE  S.VXNAME = E.VXNAME AND E.VPNAME=? AND E.VCNAME='$AA$') THEN 1 ELSE 0
END AS created,
CASE WHEN EXISTS(SELECT 1 FROM INFSFIC I WHERE S.VXNAME=I.VXNAME) THEN 1 ELSE 0
END AS exist,
CASE WHEN EXISTS(SELECT 1 FROM INFSFIC I WHERE S.VXNAME=I.VXNAME AND I.RECEPTONLY=1) THEN 1 ELSE 0
END AS dir
FROM(VALUES{0}) S(VXNAME)
UNION ALL
SELECT DISTINCT VXNAME, 1, 1, 1, 0 FROM EBICSMD WHERE VCNAME='$AA$' AND VXNAME not in ({0})", serviceValList);

                // Positional parameters follow their textual order in the SQL: the bank code in
                // the created test first, then the VALUES list, then the NOT IN list.
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;

                // Binds the service list twice, once for VALUES and once for NOT IN. For two
                // services the command holds 1 + 2 + 2 = 5 parameters.
                for (int i = 0; i < 2; i++) {
                    foreach (string service in services) {
                        // Services are upper-cased here, so the codes returned for requested
                        // services come back upper-case, which the caller's "HAC" and "PSR"
                        // comparisons rely on.
                        command.Parameters.Add("?", OleDbType.Char, 8).Value = service.ToUpper();
                    }
                }

                OleDbDataReader dr = command.ExecuteReader();
                while (dr.Read())
                {
                    ServiceSaveState state = new ServiceSaveState();
                    state.code = dr["VXNAME"].ToString().Trim();
                    // An unknown service is collected and skipped instead of stopping the read at
                    // once, so the error lists every unknown code.
                    if (dr.GetInteger("EXIST") == 0)
                    {
                        warning.Add(state.code);
                        continue;
                    }
                    state.delete = dr.GetInteger("DEL") == 1;
                    state.iscreated = dr.GetInteger("CREATED") == 1;
                    // The 0/1 dir flag is cast directly to HstDirection.
                    state.dir = (HstDirection)dr.GetInteger("DIR");
                    rep.Add(state);
                }
                // The reader must be closed before the caller runs further statements on the same
                // command and connection.
                dr.Close();
                // Throwing here inside SaveEbicsBank2 reaches its catch block, which rolls back
                // the entity and link writes already made.
                if (warning.Count > 0) throw new Exception(string.Join(",", warning.ToArray()));

            }
            return rep;
        }

        /// <summary>
        /// Creates or updates an EBICS bank, its links, service contracts and host ID as one unit
        /// of work. On any failure it logs a warning, tries to roll back and rethrows the original
        /// exception.
        /// </summary>
        private void SaveEbicsBank2(SaveEbicsBankSupeaQuery oQuery)
        {
            // Declared outside the try so the catch block can roll back a transaction that has
            // been started.
            OleDbTransaction transaction = null;
            try
            {
                // The Uri constructor rejects a malformed URL before any database work starts. The
                // 255-character limits on host and path+query are also checked before anything is
                // written.
                Uri url = new Uri(oQuery.url);
                if (url.Host.Length > 255 || url.PathAndQuery.Length > 255) throw new Exception("URL too long");

                using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
                {
                    connection.MyOpen();
                    UserEntity userEntity = new UserEntity();
                    userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                    OleDbCommand command = new OleDbCommand();
                    command.Connection = connection;
                    // Every later statement runs on this one command and transaction, which is why
                    // the helpers take the command by ref and clear its parameters themselves.
                    transaction = connection.BeginTransaction(IsolationLevel.ReadCommitted);
                    command.Transaction = transaction;

                    // A missing version is treated as v24. The protocol string then follows: v24
                    // gives H003, v30 gives H005, and any other value gives H004.
                    if (!oQuery.version.HasValue) oQuery.version = EbicsVersion.v24;
                    bool isV30 = oQuery.version == EbicsVersion.v30;

                    string protocolVersion;
                    if (oQuery.version == EbicsVersion.v24) protocolVersion = "H003";
                    else protocolVersion = isV30 ? "H005" : "H004";
                    // Order types depend on the version: v30 uses BTU/BTD, and every other version
                    // uses FUL/FDL.
                    string uploadOrder = isV30 ? "BTU" : "FUL";
                    string downloadOrder = isV30 ? "BTD" : "FDL";

                    // Without an explicit host ID, the BIC code is used as the host ID.
                    if (oQuery.hostid == null) oQuery.hostid = oQuery.biccode;

                    // InsertEntity reports whether the bank already existed. That choice decides
                    // between update-or-insert and plain insert for the links and the host ID.
                    bool existing = InsertEntity(ref command, oQuery);
                    string bankLink = oQuery.bankcode;
                    // The second link name uses at most the first five characters of the bank code
                    // plus "PSR". For example, "BANKXYZ" gives "BANKXPSR" and "ABC" gives
                    // "ABCPSR".
                    string psrLink = (oQuery.bankcode.Length > 5 ? oQuery.bankcode.Substring(0, 5) : oQuery.bankcode) + "PSR";

                    if (existing)
                    {
                        // An empty result from UpdateLink means no link was updated, so the link
                        // is inserted instead.
                        if (string.IsNullOrEmpty(UpdateLink(ref command, oQuery.bankcode, bankLink, url, false)))
                            InsertLink(ref command, oQuery.bankcode, bankLink, url);
                        if (string.IsNullOrEmpty(UpdateLink(ref command, oQuery.bankcode, psrLink, url, true)))
                            InsertLink(ref command, oQuery.bankcode, psrLink, url);
                    }
                    else
                    {
                        InsertLink(ref command, oQuery.bankcode, bankLink, url);
                        InsertLink(ref command, oQuery.bankcode, psrLink, url);
                    }

                    // The transfer lookup differs only in the LIKE test: v30 selects transfer IDs
                    // that start with "(@", and other versions select those that do not.
                    string transferQuery = isV30
                        ? "SELECT ID_PROTOCOLAIRE FROM ISTF WHERE VXNAME=? AND TYPE_PTC_TF=268435456 AND ID_PROTOCOLAIRE LIKE '(@%'"
                        : "SELECT ID_PROTOCOLAIRE FROM ISTF WHERE VXNAME=? AND TYPE_PTC_TF=268435456 AND ID_PROTOCOLAIRE NOT LIKE '(@%'";

                    if (oQuery.services != null)
                    {
                        // Services marked delete are removed, services not yet created are
                        // inserted, and existing ones only get their URL path refreshed.
                        foreach (ServiceSaveState state in GetServicesSaveStates(ref command, oQuery.bankcode, oQuery.services))
                        {
                            string service = state.code;
                            if (state.delete)
                            {
                                DeleteEbicsContract(ref command, oQuery.bankcode, service);
                            }
                            else if (!state.iscreated)
                            {
                                // HAC is created as a receive contract on the PSR link with its
                                // own order type and no transfer query. PSR and PSR03 also use the
                                // PSR link but with the download order. Other receive-only
                                // services use the bank link, and everything else becomes an
                                // upload (demand) contract.
                                if (service == "HAC")
                                    InsertEbicsCTRRecept(ref command, oQuery.bankcode, service, url.PathAndQuery, null, psrLink, "HAC");
                                else if (service == "PSR" || service == "PSR03")
                                    InsertEbicsCTRRecept(ref command, oQuery.bankcode, service, url.PathAndQuery, transferQuery, psrLink, downloadOrder);
                                else if (state.dir == HstDirection.Recv)
                                    InsertEbicsCTRRecept(ref command, oQuery.bankcode, service, url.PathAndQuery, transferQuery, bankLink, downloadOrder);
                                else
                                    InsertEbicsCTRDemand(ref command, oQuery.bankcode, service, url.PathAndQuery, transferQuery, bankLink, uploadOrder);
                            }
                            else
                            {
                                UpdateEbicsUrl(ref command, oQuery.bankcode, service, url.PathAndQuery);
                            }
                        }
                    }

                    // The host ID is inserted for a new bank, or when UpdateHostID returns false
                    // for an existing one. Short-circuit evaluation skips UpdateHostID entirely
                    // for a new bank. The last argument tells UpdateHostID whether the request
                    // carried no service list.
                    if (!existing || !UpdateHostID(ref command, oQuery.bankcode, oQuery.hostid, protocolVersion, oQuery.services == null))
                        InsertHostID(ref command, oQuery.bankcode, oQuery.hostid, protocolVersion);

                    command.Dispose();
                    // Commit comes only after every step has succeeded. Any exception before this
                    // point leaves the work to the rollback in the catch block.
                    transaction.Commit();
                    transaction.Dispose();
                    connection.Close();
                }
            }
            catch (Exception ex)
            {
                ApiEventSource.Log.Warning("Save bank : " + ex.Message);
                // Errors thrown by the rollback itself are swallowed, so the rethrow below always
                // carries the original exception.
                try
                {
                    if (transaction != null)
                    {
                        transaction.Rollback();
                        transaction.Dispose();
                    }
                }
                catch
                {
                }
                throw;
            }
        }

        [Route("getebicstidlist")]
        [HttpPost]
        [ResponseType(typeof(EbicsTIdentityListSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EbicsTIdentityListSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetEbicsTIdentityList(EbicsTIdentityListSupeaQuery oQuery)
        {
            try
            {
                // Invalid input returns a 400 with the model state before any database access.
                if (!ModelState.IsValid) return BadRequest(ModelState);
                EbicsTIdentityListSupeaResponse rep = GetEbicsTIdentityList2(oQuery);
                return Ok(rep);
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
        /// Builds the identity list by reading one row per identity and contract, then folding the
        /// rows into identities that each hold their contracts.
        /// </summary>
        private EbicsTIdentityListSupeaResponse GetEbicsTIdentityList2(EbicsTIdentityListSupeaQuery oQuery)
        {
            EbicsTIdentityListSupeaResponse rep = new EbicsTIdentityListSupeaResponse();
            rep.ids = new List<EbicsTIdentitySupeaResponse>();
            using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                connection.MyOpen();
                UserEntity userEntity = new UserEntity();
                userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;
                // Sets emptykeyvault to true only when KEYVAULT holds no rows at all. The flag
                // stays at its default if the count row cannot be read.
                command.CommandText = "SELECT COUNT(*) FROM KEYVAULT";
                OleDbDataReader dr = command.ExecuteReader();
                if (dr.Read()) rep.emptykeyvault = dr.GetInteger(0) == 0;
                dr.Close();

                // Selects identities whose bank is not '$AA$'. Each certificate name is matched to
                // a KEYVAULT row whose link equals "PFX:" plus the name, or whose text before
                // ";hash=" equals that value. OUTER APPLY adds the identity's contracts for the
                // same bank and alias, keeping only rows with OPPOSITION_SERVICE=0 and a client
                // other than '$AA$'. Identities with no such contract drop out through the IS NOT
                // NULL tests. Identities with any certificate name listed in S_IDEBICS are also
                // excluded.
                command.CommandText = @"SELECT HOSTID,PARTNERID,USERID,STATE,INITDATE,
SIG_CERTIFICATE,AUT_CERTIFICATE,ENC_CERTIFICATE,S.DATE_EXP AS SIG_EXP,A.DATE_EXP AS AUT_EXP,E.DATE_EXP AS ENC_EXP,S.DATE_REC AS SIG_REG,A.DATE_REC AS AUT_REG,E.DATE_REC AS ENC_REG,
T1.VPNAME,B.NOM,T2.VXNAME,T2.LIBELLE,T2.VCNAME,T2.NOM AS CLINAME,USE_DIFF_CERT,T1.ALIAS FROM EBICSUSERS_DEM T1
INNER JOIN ENTITE B ON B.VPNAME=T1.VPNAME
LEFT OUTER JOIN KEYVAULT S ON S.LINK = CONCAT('PFX:',SIG_CERTIFICATE) OR {fn SUBSTRING(S.LINK,0,{fn LOCATE(N';hash=',S.LINK)})} = CONCAT('PFX:',SIG_CERTIFICATE)
LEFT OUTER JOIN KEYVAULT A ON A.LINK = CONCAT('PFX:',AUT_CERTIFICATE) OR {fn SUBSTRING(A.LINK,0,{fn LOCATE(N';hash=',A.LINK)})} = CONCAT('PFX:',AUT_CERTIFICATE)
LEFT OUTER JOIN KEYVAULT E ON E.LINK = CONCAT('PFX:',ENC_CERTIFICATE) OR {fn SUBSTRING(E.LINK,0,{fn LOCATE(N';hash=',E.LINK)})} = CONCAT('PFX:',ENC_CERTIFICATE)
OUTER APPLY(SELECT E.VXNAME,E.VCNAME,USE_DIFF_CERT,D.NOM,C.LIBELLE FROM EBICSMD E
INNER JOIN SRVC C ON C.VXNAME=E.VXNAME
LEFT OUTER JOIN ENTITE D ON D.VPNAME=E.VCNAME
WHERE E.VPNAME=T1.VPNAME AND ALIAS=T1.ALIAS AND E.OPPOSITION_SERVICE=0 AND E.VCNAME<>'$AA$') T2
WHERE EXISTS(SELECT 1 FROM EBICSMD WHERE ALIAS=T1.ALIAS) AND T1.VPNAME<>'$AA$' AND T2.VXNAME IS NOT NULL AND T2.VCNAME IS NOT NULL
AND NOT EXISTS(SELECT 1 FROM S_IDEBICS WHERE CN_IDEBICS IN(T1.SIG_CERTIFICATE,T1.AUT_CERTIFICATE,T1.ENC_CERTIFICATE)
OR AUTH_IDEBICS IN(T1.SIG_CERTIFICATE,T1.AUT_CERTIFICATE,T1.ENC_CERTIFICATE)
OR CHIF_IDEBICS IN(T1.SIG_CERTIFICATE,T1.AUT_CERTIFICATE,T1.ENC_CERTIFICATE))";

                EbicsTIdentityList_Filter filter = new EbicsTIdentityList_Filter();
                // Appends the caller's filter conditions, if any, after the fixed WHERE clause.
                string where = DbFilterClause.ToString(oQuery.filter, filter);
                if (where.Length > 0) command.CommandText += where;
                // The ORDER BY keeps all rows of one host, partner and user together and sorts the
                // identities in that order.
                command.CommandText += "ORDER BY HOSTID,PARTNERID,USERID";

                dr = command.ExecuteReader();
                while (dr.Read())
                {
                    string hostid = dr["HOSTID"].ToString().Trim();
                    string userid = dr["USERID"].ToString().Trim();
                    string partnerid = dr["PARTNERID"].ToString().Trim();

                    // Rows are grouped by the host, partner and user triple. Two rows for the same
                    // triple with services A and B give one identity with two contracts, and the
                    // identity's own fields come from the first row.
                    EbicsTIdentitySupeaResponse identity = rep.ids.FirstOrDefault(x => x.hostid == hostid && x.partnerid == partnerid && x.userid == userid);
                    if (identity == null)
                    {
                        identity = new EbicsTIdentitySupeaResponse();
                        identity.hostid = hostid;
                        identity.userid = userid;
                        identity.partnerid = partnerid;
                        identity.state = (EbicsState)dr.GetInteger("STATE");
                        identity.identitycode = dr["ALIAS"].ToString().Trim();
                        // INITDATE may be NULL, and then initialized keeps its default.
                        if (!dr.IsDBNull(dr.GetOrdinal("INITDATE"))) identity.initialized = dr.GetDateTime(dr.GetOrdinal("INITDATE"));
                        identity.sig = ReadCertificateInfo(dr, "SIG_CERTIFICATE", "SIG_EXP", "SIG_REG");
                        identity.aut = ReadCertificateInfo(dr, "AUT_CERTIFICATE", "AUT_EXP", "AUT_REG");
                        identity.enc = ReadCertificateInfo(dr, "ENC_CERTIFICATE", "ENC_EXP", "ENC_REG");
                        identity.contracts = new List<EbicsTIdentityContract>();
                        rep.ids.Add(identity);
                    }

                    EbicsTIdentityContract contract = new EbicsTIdentityContract();
                    contract.bankcode = dr["VPNAME"].ToString().Trim();
                    contract.bankname = dr["NOM"].ToString().Trim();
                    contract.servicecode = dr["VXNAME"].ToString().Trim();
                    contract.servicename = dr["LIBELLE"].ToString().Trim();
                    contract.clientcode = dr["VCNAME"].ToString().Trim();
                    contract.clientname = dr["CLINAME"].ToString().Trim();
                    // Every row adds a contract, including the row that created the identity.
                    identity.contracts.Add(contract);
                }
                dr.Close();
                command.Dispose();
                connection.Close();
            }
            return rep;
        }

        /// <summary>
        /// Returns null when the name, expiry and registration date are all NULL. Otherwise it
        /// returns an object with only the non-NULL parts set. For example, a certificate name with
        /// no matching KEYVAULT row gives a name but no dates, because the LEFT JOIN leaves both
        /// dates NULL.
        /// </summary>
        private static EbicsTCertificateInfo ReadCertificateInfo(OleDbDataReader dr, string nameColumn, string expirColumn, string regColumn)
        {
            EbicsTCertificateInfo info = null;
            if (!dr.IsDBNull(dr.GetOrdinal(nameColumn)))
            {
                info = new EbicsTCertificateInfo();
                info.name = dr[nameColumn].ToString().Trim();
            }
            if (!dr.IsDBNull(dr.GetOrdinal(expirColumn)))
            {
                if (info == null) info = new EbicsTCertificateInfo();
                info.expir = dr.GetDateTime(dr.GetOrdinal(expirColumn));
            }
            if (!dr.IsDBNull(dr.GetOrdinal(regColumn)))
            {
                if (info == null) info = new EbicsTCertificateInfo();
                info.reg = dr.GetDateTime(dr.GetOrdinal(regColumn));
            }
            return info;
        }

        [Route("renewebicstid")]
        [HttpPost]
        [ResponseType(typeof(EbicsTIdentitySupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(EbicsTIdentitySupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult RenewEbicsTIdentity(RenewEbicsTIdentitySupeaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);
                RenewEbicsTIdentityAsyncResponse rep = RenewEbicsTIdentity2(oQuery);
                return Ok(rep);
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
        /// Renews an identity's certificate through the SERVERCOMLib Ebics COM object instead of
        /// through OLE DB. It returns a new, empty response object.
        /// </summary>
        private RenewEbicsTIdentityAsyncResponse RenewEbicsTIdentity2(RenewEbicsTIdentitySupeaQuery oQuery)
        {
            RenewEbicsTIdentityAsyncResponse rep = new RenewEbicsTIdentityAsyncResponse();
            UserEntity userEntity = new UserEntity();
            // This Check overload takes no connection, because this method opens no connection of
            // its own.
            userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            SERVERCOMLib.IEbics ebics = new SERVERCOMLib.Ebics();
            // Every property is set before the two calls below, so they act on this tenant, bank,
            // service, client, alias and user. GenNewCert runs before ChangeCntr.
            ebics.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
            ebics.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            ebics.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;
            ebics.EntityName = oQuery.bankcode;
            ebics.ServiceName = oQuery.servicecode;
            ebics.ClientName = oQuery.clientcode;
            ebics.Alias = oQuery.identitycode;
            ebics.UserID = oQuery.userid;
            ebics.GenNewCert(1);
            ebics.ChangeCntr(1);
            return rep;
        }

        [Route("getfilelist")]
        [HttpPost]
        [ResponseType(typeof(List<FileResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<FileResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getFilelist(ComFileSupeaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid) return BadRequest(ModelState);
                List<FileResponse> rep = getFilelist2(oQuery);
                return Ok(rep);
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
        /// Lists file transfer records with their bank, service and client names and
        /// protocol-specific identifiers. Callers whose entity is not '$AA$' see only files allowed
        /// by the holder's rights.
        /// </summary>
        private List<FileResponse> getFilelist2(ComFileSupeaQuery oQuery)
        {
            List<FileResponse> rep = new List<FileResponse>();
            using (OleDbConnection connection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                connection.MyOpen();
                UserEntity userEntity = new UserEntity();
                userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // The '$AA$' comparison ignores case, so "$aa$" also skips the rights join.
                bool isAdminEntity = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);
                bool serverMode = false;
                // Server mode is on when any "mode" condition is either eq "server" or neq
                // "client". Only the first value of each condition is checked, and && binds
                // tighter than || in this test.
                foreach (FilterCondition condition in oQuery.filter)
                {
                    if (!serverMode && condition.field == "mode")
                    {
                        if (condition.op == "eq" && condition.values[0] == "server" || condition.op == "neq" && condition.values[0] == "client")
                            serverMode = true;
                    }
                }

                OleDbCommand command = new OleDbCommand();
                command.Connection = connection;
                command.CommandText = @"SELECT ID_FIC,VPNAMEFIC,E.NOM AS VPLIB,VXNAMEFIC,S.LIBELLE,VCNAMEFIC,C.NOM,TYPE_PTC,MODEFIC,ACCESFIC,
DATETIMECRE,DATETIMEACC,NBRACCACK,NBRACCNAK,NOMFICDEP,NOMFICORG,ALIASFIC,NUMSESSION,NUMREQINT,NUMREQEX,OVPNAMEFIC,I.PARTNERID,I.USERID,I.ORDERID,J.MSGID FROM TRF_FIC F 
INNER JOIN ENTITE E ON RTRIM(E.VPNAME)=F.VPNAMEFIC
INNER JOIN SRVC S ON RTRIM(S.VXNAME)=F.VXNAMEFIC
LEFT OUTER JOIN ENTITE C ON RTRIM(C.VPNAME)=F.VCNAMEFIC
LEFT OUTER JOIN FIDEBICS I ON I.TRF_ID_FIC=F.ID_FIC
LEFT OUTER JOIN FIDSWIFT J ON J.TRF_ID_FIC=F.ID_FIC";
                if (!isAdminEntity)
                {
                    // The rights join matches bank, service, protocol and contract mode. The
                    // client is also matched except in server mode.
                    command.CommandText += " INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=F.VPNAMEFIC AND RTRIM(WE.VXNAME)=F.VXNAMEFIC";
                    if (!serverMode) command.CommandText += " AND RTRIM(WE.VCNAME)=F.VCNAMEFIC";
                    // The rights are those of every user who shares the ID_UTIL of the holder code
                    // passed as the single parameter.
                    command.CommandText += @" AND WE.PROTOCOLE=F.TYPE_PTC AND WE.CONTRACTMODE=F.MODEFIC
AND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME
AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                    command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }

                TRF_FIC_Filter filter = new TRF_FIC_Filter();
                filter.m_language = userEntity.m_language;
                // withWhere is set because this query has no WHERE clause of its own, unlike the
                // identity query.
                filter.withWhere = true;
                string where = DbFilterClause.ToString(oQuery.filter, filter);
                if (where.Length > 0) command.CommandText += where;

                OleDbDataReader dr = command.ExecuteReader();
                while (dr.Read())
                {
                    FileResponse file = new FileResponse();
                    file.id = dr.GetInteger("ID_FIC");
                    file.entitycode = dr["VPNAMEFIC"].ToString().Trim();
                    file.entityname = dr["VPLIB"].ToString().Trim();
                    file.protocolname = (Protocol)dr.GetInteger("TYPE_PTC");
                    file.servicecode = dr["VXNAMEFIC"].ToString().Trim();
                    file.servicename = dr["LIBELLE"].ToString().Trim();
                    file.clientcode = dr["VCNAMEFIC"].ToString().Trim();
                    file.clientname = dr["NOM"].ToString().Trim();
                    // DATETIMECRE is read without a NULL check, while DATETIMEACC is optional and
                    // left at its default when NULL.
                    file.credate = dr.GetDateTime(dr.GetOrdinal("DATETIMECRE"));
                    if (!dr.IsDBNull(dr.GetOrdinal("DATETIMEACC"))) file.lastaccess = dr.GetDateTime(dr.GetOrdinal("DATETIMEACC"));
                    file.ackcount = dr.GetInteger("NBRACCACK");
                    file.nackcount = dr.GetInteger("NBRACCNAK");
                    // Path.GetFileName keeps only the last path part. If it throws on a stored
                    // value, the exception is swallowed and repo stays unset, and the same applies
                    // to filename below.
                    try
                    {
                        file.repo = Path.GetFileName(dr["NOMFICDEP"].ToString().Trim());
                    }
                    catch
                    {
                    }
                    try
                    {
                        file.filename = Path.GetFileName(dr["NOMFICORG"].ToString().Trim());
                    }
                    catch
                    {
                    }
                    file.aliasfic = dr["ALIASFIC"].ToString().Trim();
                    file.session = dr["NUMSESSION"].ToString().Trim();
                    file.req = dr["NUMREQINT"].ToString().Trim();
                    file.externalreference = dr["NUMREQEX"].ToString().Trim();
                    // The EBICS reference is built only when partner, user and order are all
                    // non-empty. For example, "P1", "U1" and "A001" give "P1^U1^A001". SWIFT files
                    // use the message ID, and files of other protocols get no fid.
                    if (file.protocolname == Protocol.Ebics)
                    {
                        string partnerId = dr["PARTNERID"].ToString().Trim();
                        string userId = dr["USERID"].ToString().Trim();
                        string orderId = dr["ORDERID"].ToString().Trim();
                        if (orderId != "" && partnerId != "" && userId != "")
                            file.fid = string.Format("{0}^{1}^{2}", partnerId, userId, orderId);
                    }
                    else if (file.protocolname == Protocol.Swift)
                    {
                        file.fid = dr["MSGID"].ToString().Trim();
                    }
                    file.origin = dr["OVPNAMEFIC"].ToString().Trim();
                    rep.Add(file);
                }
                dr.Close();
                command.Dispose();
                connection.Close();
            }
            return rep;
        }

    }
}
