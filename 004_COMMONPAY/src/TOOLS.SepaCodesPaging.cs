/*
 * Checks short payment codes against fixed lists, wraps lookups on the COM country and currency
 * objects, and builds paging SQL, paging XML and filter conditions on the shared TOOLS class. The
 * country object is cached in m_objCountry and reused across calls, while each currency call makes
 * its own object; most lookups pass the thread locale. GetPagination sums NUMELMNT counts from a
 * query into a page navigation element, LimitSql hands paging to the native LimitSqlW call, and
 * LimiteRow builds ROW_NUMBER paging itself. FormatRequest and FormatRequestWithException read the
 * stored selection clauses of a filter and append them to a caller's WHERE builder, doubling
 * quotes inside literals through m_FormatQuote first.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

using System;
using System.Runtime.InteropServices;

namespace COMMONPAY
{
	// ================================================================================================
	// CLASSE      : TOOLS
	// TITRE       : Outils
	// DESCRIPTION : Classe proposant diverses fonctions utilitaires
	// ================================================================================================

	public partial class TOOLS
	{

        /// <summary>
        /// The match is exact and case-sensitive; null is turned into empty, so null, empty,
        /// lowercase or padded values all reach the default and return false.
        /// </summary>
        public bool IsEcomotifDE(string p_strEcoMotif)
        {
            // The result starts true and only the default branch clears it, so a listed code keeps
            // true.
            bool returnValue = true;
            switch (p_strEcoMotif ?? "")
            {
                case "U":
                case "V":
                case "W":
                    {
                        break;
                    }

                default:
                    {
                        returnValue = false;
                        break;
                    }
            }

            return returnValue;
        }

        /// <summary>
        /// Same scheme over six two-letter codes, so "go" or "GO " returns false.
        /// </summary>
        public bool IsEcomotifNL(string p_strEcoMotif)
        {
            bool returnValue = true;
            switch (p_strEcoMotif ?? "")
            {
                case "GO":
                case "TR":
                case "DK":
                case "ER":
                case "OV":
                case "SE":
                    {
                        break;
                    }

                default:
                    {
                        returnValue = false;
                        break;
                    }
            }

            return returnValue;
        }

        /// <summary>
        /// Codes must be exactly two digits as listed: "01" returns true but "1" returns false, and
        /// gaps such as "10", "13" or "99" are rejected.
        /// </summary>
        public bool IsProductCode(string p_strProductCode)
        {
            bool returnValue = true;
            switch (p_strProductCode ?? "")
            {
                case "00":
                case "01":
                case "02":
                case "03":
                case "04":
                case "05":
                case "06":
                case "07":
                case "08":
                case "09":
                case "11":
                case "12":
                case "21":
                case "22":
                case "24":
                case "25":
                case "26":
                case "27":
                case "28":
                case "29":
                case "32":
                case "33":
                case "34":
                case "35":
                case "41":
                case "42":
                case "43":
                case "51":
                case "61":
                case "62":
                case "63":
                case "64":
                case "65":
                case "66":
                case "67":
                case "68":
                case "69":
                case "71":
                case "75":
                case "78":
                case "79":
                case "89":
                case "95":
                case "97":
                    {
                        break;
                    }

                default:
                    {
                        returnValue = false;
                        break;
                    }
            }

            return returnValue;
        }

        public string GetSEPAZoneSQLList()
        {
            // The country object is created on first use and kept for later calls on this
            // instance.
            if (m_objCountry == null)
                m_objCountry = new SERVEROBRLib.Country();
            // The COM result is cast, not converted, so a return that is not a string throws
            // InvalidCastException.
            return (string)m_objCountry.GetSEPAZoneSQLList((uint)TOOLS.GetThreadLocale());
        }

        public string GetCountryNameFromCountryCode(string p_strCountryCode)
        {
            string returnValue = null;

            if (m_objCountry == null)
                m_objCountry = new SERVEROBRLib.Country();

            // A null code throws on Trim. Blank or whitespace-only input returns an empty string
            // without calling the COM object.
            if (string.IsNullOrEmpty(p_strCountryCode.Trim()))
            {
                returnValue = "";
            }
            else if (p_strCountryCode.Length == 2)
            {
                // Only an untrimmed length of exactly two reaches the lookup, so " FR" or "FRA"
                // returns an empty string.
                returnValue = (string)m_objCountry.GetNameFromIsoCountryCode(p_strCountryCode, (uint)TOOLS.GetThreadLocale());
            }
            else
            {
                returnValue = "";
            }

            return returnValue;
        }

        public string GetNameFromIsoCurrencyCode(string p_strCurrencyCode)
        {

            string returnValue = null;
            SERVEROBRLib.currency currencyCls;
            // A new currency object is made on every call, even when the input check below returns
            // empty.
            currencyCls = new SERVEROBRLib.currency();

            // As with the country name, null throws and blank input gives empty; here exactly
            // three untrimmed characters are required, e.g. "EUR".
            if (string.IsNullOrEmpty(p_strCurrencyCode.Trim()))
            {
                returnValue = "";
            }
            else if (p_strCurrencyCode.Length == 3)
            {
                returnValue = (string)currencyCls.GetNameFromIsoCurrencyCode(p_strCurrencyCode, (uint)TOOLS.GetThreadLocale());
            }
            else
            {
                returnValue = "";
            }
            currencyCls = null;
            return returnValue;
        }

        public string GetDeviseCodeFromCountryCode(string p_strCountryCode)
        {
            string returnValue = null;
            SERVEROBRLib.currency currencyCls;

            currencyCls = new SERVEROBRLib.currency();

            if (string.IsNullOrEmpty(p_strCountryCode.Trim()))
            {
                returnValue = "";
            }
            else if (p_strCountryCode.Length == 2)
            {
                // Unlike the name lookups, this call takes no locale.
                returnValue = (string)currencyCls.GetIsoFromIsoCountryCode(p_strCountryCode) ;
            }
            else
            {
                returnValue = "";
            }
            currencyCls = null;
            return returnValue;
        }

        public string FormatISOAmount(string p_strCurrency, double p_dblAmount)
        {
            SERVEROBRLib.currency currencyCls;
            currencyCls = new SERVEROBRLib.currency();
            // No input checks: both values go straight to the COM formatter and its result is
            // returned as is.
            return currencyCls.FormatIsoAmount(p_strCurrency, p_dblAmount);
        }

        public bool IsCountryInSEPAZone(string p_strCountry)
        {
            if (m_objCountry == null)
                m_objCountry = new SERVEROBRLib.Country();

            // Uses the cached country object; ToBoolean follows VB rules, so a nonzero number or
            // the text "True" gives true.
            return Conversions.ToBoolean(m_objCountry.IsInSEPAZone(p_strCountry, (uint)TOOLS.GetThreadLocale()));
        }

        #region "Fonction liées à la pagination et aux requêtes"

        public string LimitSql(string p_strSQL, string p_strPageSize, string p_strPageNum, Int16 p_iTypeDb)
        {
            string returnValue = null;
            int lPageSize;
            int lPageNum;
            int lngLen;
            IntPtr ptrPointer = IntPtr.Zero;
            string strLimitSQL = null;
            try
            {
                // max page = default
                if (string.IsNullOrEmpty(p_strPageSize))
                {
                    // A null or empty size gives 20 rows and a null or empty page gives page 1; a
                    // non-numeric string throws in Conversions.ToInteger before any memory is
                    // allocated.
                    lPageSize = 20;
                }
                else
                {
                    lPageSize = Conversions.ToInteger(p_strPageSize);
                }
                // page 1 = default
                if (string.IsNullOrEmpty(p_strPageNum))
                {
                    lPageNum = 1;
                }
                else
                {
                    lPageNum = Conversions.ToInteger(p_strPageNum);
                }

                // The buffer holds the query length plus 1024 characters at two bytes each, e.g. a
                // 500-character query gets 1524 characters, 3048 bytes.
                lngLen = p_strSQL.Length + 1024;
                ptrPointer = Marshal.AllocHGlobal(2 * lngLen);
                ZeroMemory(ptrPointer, (uint)lngLen);
                // The native call is told one character less than the buffer so a terminating null
                // fits; when it returns false the query is returned unpaged.
                if (LimitSqlW(p_strSQL, lPageSize, lPageNum, ptrPointer, lngLen - 1, p_iTypeDb))
                {
                    // The result is read from the buffer up to its first null character.
                    strLimitSQL = string.Copy(Marshal.PtrToStringUni(ptrPointer));
                }
                else
                {
                    strLimitSQL = string.Copy(p_strSQL);
                }
                returnValue = strLimitSQL;
            }
            finally
            {
                // Once allocated, the buffer is freed on every path, including when the native
                // call or the read throws.
                if (ptrPointer != IntPtr.Zero)
                    Marshal.FreeHGlobal(ptrPointer);
            }
            return returnValue;
        }

        #region "Fonctionnalités liées à la pagination de liste de résultats"

        /// <summary>
        /// Ceiling division with a floor of one page: 45 items at 20 per page give 45 / 20 = 2
        /// remainder 5, so 3 pages; 40 give exactly 2; zero or negative counts give 1. A zero page
        /// size throws DivideByZeroException once there are items.
        /// </summary>
        private long m_GetMaxPage(long p_intNumElmt, long p_intPageSize)
        {
            long returnValue;

            if (p_intNumElmt > 0L)
            {
                if (p_intNumElmt % p_intPageSize == 0L)
                {
                    returnValue = p_intNumElmt / p_intPageSize;
                }
                else
                {
                    returnValue = p_intNumElmt / p_intPageSize + 1L;
                }
            }
            else
            {
                returnValue = 1L;
            }

            return returnValue;
        }

        /// <summary>
        /// Counts rows by summing the NUMELMNT column over every row p_strSQL returns, so the query
        /// may give one total or several partial counts. A supplied p_oCmd is reused and its
        /// connection left open; otherwise a connection is opened on p_strDsnFi and closed here.
        /// </summary>
        public string GetPagination(string p_strCurrentPage, string p_strPageSize, string p_strSQL, ref ADODB.Command p_oCmd, string p_strDsnFi = "")
        {
            var strXmlModel = new System.Text.StringBuilder("", 4096);

            ADODB.Recordset oGetRecordset = null;
            long longNumElmt;
            long longMaxPages;
            object recordsAffected;
            object parameters = Type.Missing;

            // Ajout des paramètres p_oCommand et p_strDsnFi
            ADODB.Connection oConnection = null;
            ADODB.Command oCommand = null;

            if (p_oCmd == null)
            {
                oConnection = new ADODB.Connection();
                oCommand = new ADODB.Command();
                oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient;
                oConnection.Open(p_strDsnFi, "", "", -1);
                oCommand.ActiveConnection = oConnection;
                oCommand.CommandText = p_strSQL;
                oGetRecordset = oCommand.Execute(out recordsAffected, ref parameters, -1);
            }
            else
            {
                p_oCmd.CommandText = p_strSQL;
                oGetRecordset = p_oCmd.Execute(out recordsAffected, ref parameters, -1);
            }

            longNumElmt = 0L;
            while (!(oGetRecordset.EOF))
            {
                longNumElmt = longNumElmt + Conversions.ToLong(oGetRecordset.Fields["NUMELMNT"].Value);
                oGetRecordset.MoveNext();
            }
            oGetRecordset.Close();
            oGetRecordset = null;
            // Only the command and connection made here are released; the caller's command stays
            // usable.
            if (p_oCmd == null)
            {
                if (oCommand != null)
                    oCommand = null;
                if (oConnection != null)
                {
                    if (oConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                        oConnection.Close();
                    oConnection = null;
                }
            }
            strXmlModel.Append("<pagination>");
            strXmlModel.Append("<pagesize>");
            // The size is written as given, so an empty value gives an empty pagesize element
            // while the page count below falls back to 20.
            strXmlModel.Append(p_strPageSize);
            strXmlModel.Append("</pagesize>");
            strXmlModel.Append("<numelmt>");
            strXmlModel.Append(longNumElmt.ToString());
            strXmlModel.Append("</numelmt>");

            // For 45 elements and size "20", maxpages is 3.
            longMaxPages = m_GetMaxPage(longNumElmt, Conversions.ToLong(string.IsNullOrEmpty(p_strPageSize) ? "20" : p_strPageSize));
            if (longMaxPages == 1L)
            {
                strXmlModel.Append("<maxpages>1</maxpages>");
            }
            else
            {
                strXmlModel.Append("<maxpages>");
                strXmlModel.Append(longMaxPages.ToString());
                strXmlModel.Append("</maxpages>");
            }

            // Without a current page, page 1 is written, plus nextpage 2 only when more than one
            // page exists.
            if (string.IsNullOrEmpty(p_strCurrentPage))
            {
                strXmlModel.Append("<currentpage>1</currentpage>");
                if (longMaxPages > 1L)
                {
                    strXmlModel.Append("<nextpage>2</nextpage>");
                }
            }
            else
            {
                strXmlModel.Append("<currentpage>");
                // The current page is written as given; it is converted only below, when there are
                // several pages.
                strXmlModel.Append(p_strCurrentPage);
                strXmlModel.Append("</currentpage>");

                if (longMaxPages > 1L)
                {
                    // Page 3 of 5 emits prepage 2 and nextpage 4, page 5 of 5 only prepage 4, and
                    // page 1 or lower nextpage 2. The page is not clamped, so page 7 of 5 emits
                    // prepage 6 and no nextpage.
                    if (Conversions.ToLong(p_strCurrentPage) > 1L)
                    {
                        strXmlModel.Append("<prepage>");
                        strXmlModel.Append((Conversions.ToLong(p_strCurrentPage) - 1L).ToString());
                        strXmlModel.Append("</prepage>");

                        if (Conversions.ToLong(p_strCurrentPage) < longMaxPages)
                        {
                            strXmlModel.Append("<nextpage>");
                            strXmlModel.Append((Conversions.ToLong(p_strCurrentPage) + 1L).ToString());
                            strXmlModel.Append("</nextpage>");
                        }
                    }
                    else
                    {
                        strXmlModel.Append("<nextpage>2</nextpage>");
                    }
                }
            }
            strXmlModel.Append("</pagination>");
            return strXmlModel.ToString();
        }

        /// <summary>
        /// Wraps the query in a subselect that adds a ROW_NUM column ordered by p_strOrderBy and
        /// keeps the page's rows: page 3 of size 20 keeps rows 41 to 60. Without a page number the
        /// range is 0 to the page size, i.e. the first page. p_strPageSize must be numeric in both
        /// cases.
        /// </summary>
        public string LimiteRow(string p_strSQL, string p_strPageSize, string p_strPageNum, string p_strOrderBy, Int16 p_iTypeDb)
        {

            var strModelRow = new System.Text.StringBuilder("", 2048);
            int inNumDeb = 0;
            int inNumFin = 0;
            if (!string.IsNullOrEmpty(p_strPageNum))
            {
                inNumDeb = (Conversions.ToInteger(p_strPageNum) - 1) * Conversions.ToInteger(p_strPageSize) + 1;
                inNumFin = Conversions.ToInteger(p_strPageNum) * Conversions.ToInteger(p_strPageSize);
            }
            else
            {
                inNumFin = Conversions.ToInteger(p_strPageSize);
            }
            strModelRow.Append("SELECT * FROM (");
            // The column is inserted before the first " FROM " in any letter case; if the text has
            // none, IndexOf gives -1 and Insert throws ArgumentOutOfRangeException.
            strModelRow.Append(p_strSQL.Insert((p_strSQL.IndexOf(" FROM ", System.StringComparison.OrdinalIgnoreCase)), ", ROW_NUMBER() OVER(order by " + p_strOrderBy + ") AS ROW_NUM "));
            strModelRow.Append(") TABPAGE WHERE ROW_NUM >= ");
            strModelRow.Append(inNumDeb);
            strModelRow.Append(" AND ROW_NUM <= ");
            strModelRow.Append(inNumFin);

            return strModelRow.ToString();
        }

        #endregion

        /// <summary>
        /// Appends to the caller's builder, without resetting it, one row per LIEN_NTF entry of
        /// p_strVpName with AUTMODW = 1 and OPPOSITION = 0, its alias and label in CDATA sections
        /// inside lstnotif. When no row matches, an empty lstnotif element is still appended.
        /// </summary>
        public void GetLstNotif(ref ADODB.Command p_oCmd, ref System.Text.StringBuilder p_strXml, string p_strVpName)
        {

            System.Text.StringBuilder strReq = new System.Text.StringBuilder("", 512);
            strReq.Append("SELECT ALIASNTF,ALIASLIBELLE FROM LIEN_NTF WHERE VPNAME = '");
            // Quotes are doubled because the name is concatenated into the SQL; a null name
            // becomes empty.
            strReq.Append((p_strVpName ?? "").Replace("'", "''"));
            strReq.Append("' AND AUTMODW = 1 AND OPPOSITION = 0");
            p_oCmd.CommandText = strReq.ToString();
            ADODB.Recordset oGetRecordset = default;
            object recordsAffected;
            object parameters = Type.Missing;
            oGetRecordset = p_oCmd.Execute(out recordsAffected, ref parameters, -1);
            p_strXml.Append("<lstnotif>");
            while (!(oGetRecordset.EOF))
            {
                p_strXml.Append("<row><alias><![CDATA[");
                p_strXml.Append(oGetRecordset.Fields["ALIASNTF"].Value.ToString());
                p_strXml.Append("]]></alias>");
                p_strXml.Append("<label><![CDATA[");
                p_strXml.Append(oGetRecordset.Fields["ALIASLIBELLE"].Value.ToString());
                p_strXml.Append("]]></label></row>");
                oGetRecordset.MoveNext();
            }
            p_strXml.Append("</lstnotif>");
            oGetRecordset.Close();
            oGetRecordset = null;
        }

        /// <summary>
        /// Appends the VIR_TEMPLATE names with AS_IMPORT = 1 for p_strVpName and the given
        /// VIR_TYPE, sorted by name, as rows of lstmodimp.
        /// </summary>
        public void GetModelImp(ref ADODB.Command p_oCmd, ref System.Text.StringBuilder p_strXml, string p_strVpName, string p_strTypeData)
        {
            System.Text.StringBuilder strReq = new System.Text.StringBuilder("", 512);
            strReq.Append("SELECT TEMPLATE_NAME FROM VIR_TEMPLATE WHERE VPNAME='");
            strReq.Append((p_strVpName ?? "").Replace("'", "''"));
            strReq.Append("'");
            strReq.Append(" AND AS_IMPORT=1 AND VIR_TYPE=");
            // The type is converted to an integer before it is added, so a non-numeric value
            // throws before the query runs.
            strReq.Append(Conversions.ToInteger(p_strTypeData));
            strReq.Append(" ORDER BY TEMPLATE_NAME ASC");
            p_oCmd.CommandText = strReq.ToString();
            ADODB.Recordset oGetRecordset = default;
            object recordsAffected;
            object parameters = Type.Missing;
            oGetRecordset = p_oCmd.Execute(out recordsAffected, ref parameters, -1);
            p_strXml.Append("<lstmodimp>");
            while (!(oGetRecordset.EOF))
            {
                p_strXml.Append("<row><name><![CDATA[");
                p_strXml.Append(oGetRecordset.Fields["TEMPLATE_NAME"].Value.ToString());
                p_strXml.Append("]]></name>");
                p_strXml.Append("</row>");
                oGetRecordset.MoveNext();
            }
            p_strXml.Append("</lstmodimp>");
            oGetRecordset.Close();
            oGetRecordset = null;
        }

        // contrôles sur le formatage des quotes et des apostrophes
        private void m_FormatQuote(ref string p_strSelection)
        {
            // Doubles single quotes inside the literals of one stored clause. Three shapes are
            // handled: in ('a','b'), in (1,2) and like 'x'; any other clause is only trimmed. The
            // literal values are pulled out first, then each 'value' in the clause is replaced by
            // the value with its quotes doubled.
            string[] tabCaracteres = null;
            int i;
            bool handle = true;

            p_strSelection = p_strSelection.Trim();

            // première partie = gestion de "in ("
            if (p_strSelection.Contains("in ('"))
            {
                // For COL in ('A','O'B') the text between the first ( and the last character is
                // 'A','O'B'; turning ',' into a comma gives 'A,O'B', which splits into 'A and O'B'
                // whose outer quotes are then stripped, leaving A and O'B, so the clause becomes
                // COL in ('A','O''B').
                tabCaracteres = checked(p_strSelection.Substring(p_strSelection.IndexOf('(') + 1, p_strSelection.Length - p_strSelection.IndexOf('(') - 2).Replace("','", ",").Split(','));
                if (tabCaracteres.Length >= 1)
                {
                    tabCaracteres[0] = tabCaracteres[0].Remove(0, 1);
                    checked
                    {
                        tabCaracteres[tabCaracteres.Length - 1] = tabCaracteres[tabCaracteres.Length - 1].Remove(tabCaracteres[tabCaracteres.Length - 1].Length - 1, 1);
                    }
                }
            }
            else if (p_strSelection.Contains("in ("))
            {
                // Unquoted items are split as they stand; the loop below changes only items that
                // appear between quotes, so numbers pass unchanged.
                tabCaracteres = checked(p_strSelection.Substring(p_strSelection.IndexOf('(') + 1, p_strSelection.Length - p_strSelection.IndexOf('(') - 2)).Split(',');
            }
            else if (p_strSelection.Contains("like '"))
            {
                // For NAME like 'O'B%' the text after like ' is O'B%'; its closing quote is cut
                // off and element 0 blanked, so the loop turns the clause into NAME like 'O''B%'.
                tabCaracteres = checked(p_strSelection.Replace("like '", "µ").Split('µ'));
                tabCaracteres[0] = "";
                tabCaracteres[1] = tabCaracteres[1].Remove(tabCaracteres[1].Length - 1, 1);
            }
            else
            {
                handle = false;
            }

            if (handle)
            {
                {
                    var withBlock = tabCaracteres;
                    int withBlock_To = withBlock.Length - 1;
                    // Each replacement runs over the whole clause, so a value that also appears
                    // quoted elsewhere in it is changed there too.
                    for (i = 0; i <= withBlock_To; i++)
                        p_strSelection = p_strSelection.Replace("'" + withBlock[i] + "'", "'" + withBlock[i].Replace("'", "''") + "'");
                }
            }
        }

        /// <summary>
        /// Appends every stored SELECTION of the filter to p_strSqlWhere, each prefixed with " AND
        /// " after m_FormatQuote, so the builder should already hold a condition for it to join. A
        /// filter with no rows appends nothing.
        /// </summary>
        public void FormatRequest(ref ADODB.Command p_oCmd, int p_iFilterId, ref System.Text.StringBuilder p_strSqlWhere)
        {

            ADODB.Recordset oGetRecordset = null;
            System.Text.StringBuilder strQuery = new System.Text.StringBuilder("", 256);
            strQuery.Append("SELECT SELECTION FROM ELEMENTPAY WHERE IDFILTER = ");
            strQuery.Append(p_iFilterId);
            p_oCmd.CommandText = strQuery.ToString();
            strQuery = null;
            object recordsAffected;
            object parameters = Type.Missing;
            oGetRecordset = p_oCmd.Execute(out recordsAffected, ref parameters, -1);
            string strSelectionTmp;
            while (!(oGetRecordset.EOF))
            {
                strSelectionTmp = oGetRecordset.Fields["SELECTION"].Value.ToString();
                m_FormatQuote(ref strSelectionTmp);
                p_strSqlWhere.Append(" AND ");
                p_strSqlWhere.Append(strSelectionTmp);
                oGetRecordset.MoveNext();
            }
            // fermeture du recordset
            oGetRecordset.Close();
            oGetRecordset = null;
            strSelectionTmp = null;
        }

        /// <summary>
        /// Like FormatRequest, except a row whose NATURE is a key of p_oHashExcept uses that
        /// entry's text instead, with the marker *$*EXCEPT*$* replaced by the raw selection and no
        /// quote handling. E.g. an entry X NOT IN (*$*EXCEPT*$*) with selection 1,2 appends AND X
        /// NOT IN (1,2).
        /// </summary>
        public void FormatRequestWithException(ref ADODB.Command p_oCmd, int p_iFilterId, ref System.Text.StringBuilder p_strSqlWhere, ref System.Collections.Hashtable p_oHashExcept)
        {

            ADODB.Recordset oGetRecordset = null;
            System.Text.StringBuilder strQuery = new System.Text.StringBuilder("", 256);
            strQuery.Append("SELECT SELECTION,NATURE FROM ELEMENTPAY WHERE IDFILTER = ");
            strQuery.Append(p_iFilterId);
            p_oCmd.CommandText = strQuery.ToString();
            strQuery = null;
            object recordsAffected;
            object parameters = Type.Missing;
            oGetRecordset = p_oCmd.Execute(out recordsAffected, ref parameters, -1);
            string strSelectionTmp;
            string strNature;
            while (!(oGetRecordset.EOF))
            {
                strNature = oGetRecordset.Fields["NATURE"].Value.ToString();
                strSelectionTmp = oGetRecordset.Fields["SELECTION"].Value.ToString();
                // The key lookup is an exact match on the NATURE text as read.
                if (p_oHashExcept.ContainsKey(strNature))
                {
                    p_strSqlWhere.Append(" AND ");
                    p_strSqlWhere.Append(p_oHashExcept[strNature].ToString().Replace("*$*EXCEPT*$*", strSelectionTmp));
                }
                else
                {
                    m_FormatQuote(ref strSelectionTmp);
                    p_strSqlWhere.Append(" AND ");
                    p_strSqlWhere.Append(strSelectionTmp);
                }
                oGetRecordset.MoveNext();
            }
            // fermeture du recordset
            oGetRecordset.Close();
            oGetRecordset = null;
            strSelectionTmp = null;
            strNature = null;
        }
        #endregion

    }
}
