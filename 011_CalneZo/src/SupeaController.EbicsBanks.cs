/*
 * Serves the bank endpoints of the supervision API and holds the database steps used to save a
 * bank's EBICS setup. The two list actions hand off to workers that open an OleDb connection from
 * the ConnectionString action argument, run the user check, then read rows into response objects.
 * The write helpers each take one OleDbCommand that the caller shares between them, set new text
 * and execute it. Because OleDb binds "?" placeholders by position, the order of Parameters.Add
 * calls must follow the placeholders. The rows they write are tied together by VPNAME, NETNAME and
 * an ALIAS equal to the bank code, which are the keys the list query joins on.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;
using System.ComponentModel.DataAnnotations;
using Sage.Eb;

namespace CalneZo
{
    /// <summary>
    /// External partner bank controller for extended supervision
    /// </summary>
    public partial class SupeaController : ApiController
    {
        /// <summary>
        /// Return the list of banks
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("getebicsbanklist")]
        [HttpPost]
        [ResponseType(typeof(List<EbicsBankSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<EbicsBankSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetEbicsBankList(EbicsBankSupeaQuery oQuery)
        {
            // An invalid model returns 400 with the model state. Exceptions from the worker are
            // mapped as follows: ForbiddenException becomes 403, UnauthorizedAccessException
            // becomes 401, and any other exception becomes 400 carrying only its message.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                var oResp = GetEbicsBankList2(oQuery);
                return Ok(oResp);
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

        List<EbicsBankSupeaResponse> GetEbicsBankList2(EbicsBankSupeaQuery oQuery)
        {
            List<EbicsBankSupeaResponse> oList = new List<EbicsBankSupeaResponse>();
            // The connection string comes from the action arguments under the key
            // ConnectionString. If that key is missing, the indexer throws, and the action turns
            // the exception into a 400.
            using (OleDbConnection cnxp5 = new OleDbConnection((string)ActionContext.ActionArguments["ConnectionString"]))
            {
                cnxp5.MyOpen();

                UserEntity user = new UserEntity();
                // The user check runs on the same open connection before any bank data is read,
                // using the entity, holder and function codes from the query.
                user.Check(ActionContext, cnxp5, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // DISTINCT merges rows that match on every selected column, because the bank is
                // joined to each of its services. Services of one bank with different URLs or host
                // IDs still give separate entries. Only entities in the BANQUES folder with
                // TYPE_PARTENAIRE 1 are listed, and only those that have a '$AA$' service, a link,
                // a TCPIP row and a SIGN_ENT row.
                string sSql = "SELECT DISTINCT E.VPNAME,E.NOM,E.VALIDITE_CONTRAT,S.IDBIC,D.HOSTID,\r\n" +
                              "CASE WHEN M.URL IS NULL THEN\r\n" +
                              "CASE WHEN T.SECCHANNEL=1 AND T.NOM_SERVICE='443' THEN CONCAT('https://',T.NOM_HOST)\r\nELSE " +
                              "CASE WHEN T.SECCHANNEL=1 AND T.NOM_SERVICE<>'443' THEN CONCAT(CONCAT(CONCAT('https://',T.NOM_HOST),':'),T.NOM_SERVICE)\r\nELSE " +
                              "CASE WHEN T.SECCHANNEL=0 AND T.NOM_SERVICE='80' THEN CONCAT('http://',T.NOM_HOST)\r\nELSE " +
                              "CONCAT(CONCAT(CONCAT('http://',T.NOM_HOST),':'),T.NOM_SERVICE) END END END\r\nELSE " +
                              "CASE WHEN { fn LOCATE('https://',M.URL)}=0 AND { fn LOCATE('http://',M.URL)}=0 THEN\r\n" +
                              "CASE WHEN T.SECCHANNEL=1 AND T.NOM_SERVICE='443' THEN CONCAT(CONCAT('https://',T.NOM_HOST),M.URL)\r\nELSE " +
                              "CASE WHEN T.SECCHANNEL=1 AND T.NOM_SERVICE<>'443' THEN CONCAT(CONCAT(CONCAT(CONCAT('https://',T.NOM_HOST),':'),T.NOM_SERVICE),M.URL)\r\nELSE " +
                              "CASE WHEN T.SECCHANNEL=0 AND T.NOM_SERVICE='80' THEN CONCAT(CONCAT('http://',T.NOM_HOST),M.URL)\r\nELSE " +
                              "CONCAT(CONCAT(CONCAT(CONCAT('http://',T.NOM_HOST),':'),T.NOM_SERVICE),M.URL) END END END\r\n" +
                              "ELSE M.URL END END URL,D.PROTOV\r\n" +
                              "FROM ENTITE E\r\n" +
                              "INNER JOIN EBICSMD M ON E.VPNAME=M.VPNAME AND M.VCNAME='$AA$'\r\n" +
                              "INNER JOIN EBICSUSERS_DEM D ON M.VPNAME=D.VPNAME AND M.ALIAS=D.ALIAS\r\n" +
                              "INNER JOIN LIEN_NTW ON M.NET_NAME=LIEN_NTW.NETNAME AND M.VPNAME=LIEN_NTW.VPNAME\r\n" +
                              "INNER JOIN TCPIP T ON M.VPNAME=T.VPNAME AND M.NET_NAME=T.NETNAME\r\n" +
                              "INNER JOIN GRP_ENT G ON E.NUM_FOLDER=G.NUM_FOLDER\r\n" +
                              "INNER JOIN SIGN_ENT S ON S.VPNAME=E.VPNAME\r\n" +
                              "WHERE G.FOLDER='BANQUES' AND TYPE_PARTENAIRE=1";

                EbicsBankList_Filter filter = new EbicsBankList_Filter();
                // A non-empty filter clause is appended straight after the fixed WHERE conditions
                // and before ORDER BY.
                string sWhere = DbFilterClause.ToString(oQuery.filter, filter);
                if (sWhere.Length > 0)
                {
                    sSql += sWhere;
                }

                sSql += " ORDER BY NOM";

                using (OleDbCommand cmd = new OleDbCommand())
                {
                    cmd.Connection = cnxp5;
                    cmd.CommandText = sSql;

                    using (OleDbDataReader reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            EbicsBankSupeaResponse oBank = new EbicsBankSupeaResponse();
                            oBank.code = reader["VPNAME"].ToString().Trim();
                            oBank.label = reader["NOM"].ToString().Trim();
                            // A bank counts as suspended when VALIDITE_CONTRAT is 1. InsertEntity
                            // writes this column with the same meaning.
                            oBank.suspended = reader.GetInteger("VALIDITE_CONTRAT") == 1;
                            oBank.biccode = reader["IDBIC"].ToString().Trim();
                            oBank.hostid = reader["HOSTID"].ToString().Trim();
                            oBank.url = reader["URL"].ToString().Trim();

                            string sVersion = reader["PROTOV"].ToString().Trim();
                            // Protocol codes map to versions: H003 to v24, H004 to v25 and H005 to
                            // v30. Any other value, including an empty one, falls back to v24.
                            oBank.version = sVersion == "H003" ? EbicsVersion.v24 : sVersion == "H005" ? EbicsVersion.v30 : sVersion == "H004" ? EbicsVersion.v25 : EbicsVersion.v24;

                            oList.Add(oBank);
                        }
                        reader.Close();
                    }
                }
                cnxp5.Close();
            }
            return oList;
        }

        /// <summary>
        /// Return the list of services for a bank
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("getebicsbanksvclist")]
        [HttpPost]
        [ResponseType(typeof(List<EbicsBankSvcSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<EbicsBankSvcSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetEbicsBankSvcList(EbicsBankSvcSupeaQuery oQuery)
        {
            // Same validation and exception-to-status mapping as the bank list action.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                var oResp = GetEbicsBankSvcList2(oQuery);
                return Ok(oResp);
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

        List<EbicsBankSvcSupeaResponse> GetEbicsBankSvcList2(EbicsBankSvcSupeaQuery oQuery)
        {
            List<EbicsBankSvcSupeaResponse> oList = new List<EbicsBankSvcSupeaResponse>();
            using (OleDbConnection cnxp5 = new OleDbConnection((string)ActionContext.ActionArguments["ConnectionString"]))
            {
                cnxp5.MyOpen();

                UserEntity user = new UserEntity();
                user.Check(ActionContext, cnxp5, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // Only services with VCNAME '$AA$' are returned. This is the value the insert
                // helpers write, so the list shows what they create.
                string sSql = "SELECT E.VXNAME,S.LIBELLE,E.DATE_DEBUT_VALID,E.DATE_FIN_VALID,E.OPPOSITION_SERVICE\r\nFROM EBICSMD E INNER JOIN SRVC S ON S.VXNAME=E.VXNAME WHERE E.VPNAME=? AND E.VCNAME='$AA$'";

                using (OleDbCommand cmd = new OleDbCommand())
                {
                    cmd.Connection = cnxp5;
                    cmd.CommandText = sSql;
                    // The bank code is bound as an 8-character Char parameter, the same size the
                    // other statements use for VPNAME.
                    cmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;

                    using (OleDbDataReader reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            EbicsBankSvcSupeaResponse oBankSvc = new EbicsBankSvcSupeaResponse();
                            oBankSvc.code = reader["VXNAME"].ToString().Trim();
                            oBankSvc.label = reader["LIBELLE"].ToString().Trim();
                            // GetDateTime throws on a null column. A service row with no start or
                            // end date therefore fails the whole request, which becomes a 400.
                            oBankSvc.start = reader.GetDateTime(reader.GetOrdinal("DATE_DEBUT_VALID"));
                            oBankSvc.end = reader.GetDateTime(reader.GetOrdinal("DATE_FIN_VALID"));
                            oBankSvc.suspended = reader.GetInteger("OPPOSITION_SERVICE") == 1;

                            oList.Add(oBankSvc);
                        }
                        reader.Close();
                    }
                }
                cnxp5.Close();
            }
            return oList;
        }

        /// <summary>
        /// Creates or updates a bank and its ebics services
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("saveebicsbank")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult SaveEbicsBank(SaveEbicsBankSupeaQuery oQuery)
        {
            // Same mapping as the other actions. On success, Ok() is returned with no payload.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                SaveEbicsBank2(oQuery);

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
        /// Creates or updates the bank's ENTITE and SIGN_ENT rows and returns whether the ENTITE
        /// row existed before the call. The BIC uniqueness check runs first, so a clash throws
        /// before anything is written.
        /// </summary>
        bool InsertEntity(ref OleDbCommand command, SaveEbicsBankSupeaQuery oQuery)
        {
            bool bBICCodeExist = false;
            bool bMustUpdateName = false;
            bool bMustUpdateBic = false;
            bool bMustUpdateSuspended = false;

            // Parameters are added here without being cleared first. The command must therefore
            // arrive empty, or earlier parameters would take the first placeholder positions.
            command.CommandText = "SELECT count(*) FROM SIGN_ENT WHERE IDBIC=? AND VPNAME<>?";
            command.Parameters.Add("?", OleDbType.VarChar, 11).Value = oQuery.biccode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;

            var oReader = command.ExecuteReader();
            // Counts other banks using the same BIC. The bank's own row is excluded, so saving a
            // bank again with an unchanged BIC passes. A clash throws an Exception whose message
            // is the text biccode.
            if (oReader.Read() && oReader.GetInteger(0) > 0)
            {
                oReader.Close();
                throw new Exception("biccode");
            }
            oReader.Close();

            // Clearing is needed before each new statement. The earlier parameters would otherwise
            // stay on the shared command and shift the positional bindings.
            command.Parameters.Clear();
            // The LEFT OUTER JOIN keeps the ENTITE row even when it has no SIGN_ENT row. In that
            // case IDBIC is null, and this decides below whether SIGN_ENT is updated or inserted.
            command.CommandText = "SELECT NOM,VALIDITE_CONTRAT,IDBIC\r\nFROM ENTITE E LEFT OUTER JOIN SIGN_ENT S ON S.VPNAME=E.VPNAME WHERE E.VPNAME=?";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;

            using (OleDbDataReader reader = command.ExecuteReader())
            {
                var bExist = reader.Read();

                if (bExist)
                {
                    var sName = reader["NOM"].ToString().Trim();
                    bMustUpdateName |= sName != oQuery.bankname;
                    // This is true when the stored state differs from the request. For example, a
                    // request with suspended set to true against a stored VALIDITE_CONTRAT of 0
                    // needs an update, while the same request against a stored 1 does not.
                    bMustUpdateSuspended = oQuery.suspended == (reader.GetInteger("VALIDITE_CONTRAT") == 0);

                    // A BIC update is only considered when a SIGN_ENT row exists. A missing row is
                    // handled by the insert further down instead.
                    bBICCodeExist = !reader.IsDBNull(reader.GetOrdinal("IDBIC"));
                    if (bBICCodeExist)
                    {
                        sName = reader["IDBIC"].ToString().Trim();
                        bMustUpdateBic |= sName != oQuery.biccode;
                    }
                }
                reader.Close();

                // A new bank is placed in the BANQUES folder with TYPE_PARTENAIRE 1, the filters
                // the list query uses. It also gets a PTC row of type 268435456, valid until
                // 2099-01-01.
                if (!bExist)
                {
                    command.Parameters.Clear();
                    command.CommandText = "INSERT INTO ENTITE(VPNAME,NUM_FOLDER,TYPE_PARTENAIRE,NOM,VALIDITE_CONTRAT,\r\n" +
                                          "    ACCES_AUTH_TF,UTIL_TIERS_ETB5,ACCES_AUTH_TRS,ACCES_AUTH_NTF,DECAL_HO,AS_TRANSITION,IS_CP,NAME_CP,CAL,ATTACH_ENTITY,\r\n    " +
                                          "NIVEAUSERVICE,ACTIONUSER,SBOTSOPT) VALUES (?,(SELECT NUM_FOLDER FROM GRP_ENT WHERE FOLDER='BANQUES'),1,?,?,1,0,0,0,0,0,0,NULL,'CAL',NULL,0,NULL,0)";
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.Parameters.Add("?", OleDbType.VarWChar, 128).Value = oQuery.bankname;
                    command.Parameters.Add("?", OleDbType.Numeric).Value = oQuery.suspended ? 1 : 0;
                    command.ExecuteNonQuery();

                    command.Parameters.Clear();
                    command.CommandText = "INSERT INTO PTC(VPNAME,TYPE,SENSTRF,LIBELLE,DATE_DEBUT_VALID,DATE_FIN_VALID,OPPOSITION)\r\nVALUES (?,268435456,0,NULL,{fn now()},'2099-01-01',0)";
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.ExecuteNonQuery();
                }
                else if (bMustUpdateName)
                {
                    command.Parameters.Clear();
                    command.CommandText = "UPDATE ENTITE SET NOM=? WHERE VPNAME=?";
                    command.Parameters.Add("?", OleDbType.VarWChar, 128).Value = oQuery.bankname;
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.ExecuteNonQuery();

                    // The parameters are deliberately not cleared. The bank name and bank code
                    // already bound for the ENTITE update fill ENSEIGNE and VPNAME here as well.
                    // If no SIGN_ENT row exists yet, this matches nothing, and the insert below
                    // writes the new name.
                    command.CommandText = "UPDATE SIGN_ENT SET ENSEIGNE=? WHERE VPNAME=?";
                    command.ExecuteNonQuery();
                }

                if (bMustUpdateSuspended)
                {
                    command.Parameters.Clear();
                    command.CommandText = "UPDATE ENTITE SET VALIDITE_CONTRAT=? WHERE VPNAME=?";
                    command.Parameters.Add("?", OleDbType.Numeric).Value = oQuery.suspended ? 1 : 0;
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.ExecuteNonQuery();
                }

                if (bMustUpdateBic)
                {
                    command.Parameters.Clear();
                    command.CommandText = "UPDATE SIGN_ENT SET IDBIC=? WHERE VPNAME=?";
                    command.Parameters.Add("?", OleDbType.VarChar, 11).Value = oQuery.biccode;
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.ExecuteNonQuery();
                    // Returning early skips the SIGN_ENT insert. That insert could not apply
                    // anyway, since a BIC update implies a SIGN_ENT row already exists.
                    return bExist;
                }

                // This covers both a new bank and an existing bank without a SIGN_ENT row. The row
                // is created with the bank name as ENSEIGNE, country 'FR' and the requested BIC.
                if (!bBICCodeExist)
                {
                    command.Parameters.Clear();
                    command.CommandText = "INSERT INTO SIGN_ENT(VPNAME,ENSEIGNE,ACTIVITE,CODE_POSTAL,ADRESSE1,ADRESSE2,ADRESSE3,\r\nVILLE,REGION,ETAT,CODEPAYS,NUM_TEL_TRAVAIL,NUM_FAX,EMAILGESCO,ID_ENTREPRISE,ID_ENTREPRISE_OTHE,NONRESIDENT,TYPE_AUTRE_IDENT,\r\n" +
                                          "EMET_INTERCHANGE,IDBIC) VALUES (?,?,NULL,NULL,NULL,NULL,NULL,NULL,NULL,NULL,'FR',NULL,NULL,NULL,NULL,NULL,0,0,0,?)";
                    command.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.bankcode;
                    command.Parameters.Add("?", OleDbType.VarWChar, 128).Value = oQuery.bankname;
                    command.Parameters.Add("?", OleDbType.VarChar, 11).Value = oQuery.biccode;
                    command.ExecuteNonQuery();
                }
                return bExist;
            }
        }

        /// <summary>
        /// Finds the bank's link of type 268435456 whose NETNAME ends in PSR when bPSR is true, or
        /// does not end in PSR when it is false. It returns that NETNAME, or an empty string when
        /// none matches. It rewrites the link's TCPIP host, port and scheme only when they differ
        /// from bankUrl.
        /// </summary>
        string UpdateLink(ref OleDbCommand command, string bankcode, string netname, Uri bankUrl, bool bPSR)
        {
            string netnameLinked = string.Empty;
            command.Parameters.Clear();
            command.CommandText = "SELECT N.NETNAME,NOM_HOST,NOM_SERVICE,SECCHANNEL FROM LIEN_NTW N\r\nLEFT OUTER JOIN TCPIP T ON T.NETNAME=N.NETNAME AND T.VPNAME=N.VPNAME\r\nWHERE N.VPNAME=? AND TYPE_PROTOCOLE=268435456";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;

            bool bMustUpdate = false;

            using (OleDbDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(reader.GetOrdinal("NETNAME")))
                    {
                        var sId = reader["NETNAME"].ToString().Trim();

                        // The first row that matches the PSR rule wins. The TCPIP values are then
                        // read from that same row, and the loop stops.
                        if (bPSR && sId.EndsWith("PSR"))
                        {
                            netnameLinked = sId;
                        }else if (!bPSR && !sId.EndsWith("PSR"))
                        {
                            netnameLinked = sId;
                        }
                    }

                    if (!string.IsNullOrEmpty(netnameLinked))
                    {
                        var sHost = reader["NOM_HOST"].ToString().Trim();
                        var sService = reader["NOM_SERVICE"].ToString().Trim();
                        var bSecChannel = reader.GetInteger("SECCHANNEL") == 1;

                        // Uri.Port gives the scheme's default when the URL has no explicit port.
                        // For example, an https URL without a port compares as "443" against
                        // NOM_SERVICE. This is also the value the list query drops when it
                        // rebuilds the URL.
                        bMustUpdate = (bSecChannel != (bankUrl.Scheme == "https") || sService != bankUrl.Port.ToString() || sHost != bankUrl.Host);
                        break;
                    }
                }
            }

            if (bMustUpdate)
            {
                command.Parameters.Clear();
                command.CommandText = "UPDATE TCPIP SET NOM_HOST=?,NOM_SERVICE=?,SECCHANNEL=? WHERE VPNAME=? AND NETNAME=?";
                command.Parameters.Add("?", OleDbType.VarChar, 255).Value = bankUrl.Host;
                command.Parameters.Add("?", OleDbType.VarChar, 255).Value = bankUrl.Port.ToString();
                // SECCHANNEL stores 1 for https and 0 for any other scheme. The list query reads
                // it back the same way to choose the URL prefix.
                command.Parameters.Add("?", OleDbType.Numeric).Value = bankUrl.Scheme == "https" ? 1 : 0;
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
                command.Parameters.Add("?", OleDbType.Char, 8).Value = netnameLinked;
                command.ExecuteNonQuery();
            }

            return netnameLinked;
        }

        /// <summary>
        /// Creates the two rows a link needs: LIEN_NTW with fixed retry and network settings, then
        /// TCPIP holding the host, port and scheme of bankUrl. The list query joins both on VPNAME
        /// and NETNAME, so a bank missing either row is not listed.
        /// </summary>
        void InsertLink(ref OleDbCommand command, string bankcode, string netname, Uri bankUrl)
        {
            command.Parameters.Clear();
            command.CommandText = "INSERT INTO LIEN_NTW(VPNAME,NETNAME,TYPE_PROTOCOLE,LIBELLE,NB_RELANCE_TOTAL,NB_RELANCE_LIAISON,\r\nINTERVAL_RETENT,DOMAINE_PRINCIPAL,DOMAINE_SECOURS,PTCNAME_PRINC,PTCNAME_SEC,TYPE_RESEAU_PRINC, NTWNAME_PRINC, TYPE_RESEAU_SEC, NTWNAME_SEC, ALARME, USEEXIT)\r\n VALUES (?,?,268435456,NULL,5,5,10,NULL,NULL,'EBICS',NULL,2,'TCPIP WINSOCK',-1,NULL,0,1)";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = netname;
            command.ExecuteNonQuery();

            command.Parameters.Clear();
            command.CommandText = "INSERT INTO TCPIP(VPNAME,NETNAME,LIEN_PR_TCP,NOM_HOST,NOM_SERVICE,SECCHANNEL,PROTCHANNEL,\r\nCIPHERSUITE,MINLENCIPHKEY,MAXLENCIPHKEY,AUTHENMODE,DNCERTDEM,DNCERTSRV) VALUES (?,?,0,?,?,?,2048,NULL,0,0,0,NULL,NULL)";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = netname;
            command.Parameters.Add("?", OleDbType.VarChar, 255).Value = bankUrl.Host;
            // The port is stored as text. An https URL without an explicit port stores "443", and
            // an http URL stores "80".
            command.Parameters.Add("?", OleDbType.VarChar, 255).Value = bankUrl.Port.ToString();
            command.Parameters.Add("?", OleDbType.Numeric).Value = bankUrl.Scheme == "https" ? 1 : 0;
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Inserts a '$AA$' service in EBICSMD with the receive-side columns filled (ORDERTYPE_R,
        /// FILEFORMAT_R) and the send-side columns left null. ALIAS is set to the bank code, which
        /// matches the alias InsertHostID writes and the list query joins on.
        /// </summary>
        void InsertEbicsCTRRecept(ref OleDbCommand command, string bankcode, string service, string url, string sqlfileformat, string netname, string ordertype )
        {
            command.Parameters.Clear();
            // sqlfileformat is SQL text placed inside the statement rather than bound as a value.
            // For order type HAC it is replaced by NULL.
            command.CommandText = "INSERT INTO EBICSMD(VPNAME,VXNAME,VCNAME,LIBELLE,DATE_DEBUT_VALID,DATE_FIN_VALID,OPPOSITION_SERVICE,URL,\r\n" +
                                  "ALIAS,TEST,ORDERTYPE_R,FILEFORMAT_R,COUNTRYCODE_R,CALENDAR_R,DATE_START_R,DATE_END_R,DATE_TODAY_R,DATE_YESTERDAY_R,ORDERTYPE_W,FILEFORMAT_W,\r\n" +
                                  "COUNTRYCODE_W,PARAM_R,PARAM_W,TYPESIGN_W,AUTACK,NET_NAME,SIGN_INTERNE,PKI,FMTRECEP,FMTEMISS,USE_DIFF_CERT,RECON_SRVC_W,RECON_W,ACTIONUSER)\r\nVALUES (?,?,'$AA$',NULL,{fn now()},'2099-01-01',0,?,?,0,?,(" + (ordertype != "HAC" ? sqlfileformat : "NULL") + "),'FR',NULL,'1970-01-01','1970-01-01',1,1,\r\n" +
                                  "NULL,NULL,NULL,NULL,NULL,0,0,?,0,2,0,0,1,NULL,0,NULL)";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            command.Parameters.Add("?", OleDbType.Char, 255).Value = url;
            // The bank code also fills ALIAS, in a 36-character slot.
            command.Parameters.Add("?", OleDbType.Char, 36).Value = bankcode;
            command.Parameters.Add("?", OleDbType.VarChar).Value = ordertype;
            // The service value is only bound when the file-format text is placed in the
            // statement. It sits between the order type and the net name, so it lines up with a
            // placeholder inside that text. For HAC it is omitted, keeping the net name in the
            // last position.
            if (ordertype != "HAC")
            {
                command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            }
            command.Parameters.Add("?", OleDbType.Char, 8).Value = netname;
            
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Only rows with VCNAME '$AA$' and SIGN_INTERNE 0 are changed. Both insert helpers write
        /// SIGN_INTERNE 0. When nothing matches, the statement simply updates no rows.
        /// </summary>
        void UpdateEbicsUrl(ref OleDbCommand command, string bankcode, string service, string url)
        {
            command.Parameters.Clear();
            command.CommandText = "UPDATE EBICSMD SET URL=? WHERE VPNAME=? AND VXNAME=? AND VCNAME='$AA$' AND SIGN_INTERNE=0";
            command.Parameters.Add("?", OleDbType.Char, 255).Value = url;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// The send-side counterpart of InsertEbicsCTRRecept. ORDERTYPE_W and FILEFORMAT_W are
        /// filled and the receive columns are null. Unlike the receive version, the file-format
        /// text is always placed in the statement and the service value is always bound for it.
        /// </summary>
        void InsertEbicsCTRDemand(ref OleDbCommand command, string bankcode, string service, string url, string sqlfileformat, string netname, string ordertype)
        {
            command.Parameters.Clear();
            command.CommandText = "INSERT INTO EBICSMD(VPNAME,VXNAME,VCNAME,LIBELLE,DATE_DEBUT_VALID,DATE_FIN_VALID,OPPOSITION_SERVICE,URL,\r\n" +
                                  "ALIAS,TEST,ORDERTYPE_R,FILEFORMAT_R,COUNTRYCODE_R,CALENDAR_R,DATE_START_R,DATE_END_R,DATE_TODAY_R,DATE_YESTERDAY_R,ORDERTYPE_W,FILEFORMAT_W,\r\n" +
                                  "COUNTRYCODE_W,PARAM_R,PARAM_W,TYPESIGN_W,AUTACK,NET_NAME,SIGN_INTERNE,PKI,FMTRECEP,FMTEMISS,USE_DIFF_CERT,RECON_SRVC_W,RECON_W,ACTIONUSER) \r\nVALUES (?,?,'$AA$',NULL,{fn now()},'2099-01-01',0,?,?,0,NULL,NULL,NULL,NULL,'1970-01-01','1970-01-01',1,1,\r\n" +
                                  "?,(" + sqlfileformat + "),'FR',NULL,NULL,0,0,?,0,2,0,0,1,NULL,0,NULL)";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            command.Parameters.Add("?", OleDbType.Char, 255).Value = url;
            command.Parameters.Add("?", OleDbType.Char, 36).Value = bankcode;
            command.Parameters.Add("?", OleDbType.VarChar).Value = ordertype;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = service;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = netname;
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Looks up the bank's EBICSUSERS_DEM row and rewrites HOSTID and PROTOV when either
        /// differs from the request. It returns whether a row was found, so false means there is
        /// nothing to update and a row can be created with InsertHostID.
        /// </summary>
        bool UpdateHostID(ref OleDbCommand command, string bankcode, string hostid, string protov, bool noService)
        {
            bool bMustUpdate = false;
            string sAlias = string.Empty;
            command.Parameters.Clear();
            // Without services, the row is found by the alias equal to the bank code. Otherwise it
            // is found through any alias used by the bank's '$AA$' services.
            if (noService)
            {
                command.CommandText = "SELECT ALIAS,HOSTID,PROTOV FROM EBICSUSERS_DEM  \r\nWHERE VPNAME=? AND ALIAS=?";
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            }
            else
            {
                command.CommandText = "SELECT DISTINCT D.ALIAS,D.HOSTID,D.PROTOV FROM EBICSUSERS_DEM D  \r\nINNER JOIN EBICSMD E ON E.ALIAS=D.ALIAS AND E.VPNAME=D.VPNAME AND E.VCNAME='$AA$'\r\nWHERE D.VPNAME=?";
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            }

            var oReader = command.ExecuteReader();
            // Only the first row read is compared and updated. With no ORDER BY, which alias that
            // is depends on the database when several qualify.
            var bExist = oReader.Read();
            if (bExist)
            {
                sAlias = oReader["ALIAS"].ToString().Trim();
                var sHostID = oReader["HOSTID"].ToString().Trim();
                var sProtov = oReader["PROTOV"].ToString().Trim();

                bMustUpdate = hostid != sHostID || protov != sProtov;
            }
            oReader.Close();

            if (bMustUpdate)
            {
                command.Parameters.Clear();
                command.CommandText = "UPDATE EBICSUSERS_DEM SET HOSTID=?,PROTOV=? WHERE VPNAME=? AND ALIAS=?";
                command.Parameters.Add("?", OleDbType.VarChar, 35).Value = hostid;
                command.Parameters.Add("?", OleDbType.VarChar).Value = protov;
                command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
                command.Parameters.Add("?", OleDbType.Char, 8).Value = sAlias;
                command.ExecuteNonQuery();
            }
            return bExist;
        }

        /// <summary>
        /// Creates the bank's EBICSUSERS_DEM row with ALIAS equal to the bank code, STATE 0 and
        /// null user and certificate fields. The service rows refer to this alias, and UpdateHostID
        /// finds it without services.
        /// </summary>
        void InsertHostID(ref OleDbCommand command, string bankcode, string hostid, string protov)
        {
            command.Parameters.Clear();
            command.CommandText = "INSERT INTO EBICSUSERS_DEM(VPNAME,ALIAS,HOSTID,PARTNERID,USERID,USERNAME,ORDERID,STATE,NORME,DOMAINE,\r\n" +
                                  "SIG_CERTIFICATE,ENC_CERTIFICATE,AUT_CERTIFICATE,INITDATE,USE_INIHIA,PROTOV) \r\nVALUES (?,?,?,NULL,NULL,NULL,NULL,0,0,NULL,NULL,NULL,NULL,NULL,0,?)";
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.Char, 8).Value = bankcode;
            command.Parameters.Add("?", OleDbType.VarChar, 35).Value = hostid;
            command.Parameters.Add("?", OleDbType.VarChar).Value = protov;
            command.ExecuteNonQuery();
        }
    }
}
