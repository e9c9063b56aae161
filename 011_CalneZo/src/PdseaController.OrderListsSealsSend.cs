/*
 * Serves the order-list, seal-list and send endpoints. Each public action validates the posted
 * query, calls a private worker, and maps errors to responses: ForbiddenException becomes 403,
 * UnauthorizedAccessException becomes 401, and any other exception becomes 400 with a message. The
 * five list actions differ only in the list code they pass to getorderslist. That method checks
 * the user, ensures a connection GUID through XSApiConnect, asks XSAPIDocManager for an XML list
 * and maps every file node to a FilePdseaResponse. XSApiConnect caches the GUID per holder code in
 * MemoryCache.Default and keeps it in LockGUID, which GetSealList2 passes to its lock, process and
 * unlock calls. Seal XML is turned into JSON by serializing an XmlDocument and patching the text
 * so PDSREF comes out as an array.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Caching;
using System.Security;
using System.Threading;
using System.Text;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;
using System.Xml;
using Newtonsoft.Json;
using System.Xml.Linq;

namespace CalneZo
{
    public partial class PdseaController : ApiController
    {
        /// <summary>
        /// Returns the rejected orders by passing the list code "Rjct" to getorderslist. Among the
        /// actions here, only this one rewrites a particular exception into a fixed message instead
        /// of returning the exception's own text.
        /// </summary>
        [Route("getrejectedorderslist")]
        [HttpPost]
        [ResponseType(typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getrejectedorderslist(OrdersListPdseaQuery oQuery)
        {
            try
            {
                // Invalid model binding returns 400 with the model state before any user check or
                // connection attempt is made.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                var oResponse = getorderslist(oQuery, "Rjct");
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
                // An exception with exactly this HResult is reported as "Signature service is
                // unavailable", the same text XSApiConnect throws when it gets no GUID; every
                // other exception keeps ex.Message.
                string errormessage = ex.HResult == -2147467261 ? "Signature service is unavailable" : ex.Message;
                return BadRequest(errormessage);
            }
        }

        /// <summary>
        /// Same flow as the rejected list, with list code "Disc". Every error other than 401 or 403
        /// returns 400 with the raw exception message.
        /// </summary>
        [Route("getrefusedorderslist")]
        [HttpPost]
        [ResponseType(typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getrefusedorderslist(OrdersListPdseaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                var oResponse = getorderslist(oQuery, "Disc");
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
        /// Same flow with list code "AFBlock"; the code string goes unchanged into the first
        /// argument of BuildXmlList.
        /// </summary>
        [Route("getblockedorderslist")]
        [HttpPost]
        [ResponseType(typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getblockedorderslist(OrdersListPdseaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var oResponse = getorderslist(oQuery, "AFBlock");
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
        /// Same flow with list code "Lock"; only the list code distinguishes this action from the
        /// other list actions.
        /// </summary>
        [Route("getlockedorderslist")]
        [HttpPost]
        [ResponseType(typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getlockedorderslist(OrdersListPdseaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var oResponse = getorderslist(oQuery, "Lock");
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
        /// Same flow with list code "Arcv"; paging and filter come from the query exactly as in the
        /// other list actions.
        /// </summary>
        [Route("getarchivedorderslist")]
        [HttpPost]
        [ResponseType(typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(OrdersListPdseaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getarchivedorderslist(OrdersListPdseaQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var oResponse = getorderslist(oQuery, "Arcv");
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
        /// Reads certificate settings from an XML fragment of sibling certificate elements. The
        /// fragment is wrapped in a synthetic root because it may have several top-level elements
        /// and XDocument.Parse needs exactly one. Every child must contain CN, SERIAL, CSCPROV,
        /// CSCPATH and RECALERT. Malformed XML or a missing element throws inside the try, so the
        /// caller gets the object with settings left at its initial value rather than an exception.
        /// </summary>
        CertificatesSettings GetCertificatesSettings(string xml)
        {
            CertificatesSettings result = new CertificatesSettings();
            try
            {
                XDocument doc = XDocument.Parse("<root>" + xml + "</root>");
                IEnumerable<CertificateInfo> certs = from cert in doc.Root.Elements()
                                                     select new CertificateInfo
                                                     {
                                                         // The query is lazy, so these lookups run only when
                                                         // ToArray enumerates it, which is still inside the
                                                         // try; recalert is true only for the exact text "1".
                                                         cn = cert.Element("CN").Value,
                                                         serial = cert.Element("SERIAL").Value,
                                                         cscprov = cert.Element("CSCPROV").Value,
                                                         cscpath = cert.Element("CSCPATH").Value,
                                                         recalert = cert.Element("RECALERT").Value == "1"
                                                     };
                result.settings = certs.ToArray();
                return result;
            }
            catch
            {

            }
            // Reached only after an exception, since the success path returns earlier.
            return result;

        }

        /// <summary>
        /// Turns one file's seal-list XML into a JSON string, or returns an empty string when the
        /// text holds no &lt;PDSREF&gt; element.
        /// </summary>
        string getSealList(string SealList)
        {
            string PDSSEAL_INFOResultat = string.Empty;
            // l'option FN_STATUS est renseignée
            if (SealList.IndexOf("<PDSREF>") != -1)
            {
                // Text before the first <PDSREF> is dropped and only the part up to the first ';'
                // is kept, e.g. "x<PDSREF>A<GUID>g</GUID></PDSREF>;y" leaves
                // "<PDSREF>A<GUID>g</GUID></PDSREF>".
                string[] seallines = SealList.Substring(SealList.IndexOf("<PDSREF>")).Split(';');
                XmlDocument sldoc = new XmlDocument();
                // The synthetic root lets several sibling PDSREF elements load as one document.
                sldoc.LoadXml("<root>" + seallines[0] + "</root>");
                // Json.NET writes mixed text under "#text", so the example becomes
                // {"root":{"PDSREF":{"#text":"A","GUID":"g"}}}. After renaming "#text" to "id" it
                // reads {"root":{"PDSREF":{"id":"A","GUID":"g"}}}.
                PDSSEAL_INFOResultat = JsonConvert.SerializeObject(sldoc);
                PDSSEAL_INFOResultat = PDSSEAL_INFOResultat.Replace("#text", "id");
                // A single PDSREF becomes {"root":{"PDSREF":[{"id":"A","GUID":"g"}]} and finally
                // {"PDSREF":[{"id":"A","GUID":"g"}]}. With two PDSREF elements Json.NET already
                // emits an array, so the text ends in "}]}}". The "}]}}" replacement then trims it
                // so the brace count matches once the root prefix is removed.
                PDSSEAL_INFOResultat = PDSSEAL_INFOResultat.Replace("\"PDSREF\":{", "\"PDSREF\":[{");
                PDSSEAL_INFOResultat = PDSSEAL_INFOResultat.Replace("}}}", "}]}");
                PDSSEAL_INFOResultat = PDSSEAL_INFOResultat.Replace("}]}}", "}]}");
                PDSSEAL_INFOResultat = PDSSEAL_INFOResultat.Replace("{\"root\":", "");
            }
            return PDSSEAL_INFOResultat;
        }

        /// <summary>
        /// Builds one page of a file list of the given type. Check runs before XSApiConnect, and
        /// the thread culture is first set to the user's language. The culture actually read for
        /// dates and default number formats is the one in effect after GetThreadLocale. Failures
        /// inside the try are logged and rethrown to the calling action.
        /// </summary>
        private OrdersListPdseaResponse getorderslist(OrdersListPdseaQuery oQuery, string typelist)
        {
            OrdersListPdseaResponse oResult = new OrdersListPdseaResponse();

            UserEntity oUser = new UserEntity();
            oUser.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            XSApiConnect();
            Thread.CurrentThread.CurrentCulture = new CultureInfo(oUser.m_language);
            XSWebApiLib.XSAPIDocManager docmanager = new XSWebApiLib.XSAPIDocManager() { Entity = oQuery.entitycode, UserName = oQuery.holdercode };
            try
            {
                S_TFI_Filter oUserParametersForFilter = new S_TFI_Filter();
                oUserParametersForFilter.m_language = oUser.m_language;
                // The client filter is turned into a database clause using the user's language.
                string filterclause = DbFilterClause.ToString(oQuery.filter, oUserParametersForFilter);
                // Paging from and limit are passed as strings. A zero return means failure and
                // leads to the else branch, which throws ErrorString.
                if (docmanager.BuildXmlList(typelist, "", filterclause, "", oQuery.paging.from.ToString(), oQuery.paging.limit.ToString()) != 0)
                {
                    // These flags make response-level certificate and password data come from the
                    // first file that provides them, so later files do not overwrite it.
                    bool certchecked = true;
                    bool passwordchecked = true;
                    GetThreadLocale();
                    CultureInfo culture = Thread.CurrentThread.CurrentCulture;
                    DateTime dateResult;
                    oResult.files = new List<FilePdseaResponse>();
                    // XmlList is closed here with "</root>", so the parse succeeds only when the
                    // list text opens a root element and leaves it unclosed.
                    string xml = docmanager.XmlList + "</root>";
                    XmlDocument xdoc = new XmlDocument();
                    // With no resolver, LoadXml does not fetch external entities or DTDs
                    // referenced by the list text.
                    xdoc.XmlResolver = null;
                    xdoc.LoadXml(xml);
                    XmlNodeList nodelist = xdoc.SelectNodes("//root/refcurrency");
                    // When the list has a refcurrency node, currency formatting comes from the
                    // list; the other three nodes are read only in that case, and each is
                    // optional.
                    if (nodelist.Count > 0)
                    {
                        oResult.currency = nodelist[0].InnerText;
                        nodelist = xdoc.SelectNodes("//root/nbdeccurrency");
                        if (nodelist.Count > 0) oResult.nbdeccurrency = Convert.ToInt32(nodelist[0].InnerText);
                        nodelist = xdoc.SelectNodes("//root/septhousand");
                        // An empty thousands separator is replaced by a single space, so this
                        // branch never returns an empty septhousand when the node exists.
                        if (nodelist.Count > 0) oResult.septhousand = string.IsNullOrEmpty(nodelist[0].InnerText) ? " " : nodelist[0].InnerText;
                        nodelist = xdoc.SelectNodes("//root/sepdecimal");
                        if (nodelist.Count > 0) oResult.sepdecimal = nodelist[0].InnerText;
                    }
                    else
                    {
                        // Without refcurrency, currency stays empty and the separators and decimal
                        // digits come from the culture's currency format. For example, group ",",
                        // decimal "." and 2 digits are returned as is.
                        NumberFormatInfo numberFormatInfo = culture.NumberFormat;
                        oResult.currency = "";
                        oResult.septhousand = numberFormatInfo.CurrencyGroupSeparator;
                        oResult.sepdecimal = numberFormatInfo.CurrencyDecimalSeparator;
                        oResult.nbdeccurrency = numberFormatInfo.CurrencyDecimalDigits;
                    }
                    // Each file element becomes one FilePdseaResponse, in document order. The
                    // XmlNode indexer returns null for a missing child, so a missing field throws
                    // and fails the whole request. Convert.ToInt32 and ToInt64 throw the same way
                    // on non-numeric or empty text.
                    XmlNodeList nodelistfiles = xdoc.SelectNodes("//root/file");
                    foreach (XmlNode xmlfile in nodelistfiles)
                    {
                        FilePdseaResponse oFile = new FilePdseaResponse();


                        oFile.id = xmlfile["ref"].InnerText;
                        oFile.paraphsealstatus = Convert.ToInt32(xmlfile["paraphsealstatus"].InnerText);
                        oFile.paraphsealinfos = getSealList(xmlfile["paraphsealinfos"].InnerXml);
                        // All flag children follow one rule: the text "0" means false, and any
                        // other text, including empty, means true.
                        oFile.islocked = xmlfile["lock"].InnerText == "0" ? false : true;
                        oFile.locktype = Convert.ToInt32(xmlfile["locktype"].InnerText);
                        oFile.lockdescription = xmlfile["lockdesc"].InnerText;
                        oFile.fullid = xmlfile["refstring"].InnerText;
                        // Numbered columns are item elements selected by their i attribute.
                        // SelectSingleNode returns null when no item has that number, which also
                        // ends the request with an exception.
                        oFile.appid = xmlfile.SelectSingleNode("item[@i=1001]").InnerText;
                        oFile.entitycode = xmlfile.SelectSingleNode("item[@i=1002]").InnerText;
                        oFile.protocolname = xmlfile.SelectSingleNode("item[@i=1003]").InnerText;
                        oFile.servicecode = xmlfile.SelectSingleNode("item[@i=1004]").InnerText;
                        oFile.clientcode = xmlfile.SelectSingleNode("item[@i=1005]").InnerText;
                        oFile.isinternalsignature = xmlfile["signint"].InnerText == "0" ? false : true;
                        oFile.bankcode = xmlfile.SelectSingleNode("item[@i=1006]").InnerText;
                        oFile.signaturerank = Convert.ToInt32(xmlfile["rank"].InnerText);
                        oFile.nbrsignatureneed = Convert.ToInt32(xmlfile["nbptr"].InnerText);
                        oFile.externalreference = xmlfile.SelectSingleNode("item[@i=1012]").InnerText;
                        // Of all the fields, only the previous reference has trailing whitespace
                        // removed.
                        oFile.previousreference = xmlfile.SelectSingleNode("item[@i=1013]").InnerText.TrimEnd();
                        oFile.filename = xmlfile.SelectSingleNode("item[@i=1007]").InnerText;
                        oFile.filelength = Convert.ToInt64(xmlfile.SelectSingleNode("item[@i=1008]").InnerText);

                        // TryParse uses the culture captured above and leaves dateResult at
                        // DateTime.MinValue when parsing fails.
                        string strdate = xmlfile.SelectSingleNode("item[@i=1014]").InnerText;
                        // previoussignaturedate is set only for non-empty text, so an empty value
                        // leaves its initial value. The three dates below are always assigned and
                        // become DateTime.MinValue for empty or unparsable text.
                        if (strdate != "")
                        {
                            DateTime.TryParse(strdate, culture, DateTimeStyles.None, out dateResult);
                            oFile.previoussignaturedate = dateResult;
                        }
                        DateTime.TryParse(xmlfile.SelectSingleNode("item[@i=1015]").InnerText, culture, DateTimeStyles.None, out dateResult);
                        oFile.vexecutiondate = dateResult;
                        DateTime.TryParse(xmlfile.SelectSingleNode("item[@i=1009]").InnerText, culture, DateTimeStyles.None, out dateResult);
                        oFile.credate = dateResult;
                        DateTime.TryParse(xmlfile.SelectSingleNode("item[@i=1010]").InnerText, culture, DateTimeStyles.None, out dateResult);
                        oFile.prepadate = dateResult;
                        oFile.vurgent = xmlfile.SelectSingleNode("item[@i=1016]").InnerText;
                        oFile.vtotamount = xmlfile.SelectSingleNode("item[@i=1017]").InnerText;
                        oFile.vnbrtrn = Convert.ToInt32(xmlfile.SelectSingleNode("item[@i=1018]").InnerText);
                        oFile.vnbtotrn = Convert.ToInt32(xmlfile["vnbtotrn"].InnerText);
                        oFile.dbvtotamount = xmlfile["dbvtotamount"].InnerText;

                        oFile.isarchived = xmlfile["arcv"].InnerText == "0" ? false : true;
                        oFile.isbinary = xmlfile["bin"].InnerText == "0" ? false : true;
                        oFile.isrefused = xmlfile["disc"].InnerText == "0" ? false : true;
                        oFile.isrejected = xmlfile["rjct"].InnerText == "0" ? false : true;
                        oFile.issaved = xmlfile["saved"].InnerText == "0" ? false : true;
                        oFile.isallowedparaph = xmlfile["paraphaccfct"].InnerText == "0" ? false : true;
                        oFile.isallowedunitaryoperation = xmlfile["paraphopeunitacc"].InnerText == "0" ? false : true;
                        oFile.isallowedwaiting = xmlfile["allowedwaiting"].InnerText == "0" ? false : true;

                        // Unlike pki below, secprot is cast to the enum directly with no range
                        // test.
                        oFile.secprottype = (SignatureSecurityProtocol)Convert.ToInt32(xmlfile["secprot"].InnerText);

                        int pkitype_int = Convert.ToInt32(xmlfile["pki"].InnerText);
                        // pki values outside 0 to 6 map to PkiType.None; for example, 7 or -1 give
                        // None, while 3 is cast as is.
                        if ((pkitype_int < 0) || (pkitype_int > 6))
                        {
                            oFile.pkitype = PkiType.None;
                        }
                        else
                        {
                            oFile.pkitype = (PkiType)Convert.ToInt32(xmlfile["pki"].InnerText);
                        }

                        // A seal algorithm is read from autacksealalgo only for the Cadesbes,
                        // Pkcs7 and Smime protocols. Every other protocol gets NotApplicable, and
                        // that child is not read.
                        if ((oFile.secprottype == SignatureSecurityProtocol.Cadesbes)
                            || (oFile.secprottype == SignatureSecurityProtocol.Pkcs7)
                            || (oFile.secprottype == SignatureSecurityProtocol.Smime)
                            )
                        {
                            oFile.sealalgo = (SignatureSealAgo)Convert.ToInt32(xmlfile["autacksealalgo"].InnerText);
                        }
                        else
                        {
                            oFile.sealalgo = SignatureSealAgo.NotApplicable;
                        }
                        // A password-protocol file never feeds the certificate block below, and a
                        // non-password file never feeds the password block.
                        bool isPassword = oFile.secprottype == SignatureSecurityProtocol.Password;

                        // The first non-password file with non-empty certinfo supplies
                        // certslistinfo and expalert for the whole response. A missing certinfo
                        // child is tolerated here because the lookup is inside the try. If parsing
                        // throws, certchecked stays true and the next file tries again, though
                        // GetCertificatesSettings may already have set certslistinfo.
                        if (certchecked && !isPassword)
                        {
                            try
                            {
                                string certinfo = xmlfile["certinfo"].InnerText;
                                if (!string.IsNullOrEmpty(certinfo))
                                {
                                    oResult.certslistinfo = GetCertificatesSettings(certinfo);
                                    XElement doc = XDocument.Parse("<root>" + certinfo + "</root>").Root.Element("CERT");
                                    // Only the first CERT element's EXPALERT is read. With no CERT
                                    // element expalert is 0, and a non-integer value throws into
                                    // the catch below.
                                    oResult.expalert = doc != null ? int.Parse(doc.Element("EXPALERT").Value) : 0;
                                    certchecked = false;
                                }
                            }
                            catch
                            {

                            }
                        }

                        // The first password-protocol file supplies the password hash and the
                        // double-factor flag (p2f not "0"); later password files leave these
                        // response fields untouched.
                        if (passwordchecked && isPassword)
                        {
                            oResult.passwordhash = xmlfile["password"].InnerText;
                            oResult.isdoublefactors = xmlfile["p2f"].InnerText == "0" ? false : true;
                            passwordchecked = false;
                        }
                        oFile.currency = xmlfile["currency"].InnerText;
                        oFile.fileamount = xmlfile["fileamount"].InnerText;
                        // The currency suffix is stripped from the amount, e.g. "1200.50 USD" with
                        // currency "USD" becomes "1200.50". An amount without that space-prefixed
                        // code stays unchanged.
                        if (!string.IsNullOrEmpty(oFile.fileamount) && !string.IsNullOrEmpty(oFile.currency))
                        {
                            oFile.fileamount = oFile.fileamount.Replace(" " + oFile.currency, "");
                        }
                        oFile.maxamountdisplay = xmlfile["maxamountdisplay"].InnerText == "0" ? false : true;
                        oFile.isallowededit = xmlfile["edit"].InnerText == "0" ? false : true;
                        oFile.isalloweddelete = xmlfile["delete"].InnerText == "0" ? false : true;
                        oFile.isallowedextract = xmlfile["extract"].InnerText == "0" ? false : true;
                        oFile.guid = xmlfile["guid"].InnerText;
                        oFile.iscancelled = xmlfile["annul"].InnerText == "0" ? false : true;
                        oFile.cancelnote = xmlfile["annulnote"].InnerText;
                        oFile.editstatus = Convert.ToInt32(xmlfile["editstatus"].InnerText);
                        oFile.editguid = xmlfile["editguid"].InnerText;
                        oFile.ticketstatus = Convert.ToInt32(xmlfile["ticketstatus"].InnerText);
                        oFile.ticketguid = xmlfile["ticketguid"].InnerText;
                        oFile.ticketresumestatus = Convert.ToInt32(xmlfile["ticketresumestatus"].InnerText);
                        oFile.ticketresumeguid = xmlfile["ticketresumeguid"].InnerText;
                        oFile.paraphstatus = Convert.ToInt32(xmlfile["paraphstatus"].InnerText);
                        oFile.paraphguid = xmlfile["paraphguid"].InnerText;

                        oFile.description = xmlfile.SelectSingleNode("item[@i=1019]").InnerText;

                        oFile.holdername = xmlfile["fullsign1"].InnerText;
                        oFile.entityname = xmlfile["nomvps"].InnerText;
                        oFile.clientname = xmlfile["nomclient"].InnerText;
                        oFile.issupervisor = xmlfile["superviseur"].InnerText == "0" ? false : true;

                        oFile.extreference0 = xmlfile.SelectSingleNode("item[@i=1020]").InnerText;
                        oFile.extreference1 = xmlfile.SelectSingleNode("item[@i=1021]").InnerText;
                        oFile.extreference2 = xmlfile.SelectSingleNode("item[@i=1022]").InnerText;
                        oFile.extreference3 = xmlfile.SelectSingleNode("item[@i=1023]").InnerText;
                        oFile.extreference4 = xmlfile.SelectSingleNode("item[@i=1024]").InnerText;
                        oFile.extreference5 = xmlfile.SelectSingleNode("item[@i=1025]").InnerText;
                        oFile.extreference6 = xmlfile.SelectSingleNode("item[@i=1026]").InnerText;
                        oFile.extreference7 = xmlfile.SelectSingleNode("item[@i=1027]").InnerText;
                        oFile.extreference8 = xmlfile.SelectSingleNode("item[@i=1028]").InnerText;
                        oFile.extreference9 = xmlfile.SelectSingleNode("item[@i=1029]").InnerText;
                        oFile.amountdev = xmlfile.SelectSingleNode("item[@i=1030]").InnerText;

                        oFile.servicename = xmlfile["libservice"].InnerText;

                        oFile.holdercodelock = xmlfile["userlock"].InnerText;
                        oFile.isantifraudrejected = xmlfile["afrjct"].InnerText == "0" ? false : true;
                        oResult.files.Add(oFile);

                    }


                }
                else
                {
                    // A zero result from BuildXmlList becomes an exception carrying the manager's
                    // ErrorString, which the catch below logs.
                    throw new Exception(docmanager.ErrorString);
                }
            }
            catch (Exception e)
            {
                // throw; rethrows the same exception object with its stack trace, so the calling
                // action's catch clauses match on its real type.
                ApiEventSource.Log.Failure("Get orders list : " + e.Message, e.Source, e.StackTrace);
                throw;
            }

            return oResult;
        }

        /// <summary>
        /// Ensures LockGUID holds a connection GUID. The holder and entity are read from the action
        /// arguments under the keys "UserName" and "Tenant". The cache key depends on the holder
        /// only, so holder "h1" uses "PDSLOCK:h1" whatever the entity.
        /// </summary>
        private void XSApiConnect()
        {
            string holdercode = ((Dictionary<string, object>)ActionContext.ActionArguments)["UserName"] as string;
            string cacheKey = string.Format("PDSLOCK:{0}", holdercode);
            //cacheKey = clef concatenation du mot "PDSLOCK" et holdercode
            string cachedGUID = (string)MemoryCache.Default.Get(cacheKey);
            // A cached GUID is reused without contacting the service.
            if (cachedGUID != null)
            {
                LockGUID = cachedGUID;
                return;
            }


            string entitycode = ((Dictionary<string, object>)ActionContext.ActionArguments)["Tenant"] as string;
            // The workgroup comes from per-entity configuration under "UmapiWorkGroup" and is sent
            // with the entity to obtain a new GUID.
            string workgroup = MyConfig.AppSettings(entitycode, "UmapiWorkGroup");
            XSWebApiLib.XSAPIConnect docconnect = new XSWebApiLib.XSAPIConnect();
            docconnect.ChangeWorkgroupAndGetGUID(workgroup, entitycode);
            LockGUID = docconnect.ConnexionGUID;
            // A null GUID throws before anything is cached, so the next call tries to connect
            // again.
            if (LockGUID == null)
            {
                throw new Exception("Signature service is unavailable");
            }
            // MaxValue as absolute expiration means the entry is not removed by time, only by
            // cache eviction or process end. AddOrGetExisting leaves in place an entry a
            // concurrent request stored first, while this instance keeps the GUID it just
            // received.
            MemoryCache.Default.AddOrGetExisting(cacheKey, LockGUID, DateTimeOffset.MaxValue);
        }

        /// <summary>
        /// Writes the JSON string from GetSealList2 directly as the body with content type
        /// application/json, so the already-formed JSON is not serialized again into a quoted
        /// string as Ok(string) would do.
        /// </summary>
        [Route("getseallist")]
        [HttpPost]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult GetSealList(SealListPdseaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                string result = GetSealList2(oQuery);
                var response = Request.CreateResponse(HttpStatusCode.OK);
                response.Content = new StringContent(result, Encoding.UTF8, "application/json");
                return ResponseMessage(response);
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
        /// Locks the requested files, processes them and returns their seal list as JSON, or "{}"
        /// when none is produced. The order is UserLockFileList, then ProcessFileList, then either
        /// UserUnlockFileList or reading SealList. funcCodeIndex carries the latest return code,
        /// and a final value of 0 throws the manager's ErrorString.
        /// </summary>
        private string GetSealList2(SealListPdseaStandardQuery oQuery)
        {
            string PDSEAResultat = "{}";

            UserEntity oUser = new UserEntity();
            oUser.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
            XSApiConnect();
            // Unlike getorderslist, this manager gets the cached ConnexionGUID, and LockGUID is
            // also passed explicitly to the lock and unlock calls.
            XSWebApiLib.XSAPIDocManager docmanager = new XSWebApiLib.XSAPIDocManager() { Entity = oQuery.entitycode, UserName = oQuery.holdercode, ConnexionGUID = LockGUID };
            try
            {
                // The ids are joined with commas, e.g. ["A","B"] gives "A,B", and the same string
                // serves for locking and unlocking.
                var reflist = string.Join(",", oQuery.ids.ToArray());
                var funcCodeIndex = docmanager.UserLockFileList(2, reflist, LockGUID);
                // A zero lock result skips processing and falls through to the final check, which
                // throws.
                if (funcCodeIndex != 0)
                {
                    string hcaElement = string.Empty;
                    // The optional hca block comes before the file references. Each value is
                    // escaped, and a null value yields an empty element because null interpolates
                    // as empty text.
                    if (oQuery.hca != null)
                    {
                        hcaElement = $"<HCASIGN>{XmlText(oQuery.hca.signature)}</HCASIGN><HCANEWCERTAUTH>{XmlText(oQuery.hca.newautcert)}</HCANEWCERTAUTH><HCANEWCERTCHIF>{XmlText(oQuery.hca.newenccert)}</HCANEWCERTCHIF><HCACERTVALUE>{XmlText(oQuery.hca.certvalue)}</HCACERTVALUE><HCACN>{XmlText(oQuery.hca.commonname)}</HCACN>";
                    }
                    // Zip pairs each id with the guid at the same position and stops at the
                    // shorter list, so unmatched entries are left out of the XML while still being
                    // part of reflist.
                    var xmllist = oQuery.ids.Zip(oQuery.guids, (r, id) => new { ref_ = r, id }).ToList();
                    var xml = hcaElement;
                    foreach (var nom in xmllist)
                    {
                        // For ids ["A"] and guids ["g"], this appends
                        // <PDSREF>A<GUID>g</GUID></PDSREF>.
                        xml += "<PDSREF>" + XmlText(nom.ref_) + "<GUID>" + XmlText(nom.id) + "</GUID></PDSREF>";
                    }
                    funcCodeIndex = docmanager.ProcessFileList(xml);
                    // Only -1 leads to unlocking or seal-list handling; any other non-zero value
                    // returns "{}" unchanged.
                    if (funcCodeIndex == -1)
                    {
                        // SignAction 3 unlocks the files and returns "{}", and a zero unlock
                        // result is caught by the final check.
                        if (docmanager.SignAction == 3)
                        {
                            funcCodeIndex = docmanager.UserUnlockFileList(reflist, LockGUID);
                        }
                        else
                        {
                            // l'option FN_STATUS est renseignée
                            string SealList = docmanager.SealList;
                            // Same XML-to-JSON patching as getSealList, except that the whole text
                            // from the first <PDSREF> is kept instead of only the part before the
                            // first ';'.
                            if (SealList.IndexOf("<PDSREF>") != -1)
                            {
                                XmlDocument sldoc = new XmlDocument();
                                sldoc.LoadXml("<root>" + SealList.Substring(SealList.IndexOf("<PDSREF>")) + "</root>");
                                PDSEAResultat = JsonConvert.SerializeObject(sldoc);
                                PDSEAResultat = PDSEAResultat.Replace("#text", "id");
                                PDSEAResultat = PDSEAResultat.Replace("\"PDSREF\":{", "\"PDSREF\":[{");
                                PDSEAResultat = PDSEAResultat.Replace("}}}", "}]}");
                                PDSEAResultat = PDSEAResultat.Replace("}]}}", "}]}");
                                PDSEAResultat = PDSEAResultat.Replace("{\"root\":", "");
                            }
                        }

                    }
                }

                // A failed lock, a zero ProcessFileList result and a failed unlock all end here.
                if (funcCodeIndex == 0)
                {
                    throw new Exception(docmanager.ErrorString);
                }
            }
            catch (Exception)
            {
                throw;
            }


            return PDSEAResultat;
        }

        /// <summary>
        /// SecurityElement.Escape replaces &lt;, &gt;, &amp;, quotes and apostrophes in the value's
        /// string form so it can be embedded as XML text. Null stays null, which concatenation and
        /// interpolation then treat as empty.
        /// </summary>
        private static string XmlText(object value)
        {
            return value == null ? null : SecurityElement.Escape(value.ToString());
        }

        /// <summary>
        /// Validates the model and delegates to Send2. Success returns an empty 200 response, and
        /// errors follow the same 403, 401 and 400 mapping as the other actions.
        /// </summary>
        [Route("send")]
        [HttpPost]
        [ResponseType(typeof(NoPayloadResponse))]
        [SwaggerResponse(HttpStatusCode.OK)]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Send(SendPdseaStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                Send2(oQuery);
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
    }
}
