/*
 * Serves HTTP POST endpoints that read history and audit tables through OLE DB and return them as
 * lists of response objects, plus one that gathers the values offered for their filters. Each
 * public action checks the model, calls a private worker and turns exceptions into status codes.
 * Each worker opens a connection from the "ConnectionString" action argument and runs user.Check
 * with the query's entity, holder and function codes. It then builds SQL text with an optional
 * holder restriction and a DbFilterClause filter and reads the rows into objects. OLE DB
 * placeholders are positional, so parameters are added in the order their "?" appears in the text.
 */
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.Validation;
using System.Data.OleDb;
using System.IO;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {

        //****************************************************

        #region GetTransHst2
        private List<TransHstSupeaResponse> GetTransHst2(TransHstQuery oQuery)
        {
            // Gets one element per row read below; it is returned empty, not null, when no row
            // matches.
            var transSupeaResponse = new List<TransHstSupeaResponse>();
            // The connection string is taken from the action arguments, not from the query object;
            // the using block disposes the connection even if a later read throws.
            using (OleDbConnection conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                conn.MyOpen();

                var user = new UserEntity();
                // Runs before any SQL is built; its m_language is handed to the filter below.
                user.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // getall is true for "$AA$" in any letter case; in that case no holder restriction
                // is appended and every transfer row is eligible.
                bool getall = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                var oCmd = new OleDbCommand();
                oCmd.Connection = conn;
                // The LEFT OUTER JOIN keeps transfers whose entity has no ENTITE row; ENTITYNAME
                // is then DBNull and reads as an empty string below. ENTITE.VPNAME is
                // right-trimmed so padded codes still compare equal.
                var sql = "SELECT HSTTRSID,TYPE,DATETIME,TR.VPNAME,E.NOM AS ENTITYNAME,VUNAME,VTNAME,FUNCNAME,DESCTRN,PTCLIBRC,SECLIBRC,NOMDOM,TYPE_PTC,NUMREQINT,NUMSESS \r\nFROM HST_TRS TR LEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)";
                // withWhere follows getall: it is true exactly when the holder WHERE clause below
                // is not appended.
                var filter = new HST_TRS_Filter { m_language = user.m_language, withWhere = getall };
                // The filter text is computed before the holder clause is added but appended after
                // it, giving base query, holder WHERE, filter, ORDER BY.
                var filterSql = DbFilterClause.ToString(oQuery.filter, filter);
                if (!getall)
                {
                    // Keeps transfers whose entity is linked in UTILS to any user that shares, in
                    // IUT, the ID_UTIL of the holder code bound next.
                    sql += " WHERE TR.VPNAME IN (SELECT RTRIM(VPNAME) FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))";
                    // This is the only placeholder in this query; the holder code is bound as an
                    // 8-length VarChar.
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                if (filterSql.Length > 0)
                {
                    sql += filterSql;
                }

                // Rows come newest first.
                oCmd.CommandText = $"{sql} ORDER BY DATETIME DESC";
                var dr = oCmd.ExecuteReader();

                while (dr.Read())
                {
                    var transItem = new TransHstSupeaResponse();
                    transItem.id = dr.GetInteger("HSTTRSID");
                    // TYPE and TYPE_PTC are cast straight to enums, so numbers the enums do not
                    // define pass through unchanged.
                    transItem.type = (HstType)dr.GetInteger("TYPE");
                    transItem.date = dr.GetDateTime(dr.GetOrdinal("DATETIME"));
                    // Each text column is trimmed; a DBNull value becomes an empty string through
                    // ToString.
                    transItem.tabentitycode = dr["VPNAME"].ToString().Trim();
                    transItem.entityname = dr["ENTITYNAME"].ToString().Trim();
                    transItem.user = dr["VUNAME"].ToString().Trim();
                    transItem.trnname = dr["VTNAME"].ToString().Trim();
                    transItem.fncname = dr["FUNCNAME"].ToString().Trim();
                    transItem.description = dr["DESCTRN"].ToString().Trim();
                    // PTCLIBRC goes to usrreturncode and SECLIBRC to admreturncode further down,
                    // not in select order.
                    transItem.usrreturncode = dr["PTCLIBRC"].ToString().Trim();
                    transItem.domain = dr["NOMDOM"].ToString().Trim();
                    transItem.protocolname = (TrnProtocol)dr.GetInteger("TYPE_PTC");
                    transItem.internalref = dr["NUMREQINT"].ToString().Trim();
                    transItem.sessionref = dr["NUMSESS"].ToString().Trim();
                    transItem.admreturncode = dr["SECLIBRC"].ToString().Trim();

                    transSupeaResponse.Add(transItem);
                }

                // On the normal path reader, command and connection are closed here; if something
                // throws first, only the using block's disposal of the connection runs.
                dr.Close();
                oCmd.Dispose();
                conn.Close();

            }
            return transSupeaResponse;
        }
        #endregion


        //****************************************************

        #region ComHst2
        [ResponseType(typeof(List<ComHstSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ComHstSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getcomhst")]
        [HttpPost]
        public IHttpActionResult getcomhst(ComHstSupeaQuery oQuery)
        {
            // ForbiddenException maps to 403, UnauthorizedAccessException to 401, and any other
            // exception to 400 with its message text.
            try
            {
                // A model that fails validation returns 400 with the model state before any
                // database work.
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                var comhstSupeaResponse = getcomhst2(oQuery);

                return Ok(comhstSupeaResponse);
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
        /// The mode flags pick one of three SELECT shapes, and the row mapping reads only the
        /// columns that shape selects; the two must change together, or reading a column that is
        /// not selected throws.
        /// </summary>
        private List<ComHstSupeaResponse> getcomhst2(ComHstSupeaQuery oQuery)
        {
            var HstComSupeaResponse = new List<ComHstSupeaResponse>();

            using (OleDbConnection conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                conn.MyOpen();

                var user = new UserEntity();
                user.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // getall is true for "$AA$" in any letter case and then leaves out the rights join
                // below.
                bool getall = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                // Mode detection
                bool isServ = false;
                bool isSend = false;
                // Scans every filter condition; each flag is set at most once and never cleared. A
                // matching field whose values list is empty throws here, which the endpoint
                // returns as 400. Since && binds tighter than ||, each test reads as (eq and
                // value) or (neq and value).
                foreach (var c in oQuery.filter)
                {
                    if (!isServ && c.field == "mode")
                    {
                        // Example: mode eq "server" or mode neq "client" sets isServ; mode eq
                        // "client" sets nothing and leaves the default shape.
                        if (c.op == "eq" && c.values[0] == "server" || c.op == "neq" && c.values[0] == "client")
                        {
                            isServ = true;
                        }
                    }
                    if (!isSend && c.field == "dir")
                    {
                        // Example: dir eq "recv" or dir neq "send" sets isSend; dir eq "send" sets
                        // nothing.
                        if (c.op == "eq" && c.values[0] == "recv" || c.op == "neq" && c.values[0] == "send")
                        {
                            isSend = true;
                        }
                    }
                }

                var oCmd = new OleDbCommand();
                oCmd.Connection = conn;
                // isServ takes precedence over isSend. The server shape selects no client columns,
                // the isSend shape adds the client entity and the HST_RCP campaign name, and the
                // remaining shape adds ORDERID and REQEXTMSG as SNL. DISTINCT drops rows repeated
                // by the joins.
                var sql =
                    isServ ? "SELECT DISTINCT HSTID,IDFICVFS,TR.TYPE,DATETIME,TR.VPNAME,E.NOM AS ENTITYNAME,TR.TYPE_PTC,VFNAME,S.LIBELLE,PTCLIBRC,SECLIBRC,TR.NUMREQEX,F.NOMFICORG FROM HST_TRF TR\r\nLEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)\r\nLEFT OUTER JOIN SRVC S ON TR.VFNAME=RTRIM(S.VXNAME)\r\nLEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=TR.IDFICVFS"
                    : isSend ? "SELECT DISTINCT HSTID,IDFICVFS,TR.TYPE,DATETIME,TR.VPNAME,E.NOM AS ENTITYNAME,TR.TYPE_PTC,VFNAME,S.LIBELLE,TR.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,TR.NUMREQEX,F.NOMFICORG,R.CAMPAIGNNAME FROM HST_TRF TR\r\nLEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)\r\nLEFT OUTER JOIN ENTITE C ON TR.VCNAME=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON TR.VFNAME=RTRIM(S.VXNAME)\r\nLEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=TR.IDFICVFS\r\nLEFT OUTER JOIN HST_RCP R on TR.NUMREQEX=R.CAMPAIGNRQST"
                    : "SELECT DISTINCT HSTID,IDFICVFS,TR.TYPE,DATETIME,TR.VPNAME,E.NOM AS ENTITYNAME,TR.TYPE_PTC,VFNAME,S.LIBELLE,TR.VCNAME,C.NOM AS CLIENTNAME,PTCLIBRC,SECLIBRC,TR.NUMREQEX,F.NOMFICORG,TR.ORDERID,REQEXTMSG as SNL FROM HST_TRF TR\r\nLEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)\r\nLEFT OUTER JOIN ENTITE C ON TR.VCNAME=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON TR.VFNAME=RTRIM(S.VXNAME)\r\nLEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=TR.IDFICVFS\r\nLEFT OUTER JOIN BSNTENVID_HISTO W ON W.REQHST=TR.NUMREQINT";
                if (!getall)
                {
                    // The restriction is a join, not a WHERE: a transfer is kept only if
                    // WMRIGHTENTITY holds a right for its entity and service.
                    sql += " INNER JOIN WMRIGHTENTITY WE ON RTRIM(WE.VPNAME)=TR.VPNAME AND RTRIM(WE.VXNAME)=TR.VFNAME";
                    if (!isServ)
                    {
                        // Client code is matched as well, except in server mode, whose shape
                        // selects no client columns.
                        sql += " AND WE.VCNAME=TR.VCNAME";
                    }
                    // The right must also match protocol and contract mode, and its WMREID must be
                    // granted in WMRIGHTUSER to a user sharing the holder's ID_UTIL; the single
                    // "?" is bound next.
                    sql += " AND WE.PROTOCOLE=TR.TYPE_PTC AND WE.CONTRACTMODE=TR.MODETRF\r\nAND WE.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME=UTILS.VUNAME\r\nAND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?)))";
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                // withWhere is always true here because the holder restriction above adds no
                // WHERE.
                var filter = new HST_TRF_Filter { m_language = user.m_language, withWhere = true };
                var filterSql = DbFilterClause.ToString(oQuery.filter, filter);
                if (filterSql.Length > 0)
                {
                    sql += filterSql;
                }

                // Rows come newest first.
                oCmd.CommandText = $"{sql} ORDER BY DATETIME DESC";
                var dr = oCmd.ExecuteReader();

                while (dr.Read())
                {
                    var ComItem = new ComHstSupeaResponse();
                    // HSTID is read as trimmed text, unlike the integer id of transaction history.
                    ComItem.id = dr["HSTID"].ToString().Trim();
                    ComItem.fileid = dr.GetInteger("IDFICVFS");
                    ComItem.type = (HstType)dr.GetInteger("TYPE");
                    ComItem.externalreference = dr["NUMREQEX"].ToString().Trim();
                    ComItem.date = dr.GetDateTime(dr.GetOrdinal("DATETIME"));
                    ComItem.entitycode = dr["VPNAME"].ToString().Trim();
                    ComItem.entityname = dr["ENTITYNAME"].ToString().Trim();
                    ComItem.protocolname = (Protocol)dr.GetInteger("TYPE_PTC");
                    ComItem.servicecode = dr["VFNAME"].ToString().Trim();
                    ComItem.servicename = dr["LIBELLE"].ToString().Trim();
                    // Branches in the same order as the SQL choice: server rows leave client
                    // fields unset, isSend rows get the campaign, and the others get message id
                    // and SNL.
                    if (!isServ)
                    {
                        ComItem.clientcode = dr["VCNAME"].ToString().Trim();
                        ComItem.clientname = dr["CLIENTNAME"].ToString().Trim();
                        if (!isSend)
                        {
                            ComItem.msgid = dr["ORDERID"].ToString().Trim();
                            ComItem.snl = dr["SNL"].ToString().Trim();
                        }
                        else
                        {
                            ComItem.campaign = dr["CAMPAIGNNAME"].ToString().Trim();
                        }
                    }
                    // The error text is built by HST_TRF_Filter from the current reader row.
                    ComItem.error = HST_TRF_Filter.GetFormattedError(dr);
                    // Path.GetFileName keeps the part after the last directory separator, so
                    // "dir\\a.txt" gives "a.txt"; an empty NOMFICORG gives an empty name.
                    ComItem.filename = Path.GetFileName(dr["NOMFICORG"].ToString().Trim());

                    HstComSupeaResponse.Add(ComItem);
                }

                dr.Close();
                oCmd.Dispose();
                conn.Close();

            }
            return HstComSupeaResponse;
        }
        #endregion

        //****************************************************

        #region AuditLog
        [ResponseType(typeof(AuditLogSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(AuditLogSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getauditlog")]
        [HttpPost]
        public IHttpActionResult GetAuditLog(AuditLogQuery oQuery)
        {
            // Same mapping as the other endpoints: 403, 401, or 400 with the exception message.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                var hstSupeaResponse = GetAuditLog2(oQuery);

                return Ok(hstSupeaResponse);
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
        /// Reads EVENT with no holder restriction: getall is not computed here, so apart from
        /// user.Check only the filter limits the rows.
        /// </summary>
        private List<AuditLogSupeaResponse> GetAuditLog2(AuditLogQuery oQuery)
        {
            var HstSupeaResponse = new List<AuditLogSupeaResponse>();

            using (OleDbConnection conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                conn.MyOpen();

                var user = new UserEntity();
                user.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                var oCmd = new OleDbCommand();
                oCmd.Connection = conn;
                var sql = "SELECT AUDITID,DATETIME_EVT,TYPE_EVT,NOMDOM,NOMMODULE,NOMUTILISATEUR,LIBELLE1,LIBELLE2,LIBELLE3,LIBELLE4 FROM EVENT";
                // withWhere is true because the base query has no WHERE of its own.
                var filter = new EVENT_Filter { m_language = user.m_language, withWhere = true };
                var filterSql = DbFilterClause.ToString(oQuery.filter, filter);
                if (filterSql.Length > 0)
                {
                    sql += filterSql;
                }

                // Newest events first, by event time.
                oCmd.CommandText = $"{sql} ORDER BY DATETIME_EVT DESC";
                var dr = oCmd.ExecuteReader();

                while (dr.Read())
                {
                    var auditSupeaItem = new AuditLogSupeaResponse();
                    auditSupeaItem.id = dr.GetInteger("AUDITID");
                    auditSupeaItem.date = dr.GetDateTime(dr.GetOrdinal("DATETIME_EVT"));
                    // TYPE_EVT is cast to the same HstType used for transaction history.
                    auditSupeaItem.type = (HstType)dr.GetInteger("TYPE_EVT");
                    auditSupeaItem.domain = dr["NOMDOM"].ToString().Trim();
                    auditSupeaItem.module = dr["NOMMODULE"].ToString().Trim();
                    auditSupeaItem.user = dr["NOMUTILISATEUR"].ToString().Trim();
                    // The detail text is built by EVENT_Filter from the current reader row.
                    auditSupeaItem.detail = EVENT_Filter.GetFormattedLabel(dr);

                    HstSupeaResponse.Add(auditSupeaItem);
                }

                dr.Close();
                oCmd.Dispose();
                conn.Close();

            }
            return HstSupeaResponse;
        }
        #endregion

        //****************************************************

        #region FilterValues
        [ResponseType(typeof(FilterValuesSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(FilterValuesSupeaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getfiltervalues")]
        [HttpPost]
        public IHttpActionResult GetFilterValues(FilterValuesSupeaQuery oQuery)
        {
            // Same mapping as the other endpoints: 403, 401, or 400 with the exception message.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                var FilterValuesResp = GetFilterValues2(oQuery);

                return Ok(FilterValuesResp);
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
        /// Runs a series of queries on one command and connection, reading each one fully before
        /// the next, and clears parameters between them. The results fill the response lists.
        /// </summary>
        private FilterValuesSupeaResponse GetFilterValues2(FilterValuesSupeaQuery oQuery)
        {
            // Every list is created up front, so each is present and empty when its query returns
            // no rows.
            FilterValuesSupeaResponse oSupeaResponse = new FilterValuesSupeaResponse();
            oSupeaResponse.entities = new List<codeName>();
            oSupeaResponse.entitytable = new List<codeName>();
            oSupeaResponse.services = new List<codeName>();
            oSupeaResponse.clients = new List<codeName>();
            oSupeaResponse.functions = new List<codeName>();
            oSupeaResponse.tranname = new List<codeName>();
            oSupeaResponse.users = new List<codeName>();
            oSupeaResponse.alias = new List<codeName>();
            oSupeaResponse.domains = new List<codeName>();
            oSupeaResponse.protocols = new List<Protocol>();
            oSupeaResponse.secprots = new List<ComSecurityProtocol>();
            oSupeaResponse.modules = new List<string>();

            using (OleDbConnection conn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                conn.MyOpen();

                var user = new UserEntity();
                user.Check(ActionContext, conn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                bool getall = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                var oCmd = new OleDbCommand();
                oCmd.Connection = conn;
                // Example: m_language 1033 gives 2 and 1034 gives 3; any other value keeps 1. The
                // result is used as NUMLANG for transaction names.
                int tableLanguage = 1;
                switch (user.m_language)
                {
                    case 1033: tableLanguage = 2; break;
                    case 1034: tableLanguage = 3; break;
                }

                // Select Services / Clients / Entities
                string sWhere = String.Empty;
                // In Sign mode rows come from AUTACK_MD, restricted to the holder when not getall;
                // otherwise from WMCONTRACT, filtered by contract mode only.
                if (oQuery.typesv == SuperVisionType.Sign)
                {
                    if (!getall)
                    {
                        // Two placeholders, one for the entity side and one for the client side;
                        // both are bound to the same holder code in that order.
                        sWhere = " WHERE A.VPNAME IN(SELECT VPNAME FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))\r\nOR A.VCNAME IN(SELECT VPNAME FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))";
                        oCmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                        oCmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                    }
                }
                else
                {
                    if (oQuery.hstmode == HstMode.Client)
                    {
                        // Client mode keeps CONTRACTMODE 0 and drops rows whose VCNAME is '$AA$';
                        // other modes keep CONTRACTMODE 1 with TYPE_SERVICE 0. The text needs no
                        // leading space because it follows a line break.
                        sWhere = "WHERE CONTRACTMODE=0 AND VCNAME<>'$AA$'";
                    }
                    else sWhere = "WHERE CONTRACTMODE=1 AND TYPE_SERVICE=0";
                }
                if (oQuery.typesv == SuperVisionType.Sign)
                {
                    // Only this shape selects AUTACK and SIGN_INTERNE, which are read below only
                    // in Sign mode.
                    oCmd.CommandText = $"SELECT A.VPNAME,E.NOM,A.VXNAME,S.LIBELLE,VCNAME,PROTOCOLE,C.NOM AS CLINAME,AUTACK,SIGN_INTERNE FROM AUTACK_MD A \r\nLEFT OUTER JOIN ENTITE E ON A.VPNAME=E.VPNAME \r\nLEFT OUTER JOIN SRVC S ON A.VXNAME=S.VXNAME \r\nLEFT OUTER JOIN ENTITE C ON C.VPNAME=A.VCNAME\r\n{sWhere} ORDER BY A.VPNAME,A.VXNAME,VCNAME";
                }
                else
                {
                    // The inner joins drop contracts with no ENTITE, SRVC or INFSFIC match; only
                    // the client side is a left join.
                    oCmd.CommandText = $"SELECT A.VPNAME,B.NOM,A.VXNAME,S.LIBELLE,VCNAME,PROTOCOLE,E.NOM AS CLINAME FROM WMCONTRACT A\r\nINNER JOIN ENTITE B ON B.VPNAME=A.VPNAME\r\nINNER JOIN SRVC S ON S.VXNAME=A.VXNAME\r\nINNER JOIN INFSFIC I ON I.VXNAME=A.VXNAME\r\nLEFT OUTER JOIN ENTITE E ON E.VPNAME=A.VCNAME\r\n{sWhere} ORDER BY A.VPNAME,A.VXNAME,VCNAME";
                }
                var dr = oCmd.ExecuteReader();
                // Each row adds its entity, service, client if any, and protocol, each only if not
                // yet listed. Any is a linear scan, so the first name seen for an id wins, and
                // lists keep the VPNAME, VXNAME, VCNAME sort order of first appearance.
                while (dr.Read())
                {
                    var entity = new codeName();
                    entity.id = dr["VPNAME"].ToString().Trim();
                    if (!oSupeaResponse.entities.Any(item => item.id == entity.id))
                    {
                        entity.name = dr["NOM"].ToString().Trim();
                        oSupeaResponse.entities.Add(entity);
                    }

                    var service = new codeName();
                    service.id = dr["VXNAME"].ToString().Trim();
                    if (!oSupeaResponse.services.Any(item => item.id == service.id))
                    {
                        service.name = dr["LIBELLE"].ToString().Trim();
                        oSupeaResponse.services.Add(service);
                    }

                    // Rows with an empty client code, DBNull included, add no client.
                    if (dr["VCNAME"].ToString().Trim() != "")
                    {

                        var client = new codeName();
                        client.id = dr["VCNAME"].ToString().Trim();
                        if (!oSupeaResponse.clients.Any(item => item.id == client.id))
                        {
                            string clientname = dr["CLINAME"].ToString().Trim();
                            // Example: client "C1" with an empty CLINAME is listed as "C1" with
                            // name "C1".
                            client.name = clientname != "" ? clientname : client.id;
                            oSupeaResponse.clients.Add(client);
                        }
                    }

                    var protocol = (Protocol)dr.GetInteger("PROTOCOLE");
                    // Each protocol number is listed once, in order of first appearance.
                    if (!oSupeaResponse.protocols.Any(item => item == protocol))
                    {
                        oSupeaResponse.protocols.Add((Protocol)dr.GetInteger("PROTOCOLE"));
                    }

                    if (oQuery.typesv == SuperVisionType.Sign)
                    {
                        var secprot = (ComSecurityProtocol)dr.GetInteger("AUTACK");
                        // None is skipped; both columns feed the same list, so a value found in
                        // either appears once.
                        if (secprot != ComSecurityProtocol.None && !oSupeaResponse.secprots.Any(item => item == secprot))
                        {
                            oSupeaResponse.secprots.Add(secprot);
                        }
                        secprot = (ComSecurityProtocol)dr.GetInteger("SIGN_INTERNE");
                        if (secprot != ComSecurityProtocol.None && !oSupeaResponse.secprots.Any(item => item == secprot))
                        {
                            oSupeaResponse.secprots.Add(secprot);
                        }
                    }
                }
                dr.Close();

                // The Sign query may have left two parameters bound; clearing keeps each later
                // command's parameters matched to its own placeholders.
                oCmd.Parameters.Clear();
                // Select table entity
                oCmd.CommandText = $"SELECT DISTINCT VPNAME,NOM FROM ENTITE";
                // Without getall, entities are limited to those linked to users sharing the
                // holder's ID_UTIL, as in transaction history.
                if (!getall)
                {
                    oCmd.CommandText += " WHERE VPNAME IN (SELECT VPNAME FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))";
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                oCmd.CommandText += " ORDER BY VPNAME";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    var entity = new codeName();
                    entity.id = dr["VPNAME"].ToString().Trim();
                    entity.name = dr["NOM"].ToString().Trim();
                    oSupeaResponse.entitytable.Add(entity);
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select Modules
                oCmd.CommandText = $"SELECT DISTINCT NOMMODULE FROM EVENT ORDER BY NOMMODULE";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    oSupeaResponse.modules.Add(dr["NOMMODULE"].ToString().Trim());
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select functions
                oCmd.CommandText = $"SELECT DISTINCT FNNAME,LIBFN FROM FNTRSW ORDER BY FNNAME";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    string tMC = dr["FNNAME"].ToString().Trim();
                    // Example: function "F1" with label "L" gives name "F1 - L".
                    string tLI = $"{tMC} - {dr["LIBFN"].ToString().Trim()}";
                    var Fca = new codeName();
                    Fca.id = tMC;
                    Fca.name = tLI;
                    oSupeaResponse.functions.Add(Fca);
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select tranname
                oCmd.CommandText = $"SELECT DISTINCT NUMLANG,VXNAME,TEXTCOURTP FROM PSSRVC WHERE NUMLANG={ tableLanguage } ORDER BY NUMLANG,VXNAME";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    string tMC = dr["VXNAME"].ToString().Trim();
                    string tLI = $"{tMC} - {dr["TEXTCOURTP"].ToString().Trim()}";

                    var Fca = new codeName();
                    Fca.id = tMC;
                    Fca.name = tLI;
                    oSupeaResponse.tranname.Add(Fca);
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select users
                oCmd.CommandText = $"SELECT DISTINCT A.VUNAME,NOM_UTIL,PRENOM_UTIL FROM IUT A, UTILS B\r\nWHERE A.VUNAME=B.VUNAME";
                // Without getall, users are limited to those whose VPNAME is among the holder's
                // entities.
                if (!getall)
                {
                    oCmd.CommandText += " AND VPNAME IN (SELECT VPNAME FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))";
                    oCmd.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                }
                oCmd.CommandText += " ORDER BY NOM_UTIL,PRENOM_UTIL";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    string tMC = dr["VUNAME"].ToString().Trim();
                    string tIU = dr["NOM_UTIL"].ToString().Trim();     // iu stands for identite utilisateur
                    string tIP = dr["PRENOM_UTIL"].ToString().Trim();
                    string tLI = String.Empty;
                    // Example: code "U1", last name "N", first name "P" gives "U1 - N P"; if the
                    // last name equals the code, it gives "U1 - P".
                    if (tMC != tIU)
                    {
                        tLI = $"{tMC} - {tIU} {tIP}";
                    }
                    else
                    {
                        tLI = $"{tMC} - {tIP}";
                    }

                    var Fca = new codeName();
                    Fca.id = tMC;
                    Fca.name = tLI;
                    oSupeaResponse.users.Add(Fca);
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select alias
                oCmd.CommandText = $"SELECT DISTINCT ALIASNTF,ALIASLIBELLE FROM LIEN_NTF ORDER BY ALIASNTF";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    string tMC = dr["ALIASNTF"].ToString().Trim();
                    string tLI = dr["ALIASLIBELLE"].ToString().Trim();
                    string tAL = String.Empty;
                    // Example: alias "A1" with label "Lb" gives "A1 - Lb"; a label equal to the
                    // alias gives just "A1".
                    if (tMC != tLI)
                    {
                        tAL = $"{tMC} - {tLI}";
                    }
                    else
                    {
                        tAL = tMC;
                    }

                    var Fca = new codeName();
                    Fca.id = tMC;
                    Fca.name = tAL;
                    oSupeaResponse.alias.Add(Fca);
                }
                dr.Close();

                oCmd.Parameters.Clear();
                // Select hosts
                oCmd.CommandText = $"SELECT DISTINCT NOMMACHINE FROM COMPOTREE ORDER BY NOMMACHINE";
                dr = oCmd.ExecuteReader();
                while (dr.Read())
                {
                    string tMC = dr["NOMMACHINE"].ToString().Trim();
                    // The id is upper-cased while the name keeps its stored case; DISTINCT
                    // compares the stored text, so names that differ only in case give separate
                    // entries with the same id.
                    string tMA = tMC.ToUpper();
                    string tLI = tMC;

                    var Fca = new codeName();
                    Fca.id = tMA;
                    Fca.name = tLI;
                    oSupeaResponse.domains.Add(Fca);
                }
                dr.Close();

                oCmd.Dispose();
                conn.Close();

            }

            // Called after this connection is closed, with the filled response object.
            GetCampaignList(oSupeaResponse);

            return oSupeaResponse;

        }
        #endregion
    }
}
