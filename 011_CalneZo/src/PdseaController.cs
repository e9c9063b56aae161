/*
 * Exposes POST endpoints under v1/pdsea that check file seals against the database, list
 * certificate provider types from the licence flags and the registry, report a holder's password
 * state, and list refused remittances, refused transactions and remittance totals from the
 * XSAPIDocManager XML. Each public action validates the model, calls a private worker and turns
 * exceptions into HTTP results: ForbiddenException gives 403, UnauthorizedAccessException gives
 * 401 and any other exception gives 400 with its message. Each worker first runs UserEntity.Check
 * with the query's entity, holder and function codes. Database workers open an OleDb connection
 * from the "ConnectionString" action argument, and document workers parse the manager's XML after
 * closing it with "</root>".
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Text;
using System.Web.Http;
using System.Xml;
using Microsoft.Win32;
using Swashbuckle.Swagger.Annotations;
using System.Web.Http.Results;
using System.Web.Http.Description;
using System.Data.OleDb;
using System.Threading;

namespace CalneZo
{
    /// <summary>
    /// Classe correspondant au controller de PDS extended
    /// </summary>
    [GroupName("PDS Extended Production Api")]
    [RoutePrefix("v1/pdsea")]
    [UmapiRole(UmapiRoleLevel.ExtendedApi)]
    [LicenceMode(LicenceProfil.All)]
    public partial class PdseaController : ApiController
    {
        /// <summary>
        /// Retrieve the banking alias corresponding to filters and current holder mailbox
        /// </summary>
        /// <param name="holdercode"></param>
        /// <param name="eui"></param>
        private void GetAlias(string holdercode, ref EbicsUserIDsListPdseaResponse eui)
        {
            // Fills eui.identitycode with a matching alias through the ref argument. Null host and
            // partner IDs become empty strings so that the positional parameters below always get
            // a string value.
            if (string.IsNullOrEmpty(eui.hostid))
                eui.hostid = string.Empty;
            if (string.IsNullOrEmpty(eui.partnerid))
                eui.partnerid = string.Empty;

            // The connection string comes from the action arguments under "ConnectionString". The
            // using block disposes the connection even when the query throws.
            var oConnectionString = ActionContext.ActionArguments["ConnectionString"] as string;
            using (OleDbConnection oConn = new OleDbConnection(oConnectionString))
            {
                oConn.MyOpen();
                OleDbCommand oCom = new OleDbCommand();
                oCom.Connection = oConn;
                // Selects aliases of the entity's EBICS contracts that have the given host and
                // partner IDs. Contracts whose client name is '$AA$' are excluded. Only S_IDEBICS
                // rows whose holder is a user name sharing the holder's ID_UTIL are kept.
                oCom.CommandText = "SELECT DISTINCT EBICSUSERS_DEM.ALIAS FROM EBICSMD,EBICSUSERS_DEM,S_IDEBICS I\r\n" +
                                   "WHERE EBICSUSERS_DEM.VPNAME=? AND EBICSUSERS_DEM.HOSTID=? AND EBICSUSERS_DEM.PARTNERID=?\r\n" +
                                   "AND EBICSMD.ALIAS=EBICSUSERS_DEM.ALIAS AND EBICSMD.VPNAME=EBICSUSERS_DEM.VPNAME AND EBICSMD.VCNAME<>'$AA$'\r\n" +
                                   "AND I.VP_IDEBICS=EBICSMD.VPNAME AND I.PTR_IDEBICS IN (SELECT RTRIM(IUT.VUNAME) FROM IUT,UTILS WHERE IUT.VUNAME=UTILS.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE VUNAME=?))";
                // OleDb binds "?" markers by position, so these four parameters must be added in
                // the order the markers appear. Each clause appended below adds its own parameter
                // straight after its text so that the order still matches.
                oCom.Parameters.Add("?", OleDbType.Char, 8).Value = eui.entitycode;
                oCom.Parameters.Add("?", OleDbType.Char, 35).Value = eui.hostid;
                oCom.Parameters.Add("?", OleDbType.Char, 36).Value = eui.partnerid;
                oCom.Parameters.Add("?", OleDbType.Char, 8).Value = holdercode;
                // "*" means any service. No service parameter is bound, but only S_IDEBICS rows
                // stored with the wildcard service '*' qualify.
                if (eui.service != "*")
                {
                    oCom.CommandText += " AND EBICSMD.VXNAME=? AND I.VFS_IDEBICS=EBICSMD.VXNAME";
                    oCom.Parameters.Add("?", OleDbType.Char, 8).Value = eui.service;
                }
                else
                {
                    oCom.CommandText += " AND I.VFS_IDEBICS='*'";
                }
                // The client filter follows the same rule as the service filter: "*" keeps only
                // rows whose S_IDEBICS client is '*', and any other value binds one more
                // parameter.
                if (eui.client != "*")
                {
                    oCom.CommandText += " AND EBICSMD.VCNAME=? AND I.VC_IDEBICS=EBICSMD.VCNAME";
                    oCom.Parameters.Add("?", OleDbType.Char, 8).Value = eui.client;
                }
                else
                {
                    oCom.CommandText += " AND I.VC_IDEBICS='*'";
                }
                // The rights clause is appended last, and AddCloisonEbics adds its holder
                // parameter after the others. For example, service "*" and client "C1" bind
                // entity, host, partner, holder, "C1" and then holder again.
                oCom.CommandText += " AND " + AddCloisonEbics(ref oCom, holdercode);
                // Only the first row is read. If several aliases match, the first one returned
                // wins, and if none match, identitycode keeps whatever value it had on entry.
                OleDbDataReader oDR = oCom.ExecuteReader();
                if (oDR.Read())
                {
                    eui.identitycode = oDR["ALIAS"].ToString().Trim();
                }
                oCom.Dispose();
            }
        }

        /// <summary>
        /// Rights clause on EBICS contracts (EBICSMD): the holder's supervision rights on the
        /// contract's entity, service and client for the EBICS protocol. Adds its parameter to command.
        /// </summary>
        private string AddCloisonEbics(ref OleDbCommand command, string holdercode)
        {
            // A contract passes when a WMRIGHTENTITY row for the same entity, service and client,
            // with these fixed protocol and contract mode values, belongs to a rights group of any
            // user name that shares the holder's ID_UTIL.
            string sFinalWM = "EXISTS (SELECT 1 FROM WMRIGHTENTITY WHERE WMRIGHTENTITY.VPNAME = EBICSMD.VPNAME\r\n" +
                "AND WMRIGHTENTITY.VXNAME = EBICSMD.VXNAME\r\n" +
                "AND WMRIGHTENTITY.VCNAME = EBICSMD.VCNAME\r\n" +
                "AND WMRIGHTENTITY.PROTOCOLE = 268435456\r\n" +
                "AND WMRIGHTENTITY.CONTRACTMODE = 0\r\n" +
                "AND WMRIGHTENTITY.WMREID IN(SELECT DISTINCT WMREID FROM WMRIGHTUSER WHERE VUNAME IN(SELECT IUT.VUNAME FROM IUT, UTILS WHERE IUT.VUNAME= UTILS.VUNAME\r\n" +
                "AND IUT.ID_UTIL= (SELECT ID_UTIL FROM IUT WHERE VUNAME=?))))";

            // The parameter is added to the caller's command. The returned text must therefore be
            // appended after every clause whose "?" was bound earlier, or the positional binding
            // shifts.
            command.Parameters.Add("?", OleDbType.Char, 8).Value = holdercode;

            return sFinalWM;
        }

        /// <summary>The current thread's locale identifier.</summary>
        private static int GetThreadLocale()
        {
            // The LCID of the thread's culture, for example 1036 for fr-FR.
            // GetRefConsultTransactionList2 and GetRemittanceAsDetailList2 change this culture.
            return Thread.CurrentThread.CurrentCulture.LCID;
        }

        /// <summary>
        /// Checks if file ids exist
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns>StandardResponse</returns>
        [HttpPost]
        [ResponseType(typeof(ExistPdseaStandardResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ExistPdseaStandardResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("exist")]
        public IHttpActionResult Exist(ExistPdseaStandardQuery oQuery)
        {
            // Exceptions from Exist2 are mapped here: forbidden gives 403, unauthorized gives 401,
            // and anything else, database errors included, gives 400 with the exception message.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                ExistPdseaStandardResponse oResponse = Exist2(oQuery);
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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Converts a sequence of hex values into the ASCII representation of its nibbles
        /// </summary>
        /// <param name="hex"></param>
        /// <returns></returns>
        private string getAsciiSeal(string hex)
        {
            // Each pair of hex digits becomes one byte, and each nibble of that byte becomes one
            // character. For example, "3A" gives byte 0x3A, so nibble 3 gives '3' and nibble 10
            // gives ':', and the result is "3:". The output has the same length as the input.
            String r = String.Empty;
            // Only even offsets start a pair. An odd-length string makes the final Substring
            // throw, and a non-hex pair makes Convert.ToByte throw a FormatException.
            foreach (var b in Enumerable.Range(0, hex.Length)
                    .Where(x => x % 2 == 0)
                    .Select(x => Convert.ToByte(hex.Substring(x, 2), 16))
                    .ToArray())
            {
                // Adding '0' maps nibbles 0 to 9 onto the digits. Nibbles 10 to 15 map onto the
                // characters that follow '9' in ASCII, ':' through '?'.
                r += Encoding.ASCII.GetString(new byte[] { (byte)((b >> 4) + '0') });
                r += Encoding.ASCII.GetString(new byte[] { (byte)((b & 0xF) + '0') });
            }
            return r;
        }

        /// <summary>
        /// Checks if file ids exist
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        private ExistPdseaStandardResponse Exist2(ExistPdseaStandardQuery oQuery)
        {
            // The list is created up front, so an empty hashlist returns an empty list rather than
            // null.
            ExistPdseaStandardResponse oResult = new ExistPdseaStandardResponse();
            oResult.exist = new List<bool>();
            try
            {
                var oConnectionString = ActionContext.ActionArguments["ConnectionString"] as string;
                using (OleDbConnection oConn = new OleDbConnection(oConnectionString))
                {
                    oConn.MyOpen();
                    UserEntity oUserContext = new UserEntity();
                    // The context check runs on the open connection before any lookup, so no seal
                    // is queried unless Check returns without throwing.
                    oUserContext.Check(this.ActionContext, oConn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                    OleDbCommand oCom = new OleDbCommand();
                    oCom.Connection = oConn;
                    // One command is reused for every hash. Its parameters are rebuilt on each
                    // pass in the order of the four markers.
                    oCom.CommandText = "SELECT 1 FROM S_TFI WHERE VPS_TFI=? AND VFS_TFI=? AND VC_TFI=? AND ORISEAL_TFI=?";
                    // The result list keeps the order of hashlist, so exist[i] answers
                    // hashlist[i].
                    foreach (string s in oQuery.hashlist)
                    {
                        string sAsciiSeal = getAsciiSeal(s);
                        oCom.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entity;
                        oCom.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.service;
                        oCom.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.client;
                        // Each seal is converted first and bound as a 64-character value, so a
                        // 64-digit hex hash fills the width exactly.
                        oCom.Parameters.Add("?", OleDbType.Char, 64).Value = sAsciiSeal; // use hash from request
                        OleDbDataReader oDR = oCom.ExecuteReader();
                        // Read() returns true when at least one S_TFI row matches, and that
                        // boolean is stored directly.
                        oResult.exist.Add(oDR.Read());
                        // Reuse for next loop
                        oCom.Parameters.Clear();
                        // The reader is closed before the next ExecuteReader on the same
                        // connection, because OleDb allows only one open reader per connection.
                        oDR.Close();
                    }
                    oCom.Dispose();
                }
            }
            catch (Exception)
            {
                // The rethrow keeps the original exception, so Exist turns it into a 400 with the
                // database or conversion message.
                throw;
            }
            return oResult;
        }

        /// <summary>
        /// Lists the certificate provider types available to the holder. Unlike the other actions,
        /// 403 and 401 responses here carry the exception message as the reason phrase.
        /// </summary>
        [HttpPost]
        [ResponseType(typeof(CertProviderTypesResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CertProviderTypesResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getcertprovtypes")]
        public IHttpActionResult GetCertProviders(PdsHolderQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                CertProviderTypesResponse oResponse = GetCertProviders2(oQuery);
                return Ok(oResponse);
            }
            catch (ForbiddenException f)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = f.Message });
            }
            catch (UnauthorizedAccessException u)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = u.Message });
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// The licence flags choose the source of the list. The SFB licence gives one fixed entry;
        /// otherwise the RSSP licence reads the vendor registry key. If neither flag is set, the
        /// list comes back empty.
        /// </summary>
        private CertProviderTypesResponse GetCertProviders2(PdsHolderQuery oQuery)
        {
            CertProviderTypesResponse listResult = new CertProviderTypesResponse();
            listResult.types = new List<CertProviderType>();

            UserEntity oUserContext = new UserEntity();
            // This Check overload takes no connection, because this worker never queries the
            // database.
            oUserContext.Check(this.ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            // Licences
            if (Program.bSFBLicence)
            {
                // XSingleSignOn interface compatibility
                CertProviderType cp = new CertProviderType();
                // Only this one fixed entry, with an empty path, is returned under this licence,
                // and the registry is not read.
                cp.name = "COT:Swift 3SKEY Digital";
                cp.path = "";
                listResult.types.Add(cp);
            }
            // Other licences implementation
            else if (Program.bRsspLicence)
            {
                // The tenant name from the action arguments selects a tenant-specific registry
                // key.
                string tenantName = ActionContext.ActionArguments["Tenant"] as string;
                string vendorRegistryKey = @"SOFTWARE\RALDEVIO\SMP_P5";

                if (!string.IsNullOrEmpty(tenantName))
                {
                    // With tenant "T1", the key becomes the base path with ".T1" appended, and
                    // then "\PDS\RSSP" is added.
                    vendorRegistryKey += "." + tenantName;
                }

                vendorRegistryKey += @"\PDS\RSSP";

                RegistryKey rkVendors = Registry.LocalMachine.OpenSubKey(vendorRegistryKey);
                // Every value name under the key is one vendor, and the value's data is the path
                // returned for it.
                string[] vendors = rkVendors.GetValueNames();
                foreach (string vendor in vendors)
                {
                    // The key's default value has an empty name, so it is skipped and does not
                    // produce a nameless provider.
                    if (!string.IsNullOrEmpty(vendor))
                    {
                        CertProviderType cp = new CertProviderType();
                        cp.name = vendor;
                        // A value that vanishes between listing and reading yields the empty
                        // default. Non-string data makes the cast throw.
                        cp.path = (string)rkVendors.GetValue(vendor, string.Empty);
                        listResult.types.Add(cp);
                    }
                }
                rkVendors.Close();
            }
            return listResult;
        }

        /// <summary>
        /// Retrieve holder infos
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>HolderInfoPdseaResponse</returns>
        [HttpPost]
        [ResponseType(typeof(HolderInfoPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(HolderInfoPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getholderinfo")]
        public IHttpActionResult getHolderInfo(PdsHolderQuery oQuery)
        {
            // Exceptions from getHolderInfo2 get the same 403, 401 or 400 mapping as in Exist.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                HolderInfoPdseaResponse oResponse = getHolderInfo2(oQuery);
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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Retrieve password status and type of authentication
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>HolderInfoPdseaResponse</returns>
        HolderInfoPdseaResponse getHolderInfo2(PdsHolderQuery oQuery)
        {
            HolderInfoPdseaResponse fResponse = new HolderInfoPdseaResponse();
            // Double authentication can be reported only when the tenant's
            // AuthenticationProcessVersion setting equals this exact string.
            bool dblAuth = MyConfig.AppSettings(ActionContext.ActionArguments["Tenant"] as string, "AuthenticationProcessVersion") == "RALDEVIOLoginWeb";
            using (var oConn = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string))
            {
                oConn.MyOpen();
                UserEntity oUserContext = new UserEntity();
                oUserContext.Check(this.ActionContext, oConn, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // INIT is 1 when the stored password is neither null nor empty, and 0 otherwise.
                // FAC_PTR_PWD is read alongside it for the double-authentication flag.
                var oCom = new OleDbCommand() { Connection = oConn, CommandText = "SELECT CASE WHEN NULLIF(PWD_PTR_PWD, '') IS NOT NULL THEN 1 ELSE 0 END as INIT, FAC_PTR_PWD FROM S_PTR_PWD WHERE ALI_PTR=?" };
                oCom.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.holdercode;
                var oDR = oCom.ExecuteReader();
                // With no row for the holder, both flags keep their default value of false.
                if (oDR.Read())
                {
                    // The provider may type the CASE result as int or as decimal. Unboxing needs
                    // the exact type, so the field type picks the cast.
                    System.Type field_type = oDR.GetFieldType(0);
                    object obj = oDR["INIT"];
                    fResponse.initialized = field_type == typeof(int) ? ((int)obj != 0) : ((decimal)obj != decimal.Zero);
                    // FAC_PTR_PWD is unboxed as decimal. dblauth is true only when the tenant
                    // setting matches and that column is non-zero.
                    fResponse.dblauth = dblAuth && (decimal)oDR["FAC_PTR_PWD"] != decimal.Zero;
                }
                oDR.Close();
                oCom.Dispose();
                oConn.Close();
            }
            return fResponse;
        }
        /// <summary>
        /// Get all the reference consult transaction
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>RefTransactionPdseaResponse</returns>
        [HttpPost]
        [ResponseType(typeof(RefTransactionPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(RefTransactionPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getrefconsulttransactionlist")]
        public IHttpActionResult GetRefConsultTransactionList(RemittanceQuery oQuery)
        {
            // Exceptions from GetRefConsultTransactionList2, including those raised by the
            // remittance lookup it calls, are mapped to 403, 401 or 400.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                RefTransactionPdseaResponse oResponse = GetRefConsultTransactionList2(oQuery);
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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Get all the remittances of a doc
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>RefRemittancePdseaResponse</returns>
        private RefRemittancePdseaResponse GetRefConsultRemittanceList(RemittanceQuery oQuery)
        {
            // Builds one RefRemittance per REMISETAB node. Its ID, record count and refused record
            // lists come from '~'-separated lists in PDSREF, taken at the node's position. When
            // ViewOtherFile returns zero, remlist stays null and the caller skips all processing.
            RefRemittancePdseaResponse fResponse = new RefRemittancePdseaResponse();
            try
            {
                UserEntity oUserContext = new UserEntity();
                oUserContext.Check(this.ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // This is the only XSApiConnect call on the transaction path, and it runs before
                // any document manager call made by either method.
                this.XSApiConnect();

                XSWebApiLib.XSAPIDocManager docConsult = new XSWebApiLib.XSAPIDocManager();
                docConsult.Entity = oQuery.entitycode;
                docConsult.UserName = oQuery.holdercode;

                if (docConsult.ViewOtherFile(oQuery.id.ToString(), oQuery.guid, oQuery.linesperpage.ToString()) != 0)
                {
                    // The detail XML is closed with "</root>" here before loading. The resolver is
                    // set to null so that no external resources are fetched while parsing.
                    string strdetail = docConsult.FileDetail + "</root>";
                    XmlDocument doc2 = new XmlDocument();
                    doc2.XmlResolver = null;
                    doc2.LoadXml(strdetail);
                    string[] remiseListRemList = null;
                    string[] remiseListRecList = null;
                    string[] remiseListRejListRem = null;
                    string[] remiseListRejListOp = null;
                    string strSepMil = "";
                    string strSepDec = "";

                    // If several PDSREF nodes exist, the values of the last one win.
                    foreach (XmlNode remiseParam in doc2.SelectNodes("//root/PDSREF"))
                    {
                        fResponse.nbremise = Convert.ToInt32(remiseParam["NREMISE"].InnerText);
                        strSepMil = remiseParam["SEPMIL"].InnerText;
                        if (string.IsNullOrEmpty(strSepMil))
                            strSepMil = " ";
                        strSepDec = remiseParam["SEPDEC"].InnerText;
                        // The four '~' lists are parallel to the REMISETAB nodes. Entry i
                        // describes the i-th node, so each list needs at least as many entries as
                        // there are nodes, or the indexing below throws.
                        remiseListRemList = remiseParam["REMISELIST"].InnerText.Split('~');
                        remiseListRecList = remiseParam["RECORDNBLIST"].InnerText.Split('~');
                        remiseListRejListRem = remiseParam["REFUSALRECLIST"].InnerText.Split('~');
                        remiseListRejListOp = remiseParam["OPTRREFRECLIST"].InnerText.Split('~');
                    }
                    fResponse.sepmil = strSepMil;
                    fResponse.sepdec = strSepDec;
                    int index = 0;
                    List<RefRemittance> listRemRef = new List<RefRemittance>();
                    foreach (object o in doc2.SelectNodes("//root/PDSREF/REMISETAB"))
                    {
                        XmlNode remiseItem = (XmlNode)o;
                        RefRemittance oRemittanceRef = new RefRemittance();

                        int recnb = 0;
                        if (remiseListRemList != null)
                            oRemittanceRef.remid = Convert.ToInt32(remiseListRemList[index]);

                        if (remiseListRecList != null)
                        {
                            recnb = Convert.ToInt32(remiseListRecList[index]);
                            oRemittanceRef.recordnb = recnb;
                        }

                        List<string> rejListRem = new List<string>();
                        List<string> rejListOp = new List<string>();
                        if (remiseListRejListRem != null && remiseListRejListRem.Length != 0)
                        {
                            // Each entry holds ';'-separated record IDs. Empty pieces, such as one
                            // from a trailing ';', are dropped.
                            string[] temp = remiseListRejListRem[index].Split(';');
                            for (int i = 0; i < temp.Length; i++)
                            {
                                if (temp[i] != "")
                                    rejListRem.Add(temp[i]);
                            }
                        }
                        if (remiseListRejListOp != null && remiseListRejListOp.Length != 0)
                        {
                            string[] temp = remiseListRejListOp[index].Split(';');
                            for (int i = 0; i < temp.Length; i++)
                            {
                                if (temp[i] != "")
                                    rejListOp.Add(temp[i]);
                            }

                        }

                        string remtatus = "";
                        // When the first refused ID of a list starts with "H", the whole
                        // remittance is refused and only that list is kept. The remittance list is
                        // checked before the operation list.
                        if (rejListRem.Count > 0 && rejListRem[0].StartsWith("H"))
                        {
                            remtatus = "R";
                            oRemittanceRef.refusalreclist = rejListRem;
                        }
                        else if (rejListOp.Count > 0 && rejListOp[0].StartsWith("H"))
                        {
                            remtatus = "R";
                            oRemittanceRef.refusalreclist = rejListOp;
                        }
                        else
                        {
                            // Otherwise, the two lists are merged without duplicates, and the
                            // remittance list's order comes first.
                            List<string> refusalreclist = new List<string>();
                            if (rejListRem.Count > 0)
                            {
                                foreach (string a in rejListRem)
                                {
                                    refusalreclist.Add(a);
                                }
                            }
                            if (rejListOp.Count > 0)
                            {
                                foreach (string a in rejListOp)
                                {
                                    if (!refusalreclist.Contains(a))
                                        refusalreclist.Add(a);
                                }
                            }
                            // Example: with recnb 3, remittance list "2;5" and operation list
                            // "5;7", the merged list is {2,5,7}, which has 3 entries, so the
                            // status is "R"; with recnb 4 it would be "M". No refusals and a
                            // record count of 0 also give "R".
                            remtatus = recnb == refusalreclist.Count ? "R" : "M";
                            oRemittanceRef.refusalreclist = refusalreclist;
                        }
                        oRemittanceRef.remstatus = remtatus;
                        listRemRef.Add(oRemittanceRef);
                        index++;
                    }
                    fResponse.remlist = listRemRef;
                }
            }
            catch
            {
                throw;
            }
            return fResponse;
        }
        /// <summary>
        /// Get all the reference consult transactions
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>RefTransactionPdseaResponse</returns>
        private RefTransactionPdseaResponse GetRefConsultTransactionList2(RemittanceQuery oQuery)
        {
            // Lists remittances with status "R" as rejected IDs. For the other remittances that
            // have refused records, it fetches page 1 of their records and returns the refused
            // ones with their column data.
            RefTransactionPdseaResponse fResponse = new RefTransactionPdseaResponse();

            UserEntity oUserContext = new UserEntity();
            oUserContext.Check(this.ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
            // The thread culture follows the holder's language, and it stays set for the rest of
            // the request on this thread.
            Thread.CurrentThread.CurrentCulture = new CultureInfo(oUserContext.m_language);

            // This manager is used only after GetRefConsultRemittanceList below has run
            // XSApiConnect.
            XSWebApiLib.XSAPIDocManager docConsult = new XSWebApiLib.XSAPIDocManager();
            docConsult.Entity = oQuery.entitycode;
            docConsult.UserName = oQuery.holdercode;

            RefRemittancePdseaResponse oRemippa = this.GetRefConsultRemittanceList(oQuery);
            try
            {

                if (oRemippa.remlist != null)
                {
                    List<string> remrej = new List<string>();
                    List<RefTransactionRecord> translist = new List<RefTransactionRecord>();
                    foreach (RefRemittance rem in oRemippa.remlist)
                    {
                        int remid = rem.remid;
                        // A fully refused remittance is only listed by ID. Its records are not
                        // fetched.
                        if (rem.remstatus == "R")
                        {
                            remrej.Add(remid.ToString());
                            continue;
                        }
                        else if (rem.refusalreclist != null && rem.refusalreclist.Count > 0)
                        {
                            // Only the first page is requested, so refused records beyond
                            // linesperpage rows are not returned.
                            int npage = 1;
                            // With id 42 and remittance 3, this gives
                            // "<PDSREF>42<REMISE>3</REMISE><PAGE>1</PAGE><ORDERCOL></ORDERCOL></PDSREF>".
                            string xmlconsult = string.Format("<PDSREF>{0}<REMISE>{1}</REMISE><PAGE>{2}</PAGE><ORDERCOL></ORDERCOL></PDSREF>", oQuery.id, remid, npage);
                            if (docConsult.ConsultParaphBuildXmlList(xmlconsult, oQuery.linesperpage.ToString()) != 0)
                            {
                                string strList = docConsult.XmlList + "</root>";
                                XmlDocument doc2 = new XmlDocument();
                                doc2.XmlResolver = null;
                                doc2.LoadXml(strList);
                                //ncol
                                foreach (XmlNode remList in doc2.SelectNodes("//root/pdsref/remise/cp"))
                                {
                                    // colamount, ncol, header and nrecord are overwritten for each
                                    // consulted remittance, so the response carries the values of
                                    // the last one.
                                    fResponse.colamount = Convert.ToInt32(remList["colamount"].InnerText);
                                }

                                //get header on the first line
                                XmlNodeList listParphCol = doc2.SelectNodes("//root/pdsref/remise/cp/title");
                                int ncol = listParphCol.Count;
                                fResponse.ncol = ncol;
                                string strHeader = "";
                                foreach (XmlNode col in listParphCol)
                                {
                                    // Titles "Name", "IBAN" and "Amount" give the header
                                    // "Name;IBAN;Amount".
                                    if (string.IsNullOrEmpty(strHeader))
                                        strHeader = col.InnerText;
                                    else
                                        strHeader += string.Format(";{0}", col.InnerText);
                                }
                                fResponse.header = strHeader;

                                //get records list
                                XmlNodeList listRec = doc2.SelectNodes("//root/pdsref/remise/cp/record");
                                // This counts every record on the page, refused or not.
                                fResponse.nrecord = listRec.Count;
                                foreach (XmlNode rec in listRec)
                                {
                                    string recid = rec["id"].InnerText;
                                    // A record is kept once for each matching ID in the refusal
                                    // list. The merged lists hold no duplicates, but an "H" list
                                    // kept as is may hold some.
                                    foreach (string rejid in rem.refusalreclist)
                                    {
                                        if (rejid == recid)
                                        {
                                            RefTransactionRecord oTransactionRef = new RefTransactionRecord();
                                            oTransactionRef.transtatus = "";
                                            oTransactionRef.remid = remid;
                                            oTransactionRef.id = rejid;
                                            oTransactionRef.amount = rec["montant"].InnerText;
                                            oTransactionRef.notes = rec["notes"].InnerText;

                                            List<string> coldata = new List<string>();

                                            // Column data starts at child node 9 of each record.
                                            // With ncol 3, children 9, 10 and 11 are read, so each
                                            // record needs ncol + 9 child nodes.
                                            for (int nc = 9; nc < ncol + 9; nc++)
                                            {
                                                coldata.Add(rec.ChildNodes[nc].InnerText);
                                            }
                                            oTransactionRef.coldata = coldata;
                                            translist.Add(oTransactionRef);

                                        }
                                    }
                                }
                            }
                        }
                    }
                    // translist stays null when no refused record matched, rather than being an
                    // empty list.
                    if (translist.Count > 0)
                    {
                        fResponse.translist = translist;
                    }
                    fResponse.sepmil = oRemippa.sepmil;
                    fResponse.sepdec = oRemippa.sepdec;
                    fResponse.nbremise = oRemippa.nbremise;
                    // nbrefremise counts only the remittances skipped as refused ("R").
                    fResponse.nbrefremise = remrej.Count;
                    fResponse.remlist = remrej;
                }
            }
            catch (Exception)
            {

                throw;
            }
            return fResponse;
        }
        /// <summary>
        /// Get all the remittances of a doc with their totals and header data
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>RemittanceAsDetailPdseaResponse</returns>
        private RemittanceAsDetailPdseaResponse GetRemittanceAsDetailList2(RemittanceQuery oQuery)
        {
            // Reads the document's header settings from PDSREF and one totals entry per REMISETAB
            // node. All values are taken from the XML as given, with only integers converted.
            // Unlike the refusal path, this method calls XSApiConnect itself.
            RemittanceAsDetailPdseaResponse fResponse = new RemittanceAsDetailPdseaResponse();

            UserEntity oUserContext = new UserEntity();
            oUserContext.Check(this.ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
            Thread.CurrentThread.CurrentCulture = new CultureInfo(oUserContext.m_language);
            this.XSApiConnect();

            XSWebApiLib.XSAPIDocManager docConsult = new XSWebApiLib.XSAPIDocManager();
            docConsult.Entity = oQuery.entitycode;
            docConsult.UserName = oQuery.holdercode;

            // A zero return means failure. The manager's error string is thrown, and
            // GetRemittanceAsDetailList returns it as a 400.
            if (docConsult.ViewOtherFile(oQuery.id.ToString(), oQuery.guid, oQuery.linesperpage.ToString()) == 0)
            {
                throw new Exception(docConsult.ErrorString);
            }
            XmlDocument doc2 = new XmlDocument();
            doc2.XmlResolver = null;
            doc2.LoadXml(docConsult.FileDetail + "</root>");
            // Header fields are overwritten by each PDSREF node, so the last one wins. A missing
            // child element makes the indexer return null and the read throw.
            foreach (XmlNode remiseParam in doc2.SelectNodes("//root/PDSREF"))
            {
                fResponse.nbremise = Convert.ToInt32(remiseParam["NREMISE"].InnerText);
                fResponse.virement = Convert.ToInt32(remiseParam["VIREMENT"].InnerText);
                fResponse.rang = Convert.ToInt32(remiseParam["RANG"].InnerText);
                fResponse.decnb = Convert.ToInt32(remiseParam["DECNB"].InnerText);
                // TRI is a flag: any value other than "0", including an empty one, turns
                // issortamount on.
                fResponse.issortamount = remiseParam["TRI"].InnerText != "0";
                // An empty thousands separator is replaced by a space, as in
                // GetRefConsultRemittanceList.
                fResponse.sepmil = string.IsNullOrEmpty(remiseParam["SEPMIL"].InnerText) ? " " : remiseParam["SEPMIL"].InnerText;
                fResponse.sepdec = remiseParam["SEPDEC"].InnerText;
                fResponse.ptrname = remiseParam["PTRNAME"].InnerText;
                fResponse.currencyref = remiseParam["CURRENCYREF"].InnerText;
            }
            fResponse.remlist = new List<RemittanceAsDetail>();
            // The remittance order follows the REMISETAB nodes. Totals stay strings exactly as
            // formatted in the XML.
            foreach (XmlNode remiseItem in doc2.SelectNodes("//root/PDSREF/REMISETAB"))
            {
                RemittanceAsDetail oRemittance = new RemittanceAsDetail();
                oRemittance.remid = Convert.ToInt32(remiseItem["ID"].InnerText);
                oRemittance.hp_ref = remiseItem["HPREF"].InnerText;
                oRemittance.hp_name = remiseItem["HPNAME"].InnerText;
                oRemittance.hp_account = remiseItem["HPACCOUNT"].InnerText;
                oRemittance.hp_ultimate = remiseItem["HPULTIMATE"].InnerText;
                oRemittance.hp_date = remiseItem["HPDATE"].InnerText;
                oRemittance.recordnb = Convert.ToInt32(remiseItem["RECORDNB"].InnerText);
                oRemittance.currency = remiseItem["CURRENCY"].InnerText;
                oRemittance.decnb = Convert.ToInt32(remiseItem["DECNB"].InnerText);
                oRemittance.amountot = remiseItem["AMOUNTTOT"].InnerText;
                oRemittance.signedtot = remiseItem["SIGNEDTOT"].InnerText;
                oRemittance.refusedtot = remiseItem["REFUSEDTOT"].InnerText;
                oRemittance.pendingtot = remiseItem["PENDINGTOT"].InnerText;
                oRemittance.othptracctot = remiseItem["OTHPTRACCTOT"].InnerText;
                oRemittance.othptrreftot = remiseItem["OTHPTRREFTOT"].InnerText;
                // The refused amount list starts empty and is not filled here.
                oRemittance.reftransamountlist = new List<RefusedTransAmountList>();
                fResponse.remlist.Add(oRemittance);
            }
            return fResponse;
        }

        /// <summary>
        /// Get all the remittance of a doc with details
        /// </summary>
        /// <param name="oQuery">Parameters of the request</param>
        /// <returns>RemittanceAsDetailPdseaResponse</returns>
        [HttpPost]
        [ResponseType(typeof(RemittancePdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(RemittancePdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        [Route("getremittanceasdetaillist")]
        public IHttpActionResult GetRemittanceAsDetailList(RemittanceQuery oQuery)
        {
            // Exceptions from GetRemittanceAsDetailList2, including its thrown manager error, are
            // mapped to 403, 401 or 400 with the message.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                RemittanceAsDetailPdseaResponse oResponse = GetRemittanceAsDetailList2(oQuery);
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
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
    }
}
