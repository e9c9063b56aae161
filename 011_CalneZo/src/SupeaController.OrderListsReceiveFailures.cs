/*
 * Reads order and campaign data for the web API, mostly by building OleDb SELECT statements over
 * S_TFI and its history table and mapping each row into a response object. Each public POST action
 * checks the model state, calls a private worker, and turns ForbiddenException into 403,
 * UnauthorizedAccessException into 401 and any other exception into 400 carrying the message.
 * Every worker opens its own connection from the "ConnectionString" action argument and runs
 * UserEntity.Check before any query. The list workers use the "$AA$" entity code to skip the
 * WMRIGHTENTITY restriction, and the campaign helper reads registry subkeys instead of the
 * database.
 */
#pragma warning disable CS1591

using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web.Http;
using System.Web.Http.Description;
using System.Web.Http.Results;
using Swashbuckle.Swagger.Annotations;

namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        /// <summary>
        /// Fills oResponse.campaigns with the names of the subkeys under an RCP registry key on the
        /// local machine or on a named remote machine. If that key cannot be opened, the list stays
        /// empty.
        /// </summary>
        private void GetCampaignList(FilterValuesSupeaResponse oResponse)
        {
            Microsoft.Win32.RegistryKey key = null;
            string strKey = string.Empty;

            // The list is replaced before the lookup, so a missing key yields an empty list rather
            // than an older or null one.
            oResponse.campaigns = new List<string>();

            // The indexer needs "Tenant" to exist in ActionArguments. The as-cast gives null for a
            // non-string value, which then takes the no-tenant branch.
            string strTenant = ActionContext.ActionArguments["Tenant"] as string;
            if (string.IsNullOrEmpty(strTenant))
            {
                // With no tenant, the path is the fixed base followed by \RCP.
                strKey = string.Format("{0}\\RCP", "SOFTWARE\\RALDEVIO\\SMP_P5");
            }
            else
            {
                // A tenant is joined with a dot before \RCP. For example, tenant "T1" gives
                // base.T1\RCP.
                strKey = string.Format("{0}.{1}\\RCP", "SOFTWARE\\RALDEVIO\\SMP_P5", strTenant);
            }

            string strComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
            if (string.IsNullOrEmpty(strComputerName))
            {
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strKey);
            }
            else
            {
                // OpenRemoteBaseKey reaches the LocalMachine hive of the named computer.
                // OpenSubKey returns null when the path is absent there, which leaves key null.
                key = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName).OpenSubKey(strKey);
            }
            if (key != null)
            {
                // Only the subkey names become campaign entries, in the order the registry returns
                // them; values stored under them are not read.
                string[] tabSousCles = key.GetSubKeyNames();
                foreach (string strSousCle in tabSousCles)
                {
                    oResponse.campaigns.Add(strSousCle);
                }
            }
        }

        /// <summary>
        /// To consult the list of orders locked by people other than the current user.
        /// </summary>
        /// <returns>Orders locked list</returns>
        [Route("getlockedorderslist")]
        [HttpPost]
        [ResponseType(typeof(List<LockedOrderSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<LockedOrderSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getlockedorderslist(LockedOrdersListSupeaQuery oQuery)
        {
            // Every failure, including a database error, is mapped to a status code inside this
            // try, so the caller never receives an unhandled exception from the worker.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                List<LockedOrderSupeaResponse> lockedOrderHstSupeaResponseList = getlockedorderslist2(oQuery);
                return Ok(lockedOrderHstSupeaResponseList);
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
                // Exceptions other than the two above come back as 400 with the exception message,
                // not as 500.
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Builds one SELECT over S_TFI for rows with a lock description or a non-zero lock type,
        /// adds the caller's filter and, for non-admin callers, the AddCloison condition. Each row
        /// becomes a LockedOrderSupeaResponse, ordered by descending reference.
        /// </summary>
        private List<LockedOrderSupeaResponse> getlockedorderslist2(LockedOrdersListSupeaQuery oQuery)
        {
            List<LockedOrderSupeaResponse> lockedOrderHstSupeaResponseList = new List<LockedOrderSupeaResponse>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                // Check runs on the opened connection, so the connection must be open before the
                // user is validated.
                oConnection.MyOpen();

                UserEntity oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                // An entity code equal to "$AA$" in any letter case selects the query without
                // WMRIGHTENTITY and without the AddCloison condition.
                bool bAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                string strType;
                // This base clause already contains WHERE, so the filter text and the AddCloison
                // condition are appended after it.
                string strClause = " WHERE (LOCKDESC_TFI IS NOT NULL OR LOCKTYPE_TFI<>0)";

                S_TFI_Filter oFilter = new S_TFI_Filter();
                oFilter.m_language = oUserEntity.m_language;
                // The filter object carries the user's language so DbFilterClause can build the
                // clause text. An empty result adds nothing.
                string strFilter = DbFilterClause.ToString(oQuery.filter, oFilter);
                if (strFilter.Length > 0)
                    strClause += strFilter;

                if (!bAdmin)
                {
                    strType = "SELECT REF_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,FILN_TFI,\r\nPRD_TFI,PRT_TFI,LOCKTYPE_TFI,USRLCK_TFI,LOCKDESC_TFI \r\nFROM WMRIGHTENTITY,S_TFI\r\nLEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\nLEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME";
                    // AddCloison gets the command by reference and the holder code. Its condition
                    // is joined with AND after the base clause and any filter.
                    strClause += " AND " + oFilter.AddCloison(ref oCommand, oQuery.holdercode);
                }
                else
                {
                    strType = "SELECT REF_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,FILN_TFI,\r\nPRD_TFI,PRT_TFI,LOCKTYPE_TFI,USRLCK_TFI,LOCKDESC_TFI FROM S_TFI\r\nLEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\nLEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\nLEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME";
                }

                // For example, the admin text plus " WHERE (LOCKDESC_TFI IS NOT NULL OR
                // LOCKTYPE_TFI<>0)" plus " ORDER BY REF_TFI DESC" returns the highest references
                // first.
                oCommand.CommandText = string.Format("{0}{1} ORDER BY REF_TFI DESC", strType, strClause);

                OleDbDataReader oReader = oCommand.ExecuteReader();
                // myNull only serves as the receiver of the FromJulian extension call below; its
                // own value is not copied into the response.
                DateTime? myNull = default(DateTime);
                while (oReader.Read())
                {
                    LockedOrderSupeaResponse oLockedOrder = new LockedOrderSupeaResponse();

                    oLockedOrder.id = (oReader["REF_TFI"]).ToString().Trim();
                    oLockedOrder.previousreference = (oReader["REFANT_TFI"]).ToString().Trim();
                    oLockedOrder.entitycode = (oReader["VPS_TFI"]).ToString().Trim();
                    oLockedOrder.entityname = (oReader["ENTITYNAME"]).ToString().Trim();
                    oLockedOrder.servicecode = (oReader["VFS_TFI"]).ToString().Trim();
                    oLockedOrder.servicename = (oReader["LIBELLE"]).ToString().Trim();
                    oLockedOrder.clientcode = (oReader["VC_TFI"]).ToString().Trim();
                    oLockedOrder.clientname = (oReader["CLIENTNAME"]).ToString().Trim();
                    // The integer is cast straight to SignatureProtocol.
                    oLockedOrder.protocolname = (SignatureProtocol)oReader.GetInteger("PROL_TFI");
                    oLockedOrder.filename = (oReader["FILN_TFI"]).ToString().Trim();

                    // A stored day value of "0" means no lock date, so lockdate keeps its default.
                    // Otherwise the day and time columns are converted together by FromJulian.
                    if ((oReader["PRD_TFI"]).ToString().Trim() != "0")
                    {
                        int iLockPRD = oReader.GetInteger("PRD_TFI");
                        int iLockPRT = oReader.GetInteger("PRT_TFI");
                        oLockedOrder.lockdate = myNull.FromJulian(iLockPRD, iLockPRT);
                    }
                    // locktype is passed on as the raw database integer, with no mapping through
                    // S_TFI_Filter as the history endpoint does.
                    oLockedOrder.locktype = oReader.GetInteger("LOCKTYPE_TFI");
                    oLockedOrder.holdercodelock = (oReader["USRLCK_TFI"]).ToString().Trim();
                    oLockedOrder.lockdescription = (oReader["LOCKDESC_TFI"]).ToString().Trim();

                    lockedOrderHstSupeaResponseList.Add(oLockedOrder);
                }

                // The reader is closed before the command is disposed and the connection closed.
                // The using block still disposes the connection if an exception leaves the loop
                // early.
                oReader.Close();
                oCommand.Dispose();

                oConnection.Close();
            }
            return lockedOrderHstSupeaResponseList;
        }

        /// <summary>
        /// To consult the list of orders for a given state
        /// </summary>
        /// <returns>Orders list</returns>
        [Route("getstatusorderslist")]
        [HttpPost]
        [ResponseType(typeof(List<StatusOrderSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<StatusOrderSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getstatusorderslist(GetStatusOrdersListSupeaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                // The worker does all database work; this action only handles validation and maps
                // exceptions to status codes.
                List<StatusOrderSupeaResponse> ordersStatusesListSupeaResponse = getstatusorderslist2(oQuery);
                return Ok(ordersStatusesListSupeaResponse);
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
        /// Returns every S_TFI order visible to the caller, after filtering, with names, dates,
        /// amounts, state flags and the signing circuit. Each row is mapped into a
        /// StatusOrderSupeaResponse.
        /// </summary>
        private List<StatusOrderSupeaResponse> getstatusorderslist2(GetStatusOrdersListSupeaQuery oQuery)
        {
            List<StatusOrderSupeaResponse> ordersStatusesListSupeaResponse = new List<StatusOrderSupeaResponse>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();

                UserEntity oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                bool bAdmin = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);

                string cmd;

                S_TFI_Filter oFilter = new S_TFI_Filter();
                oFilter.m_language = oUserEntity.m_language;
                string strFilter = DbFilterClause.ToString(oQuery.filter, oFilter);

                // cmd2 holds the whole WHERE part. It stays empty for an admin caller with no
                // filter, so the query then has no WHERE at all.
                string cmd2 = string.Empty;

                if (!bAdmin)
                {
                    cmd = "SELECT REF_TFI,PARAPH_SEAL_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,ISA_TFI,SIGNINT_TFI,PRED_TFI,PRET_TFI,PRD_TFI,PRT_TFI,NBPTR_TFI,RAN_TFI,FILN_TFI,TOT_TFI,AMOUNTDEV_TFI,CNTR_TFI,USRLCK_TFI,REJET_TFI,REFUS_TFI,AF_REJECT_TFI,\r\n" +
                          "D.DEVISE,REFEXT_TFI,S1A_TFI,S1D_TFI,S1T_TFI,PNA_TFI,S2D_TFI,S2T_TFI,S1.NOM_UTIL AS N1,S1.PRENOM_UTIL AS P1,S2.NOM_UTIL AS N2,S2.PRENOM_UTIL AS P2 \r\n" +
                          "FROM WMRIGHTENTITY,S_TFI\r\n" +
                          "LEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\n" +
                          "LEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\n" +
                          "LEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME\r\n" +
                          "LEFT OUTER JOIN UTILS S1 ON RTRIM(S1.VUNAME)=S1A_TFI\r\n" +
                          "LEFT OUTER JOIN UTILS S2 ON RTRIM(S2.VUNAME)=PNA_TFI\r\n" +
                          "LEFT OUTER JOIN DEVISE_REF_WEB D ON D.VPNAME=VC_TFI";

                    // In the non-admin branch the AddCloison condition opens the WHERE, and the
                    // filter text is appended right after it.
                    cmd2 += " WHERE " + oFilter.AddCloison(ref oCommand, oQuery.holdercode);
                    if (strFilter.Length > 0)
                        cmd2 += strFilter;
                }
                else
                {
                    // need PARAPH_SEAL_TFI for bulk signing
                    cmd = "SELECT REF_TFI,PARAPH_SEAL_TFI,REFANT_TFI,VPS_TFI,E.NOM AS ENTITYNAME,PROL_TFI,VFS_TFI,S.LIBELLE,VC_TFI,C.NOM AS CLIENTNAME,ISA_TFI,SIGNINT_TFI,PRED_TFI,PRET_TFI,PRD_TFI,PRT_TFI,NBPTR_TFI,RAN_TFI,FILN_TFI,TOT_TFI,AMOUNTDEV_TFI,CNTR_TFI,USRLCK_TFI,REJET_TFI,REFUS_TFI,AF_REJECT_TFI,\r\n" +
                          "D.DEVISE,REFEXT_TFI,S1A_TFI,S1D_TFI,S1T_TFI,PNA_TFI,S2D_TFI,S2T_TFI,S1.NOM_UTIL AS N1,S1.PRENOM_UTIL AS P1,S2.NOM_UTIL AS N2,S2.PRENOM_UTIL AS P2 FROM S_TFI\r\n" +
                          "LEFT OUTER JOIN ENTITE E ON VPS_TFI=E.VPNAME\r\n" +
                          "LEFT OUTER JOIN ENTITE C ON VC_TFI=C.VPNAME\r\n" +
                          "LEFT OUTER JOIN SRVC S ON VFS_TFI=S.VXNAME\r\n" +
                          "LEFT OUTER JOIN UTILS S1 ON RTRIM(S1.VUNAME)=S1A_TFI\r\n" +
                          "LEFT OUTER JOIN UTILS S2 ON RTRIM(S2.VUNAME)=PNA_TFI\r\n" +
                          "LEFT OUTER JOIN DEVISE_REF_WEB D ON D.VPNAME=VC_TFI";

                    if (strFilter.Length > 0)
                    {
                        // The admin branch has no WHERE yet, so only the first occurrence of the
                        // text AND in the filter is replaced by WHERE. For example, " AND X=1 AND
                        // Y=2" becomes " WHERE X=1 AND Y=2".
                        System.Text.RegularExpressions.Regex objAlphaPattern = new System.Text.RegularExpressions.Regex(System.Text.RegularExpressions.Regex.Escape("AND"));
                        string strAlphaReplace = objAlphaPattern.Replace(strFilter, "WHERE", 1);
                        cmd2 += strAlphaReplace;
                    }
                }

                // The same descending REF_TFI order as the locked list is used, so the highest
                // references come first.
                oCommand.CommandText = string.Format("{0}{1} ORDER BY REF_TFI DESC", cmd, cmd2);
                OleDbDataReader oReader = oCommand.ExecuteReader();
                DateTime? myNull = default(DateTime);
                while (oReader.Read())
                {
                    StatusOrderSupeaResponse orderStatusSupeaResponse = new StatusOrderSupeaResponse();

                    orderStatusSupeaResponse.id = (oReader["REF_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.previousreference = (oReader["REFANT_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.entitycode = (oReader["VPS_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.entityname = (oReader["ENTITYNAME"]).ToString().Trim();
                    orderStatusSupeaResponse.servicecode = (oReader["VFS_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.servicename = (oReader["LIBELLE"]).ToString().Trim();
                    orderStatusSupeaResponse.clientcode = (oReader["VC_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.clientname = (oReader["CLIENTNAME"]).ToString().Trim();
                    orderStatusSupeaResponse.protocolname = (SignatureProtocol)oReader.GetInteger("PROL_TFI");
                    // Any positive SIGNINT_TFI counts as internal signing; zero or a negative
                    // value counts as not internal.
                    orderStatusSupeaResponse.isinternalsignature = oReader.GetInteger("SIGNINT_TFI") > 0;
                    orderStatusSupeaResponse.secprottype = (SignatureSecurityProtocol)oReader.GetInteger("ISA_TFI");
                    orderStatusSupeaResponse.externalreference = (oReader["REFEXT_TFI"]).ToString().Trim();
                    string sPath = (oReader["FILN_TFI"]).ToString().Trim();
                    // Only the file name part of the stored path is returned. For example,
                    // "C:\in\a.xml" gives "a.xml", whereas the locked-orders list returns FILN_TFI
                    // unchanged.
                    orderStatusSupeaResponse.filename = Path.GetFileName(sPath);
                    // As with the lock date, a stored "0" leaves adddate unset. The PRED/PRET pair
                    // is the add date and the PRD/PRT pair is the preparation date.
                    if ((oReader["PRED_TFI"]).ToString().Trim() != "0")
                    {
                        int iPRED = oReader.GetInteger("PRED_TFI");
                        int iPRET = oReader.GetInteger("PRET_TFI");
                        orderStatusSupeaResponse.adddate = myNull.FromJulian(iPRED, iPRET);
                    }
                    if ((oReader["PRD_TFI"]).ToString().Trim() != "0")
                    {
                        int iPRD = oReader.GetInteger("PRD_TFI");
                        int iPRT = oReader.GetInteger("PRT_TFI");
                        orderStatusSupeaResponse.prepadate = myNull.FromJulian(iPRD, iPRT);
                    }
                    orderStatusSupeaResponse.nbrsignatureneed = oReader.GetInteger("NBPTR_TFI");
                    orderStatusSupeaResponse.signaturerank = oReader.GetInteger("RAN_TFI");
                    // dynamic lets ToString(IFormatProvider) run on whatever numeric type the
                    // provider returns. The invariant culture makes 1234.5 come out as "1234.5" on
                    // any server culture.
                    orderStatusSupeaResponse.vtotamount = ((dynamic)oReader["TOT_TFI"]).ToString(System.Globalization.CultureInfo.InvariantCulture);
                    orderStatusSupeaResponse.amountdev = (oReader["AMOUNTDEV_TFI"]).ToString().Trim();
                    orderStatusSupeaResponse.currency = (oReader["DEVISE"]).ToString().Trim();
                    int iState = oReader.GetInteger("CNTR_TFI");
                    // The raw CNTR_TFI code is mapped to a StatusOrderState once here and mapped
                    // again below for the antifraud check.
                    orderStatusSupeaResponse.state = S_TFI_Filter.ToState(iState);
                    orderStatusSupeaResponse.withrejects = oReader.GetInteger("REJET_TFI") > 0;
                    orderStatusSupeaResponse.withrefusals = oReader.GetInteger("REFUS_TFI") > 0;
                    orderStatusSupeaResponse.holdercodelock = (oReader["USRLCK_TFI"]).ToString().Trim();
                    // islocked tests the column for DBNull, while holdercodelock above turns
                    // DBNull into an empty string. A present but blank holder therefore counts as
                    // locked.
                    orderStatusSupeaResponse.islocked = !oReader.IsDBNull(oReader.GetOrdinal("USRLCK_TFI"));
                    orderStatusSupeaResponse.isantifraudrejected = (S_TFI_Filter.ToState(iState) == StatusOrderState.antifraud);

                    // get sign circuit
                    orderStatusSupeaResponse.steps = new List<SignCircuitStep>();

                    // GetCircuit gets the reader while it sits on the current row, so it must run
                    // before the next Read. It fills the steps list created just above, using the
                    // internal flag and the number of signatures needed.
                    S_TFI_Helper.GetCircuit(
                        oReader,
                        orderStatusSupeaResponse.isinternalsignature,
                        orderStatusSupeaResponse.nbrsignatureneed,
                        orderStatusSupeaResponse.steps,
                        false);

                    ordersStatusesListSupeaResponse.Add(orderStatusSupeaResponse);
                }
                // The resources are released in the same order as in the locked-orders worker.
                oReader.Close();
                oCommand.Dispose();
                oConnection.Close();
            }
            return ordersStatusesListSupeaResponse;
        }

        /// <summary>
        /// return history of file lock
        /// </summary>
        /// <returns>Orders locks list</returns>
        [Route("getorderslockhst")]
        [HttpPost]
        [ResponseType(typeof(List<OrdersLockHstSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<OrdersLockHstSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetOrdersLockHst(OrdersLockHstQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);

                // Despite the variable name, this list holds lock history entries for one order,
                // not order statuses.
                List<OrdersLockHstSupeaResponse> ordersStatusesListSupeaResponse = GetOrdersLockHst2(oQuery);
                return Ok(ordersStatusesListSupeaResponse);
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
        /// Reads the lock history rows stored in S_TFI_HSTLOCK for the single reference oQuery.id.
        /// Stored lock types are translated into API lock type values through S_TFI_Filter.
        /// </summary>
        private List<OrdersLockHstSupeaResponse> GetOrdersLockHst2(OrdersLockHstQuery oQuery)
        {
            List<OrdersLockHstSupeaResponse> ordersStatusesListSupeaResponse = new List<OrdersLockHstSupeaResponse>();

            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConnection.MyOpen();

                UserEntity oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;

                string cmd;
                // Unlike the list queries, this statement uses no filter and no AddCloison
                // condition; rows are limited only by the reference parameter.
                cmd = "SELECT REF,LOCKTYPE,DATE_REC,USRLCK,LOCKDESC FROM S_TFI_HSTLOCK WHERE REF=?";

                oCommand.CommandText = cmd;
                // OleDb parameters are matched by position, so this single parameter binds to the
                // only ? in the text, sent as an integer.
                oCommand.Parameters.Add("?", OleDbType.Integer).Value = oQuery.id;
                OleDbDataReader oReader = oCommand.ExecuteReader();
                while (oReader.Read())
                {
                    OrdersLockHstSupeaResponse orderLockHstSupeaResponse = new OrdersLockHstSupeaResponse();
                    orderLockHstSupeaResponse.fileref = (oReader["REF"]).ToString().Trim();

                    // The stored integer is cast to DBLockType before it is matched against ERROR
                    // or mapped.
                    DBLockType val = (DBLockType)oReader.GetInteger("LOCKTYPE");

                    string strHolder = (oReader["USRLCK"]).ToString().Trim();

                    // An ERROR row with no holder is reported as UNLOCK. An ERROR row that has a
                    // holder leaves locktype at its default value, and every other stored type
                    // goes through GetLockTypeFromDB.
                    if (val == DBLockType.ERROR)
                    {
                        if (strHolder == "")
                            orderLockHstSupeaResponse.locktype = (int)LockType.UNLOCK;
                    }
                    else
                    {
                        orderLockHstSupeaResponse.locktype = (int)S_TFI_Filter.GetLockTypeFromDB(val);
                    }

                    // DATE_REC is returned as the provider's string form of the column, not
                    // converted through FromJulian like the S_TFI dates.
                    orderLockHstSupeaResponse.lockdate = (oReader["DATE_REC"]).ToString().Trim();
                    // The holder is read again from USRLCK; it is the same value as strHolder
                    // above.
                    orderLockHstSupeaResponse.lockuser = (oReader["USRLCK"]).ToString().Trim();
                    orderLockHstSupeaResponse.lockerror = (oReader["LOCKDESC"]).ToString().Trim();
                    ordersStatusesListSupeaResponse.Add(orderLockHstSupeaResponse);
                }
                oReader.Close();
                oCommand.Dispose();
                oConnection.Close();
            }
            return ordersStatusesListSupeaResponse;
        }

        /// <summary>
        /// To know the list of transactions that can not be integrated for technical reasons
        /// </summary>
        /// <returns>Orders list</returns>
        [Route("getreceivefailures")]
        [HttpPost]
        [ResponseType(typeof(List<ReceiveFailureSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ReceiveFailureSupeaResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getreceivefailures(ReceiveFailureSupeaQuery oQuery)
        {
            try
            {
                // Invalid input is rejected with the ModelState errors before the worker is
                // called, so the worker never sees an invalid query.
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                List<ReceiveFailureSupeaResponse> receivesFailuresSupeaResponse = getreceivefailures2(oQuery);
                return Ok(receivesFailuresSupeaResponse);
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
                // As in the other actions, any unexpected failure is returned as 400 with the
                // exception message.
                return BadRequest(e.Message);
            }
        }
    }
}
#pragma warning restore CS1591
