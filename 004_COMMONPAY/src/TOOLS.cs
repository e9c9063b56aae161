/*
 * Shared helpers for the component: they build SQL text for ADODB commands, turn recordset fields
 * into XML fragments, hashtable strings or SQL literals, read XPath results into hashtables, and
 * format dates and amounts. Database methods take a caller-owned ADODB.Command by ref, overwrite
 * its CommandText and execute on it, so every query runs on the caller's connection. The type tags
 * written by SetDataToHash (DATE, STRING, DECIMAL) line up with the cases FormatValue turns into
 * SQL literals. Static fields are shared by every instance, while the COM references are per
 * instance and created lazily.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Text.RegularExpressions;
using System.Net;
using System.Reflection;
using ADODB;
using System.Security.Cryptography;
using Microsoft.VisualBasic.CompilerServices;

namespace COMMONPAY
{
	// Fonctions utilitaires du composant
	public partial class TOOLS
	{
		/// <summary>
		/// Per-instance COM references, all nulled by the constructor; m_objReturnCode is created
		/// on first use in TranslateCause and reused by that instance afterwards.
		/// </summary>
		private SERVEROBRLib.Profil m_objProfil;
		private SERVEROBRLib.Country m_objCountry;
		private SERVEROBRLib.ReturnCode m_objReturnCode;

		/// <summary>
		/// Returns the calling thread's locale identifier; the date formatters compare it with 1033
		/// to choose month-first or day-first output, and TranslateCause passes it to GetLabel.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto)]
		static extern int GetThreadLocale();

		[DllImport("kernel32.dll", SetLastError = true)]
		static extern void ZeroMemory(IntPtr handle, uint length);

		/// <summary>
		/// Native import taking SQL text, a page size and number, an output buffer pointer with its
		/// length and a database type, and reporting success as a bool.
		/// </summary>
		[DllImport("COMMON.dll", CharSet = CharSet.Unicode)]
		static extern bool LimitSqlW(string p_wzSQL,
																 int p_dwPageSize,
																 int p_dwPageNum,
																 IntPtr p_wzLimitSQL,
																 int p_iLenLimitSQL,
																 int p_iTypeDb);

		[DllImport("COMMON.dll")]
		static extern bool VerifyCpteLen(string p_strType,
																	 string p_strCntryCode,
																	 string p_strBicCode,
																	 int p_iCpteLen);
		/// <summary>
		/// Static, so the value is shared by all TOOLS instances in the process and starts as null.
		/// </summary>
		static string m_strKeyInfo = null;
		static System.Security.Cryptography.RSACryptoServiceProvider m_oRsa = null;
    /// <summary>
    /// Hashtable.Synchronized wraps each single read or write in a lock; being static, every
    /// instance sees the same table.
    /// </summary>
    static System.Collections.Hashtable m_xslCompil = System.Collections.Hashtable.Synchronized(new Hashtable());
    
    public TOOLS() : base()
		{

			m_objProfil = null;
			m_objCountry = null;
			m_objReturnCode = null;
		}

    /// <summary>
    /// Doubles every single quote so the value can sit inside a '...' SQL literal, e.g. O'Brien
    /// becomes O''Brien. Null is returned as is, and string concatenation then renders it as empty
    /// text, giving ''.
    /// </summary>
    private string m_SqlEscape(string p_strValue)
    {
      if (p_strValue == null)
      {
        return p_strValue;
      }
      return p_strValue.Replace("'", "''");
    }

    /// <summary>
    /// Runs a COUNT(*) on the caller's command and returns true when the count is zero. PAYMDTE
    /// counts MDTMASTER rows for the VPNAME; MASTERMDTE counts MANDAT rows for the VPNAME whose
    /// IDMANDATORI is null. Any other access string (the comparison is case-sensitive) returns
    /// false without querying.
    /// </summary>
    public bool IsMdtAccess(string p_strVpName,
                            ref ADODB.Command p_objCmd,
                            string p_strAccess)
    {
      bool l_blnAuthorized = false;
      object l_objRecAff;
      object l_objParams = Missing.Value;

      if (string.Compare(p_strAccess, "PAYMDTE") == 0)
      {
        p_objCmd.CommandText = "SELECT COUNT(*) FROM MDTMASTER WHERE MDTMASTER.VPNAME = '" + m_SqlEscape(p_strVpName) + "'";
        // Field 0 of the returned recordset holds the count; Conversions.ToLong converts the
        // variant before the zero test.
        if(Conversions.ToLong(p_objCmd.Execute(out l_objRecAff, ref l_objParams, -1).Fields[0].Value) == 0)
        {
          l_blnAuthorized = true;
        }
      }
      else if (string.Compare(p_strAccess, "MASTERMDTE") == 0)
      {
        p_objCmd.CommandText = "SELECT COUNT(*) FROM MANDAT WHERE MANDAT.IDMANDATORI IS NULL AND MANDAT.VPNAME = '" + m_SqlEscape(p_strVpName) + "'";
        if (Conversions.ToLong(p_objCmd.Execute(out l_objRecAff, ref l_objParams, -1).Fields[0].Value) == 0)
        {
          l_blnAuthorized = true;
        }
      }

      return l_blnAuthorized;
    }

    /// <summary>
    /// Posts an empty body to the URL with three identity headers and returns the Hresult response
    /// header. A missing or empty header yields "OK", and any exception, including a null URL or an
    /// HTTP error status, yields "Error :" followed by the message, so the method reports failures
    /// as text.
    /// </summary>
    public string VerifSession(string p_strUrl, string p_strSageAuth, string p_strSageUsr, string p_strSageWkGrp)
    {
      WebClient myWebClient = new WebClient();
      string l_strResult = "OK";

      try
      {
        // ServicePointManager.SecurityProtocol is process-wide, so enabling TLS 1.0–1.2 here also
        // affects every later connection made in this AppDomain.
        if(p_strUrl.StartsWith("https", StringComparison.OrdinalIgnoreCase) == true)
        {
          // Pour authoriser SSL
          ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }
        
        // Sends the credentials of the current Windows identity to the server.
        myWebClient.UseDefaultCredentials = true;
        myWebClient.Headers.Add("SageAuth", p_strSageAuth);
        myWebClient.Headers.Add("SageUser", p_strSageUsr);
        myWebClient.Headers.Add("SageWkGrp", p_strSageWkGrp);
        // WebClient throws a WebException for a non-success status code, which the catch below
        // turns into the error string.
        myWebClient.UploadString(p_strUrl, "POST", "");

        l_strResult = myWebClient.ResponseHeaders.Get("Hresult");

        if (String.IsNullOrEmpty(l_strResult))
        {
          l_strResult = "OK";
        }
      }
      catch (Exception err)
      {
        l_strResult = "Error :" + err.Message;
      }
      return l_strResult;
    }

		/// <summary>
		/// Returns an XML string: the output of GetPagination for the count query, then an
		/// &lt;lsturl&gt; element with one &lt;row&gt; per BASEURL of the entity and module,
		/// holding an &lt;id&gt; built by GetStrToId and the URL in CDATA. The listing query is
		/// passed through LimitSql with the page size, page number and p_iDsnFiType before
		/// execution.
		/// </summary>
		public string ListBaseUrl(ref ADODB.Command p_oCmd,
															string p_strModule,
															string p_strEntity,
															string p_strCurrentPage,
															string p_strPageSize,
															short p_iDsnFiType)
    {
      StringBuilder l_strSQL = new StringBuilder("", 1024);
      ADODB.Recordset l_objRs = null;
      StringBuilder l_strXml = new StringBuilder("", 4096);
			StringBuilder l_strNumSQL = new StringBuilder("", 1024);
      object l_objRecAff;
      object l_objParams = Missing.Value;

      // The count uses the same VPNAME and SERVICE filters as the listing so the pagination totals
      // match the rows listed.
      l_strNumSQL.Append("Select COUNT(*) As NUMELMNT FROM LSTURLBASE ");
      l_strNumSQL.Append(" WHERE LSTURLBASE.VPNAME = '" + m_SqlEscape(p_strEntity) + "'" );
      l_strNumSQL.Append(" AND LSTURLBASE.SERVICE = '" + m_SqlEscape(p_strModule) + "'");


      l_strSQL.Append(" SELECT LSTURLBASE.BASEURL FROM LSTURLBASE");
      l_strSQL.Append(" WHERE LSTURLBASE.VPNAME = '" + m_SqlEscape(p_strEntity) + "'");
      l_strSQL.Append(" AND LSTURLBASE.SERVICE = '" + m_SqlEscape(p_strModule) + "'");
      // A fixed ORDER BY is needed so that each page of the limited query returns a deterministic
      // slice of the rows.
      l_strSQL.Append(" ORDER BY LSTURLBASE.BASEURL ASC ");
      
      l_strXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_strNumSQL.ToString(), ref p_oCmd, ""));

      p_oCmd.CommandText = LimitSql(l_strSQL.ToString(), p_strPageSize, p_strCurrentPage, p_iDsnFiType);
      l_strSQL.Remove(0, l_strSQL.Length);

      l_strXml.Append("<lsturl>");
      l_objRs = p_oCmd.Execute(out l_objRecAff, ref l_objParams, -1);
      // When the recordset is empty the result still contains an empty <lsturl></lsturl> element.
      if (l_objRs.EOF == false)
      {
        while (l_objRs.EOF == false)
        {
          l_strXml.Append("<row>");
          	l_strXml.Append("<id>");
            l_strXml.Append(GetStrToId(l_objRs.Fields["BASEURL"].Value.ToString()));
            l_strXml.Append("</id>");
            l_strXml.Append("<url><![CDATA["); 
            // Wrapping the URL in CDATA lets characters such as & and < pass without XML escaping.
            l_strXml.Append(l_objRs.Fields["BASEURL"].Value);
            l_strXml.Append("]]></url>");
          l_strXml.Append("</row>");

          l_objRs.MoveNext();
        }
      }
      // The recordset is closed before returning so the caller's command can run its next
      // statement.
      l_objRs.Close();
      l_objRs = null;

      l_strXml.Append("</lsturl>");
      l_strSQL = null;
			l_strNumSQL = null;
			
			return l_strXml.ToString();
    }

		/// <summary>
		/// Inserts one LSTURLBASE row with adExecuteNoRecords, so ADO builds no recordset; every
		/// value is quote-escaped and no transaction is opened here.
		/// </summary>
		public void CreateBaseUrl(ref ADODB.Command p_oCmd, string p_strUrl, string p_strModule, string p_strEntity)
		{
			StringBuilder l_strSQLIns = new StringBuilder("", 4096);
			object l_objRecAff;
			object l_objParams = Missing.Value;
			
			l_strSQLIns.Append("INSERT INTO LSTURLBASE (BASEURL,VPNAME,SERVICE) values ('" + m_SqlEscape(p_strUrl) + "','" + m_SqlEscape(p_strEntity) + "','" + m_SqlEscape(p_strModule) + "')");
			p_oCmd.CommandText = l_strSQLIns.ToString();
			p_oCmd.Execute(out l_objRecAff, ref l_objParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
			
			l_strSQLIns.Remove(0, l_strSQLIns.Length);
			l_strSQLIns = null;
			
		}
		
    /// <summary>
    /// Deletes base URLs of one entity and module inside a transaction on the caller's connection;
    /// p_iTrans receives the nesting level returned by BeginTrans. In "ALL" mode one DELETE uses
    /// p_strNbRefRq as the IN list, minus the keys in l_strConditionValues. Otherwise the keys in
    /// l_arrKey are decoded with GetIdToStr and deleted in batches.
    /// </summary>
    public bool DeleteBaseUrl(ref ADODB.Command p_oCmd,
        ref ADODB.Connection p_objConn,
        ref int p_iTrans,
        string p_strNbRef,
        string p_strNbRefRmv,
        string p_strNbRefAll,
        string p_strNbRefRq,
				string p_strModule,
        string p_strEntity)
    {

      bool l_blnRetour = default;
      StringBuilder l_strSQLDel = new StringBuilder("", 1024);
      StringBuilder l_strSQLPrm = new StringBuilder("", 512);
      int i, j;
      StringBuilder l_strConditionValues = new StringBuilder("", 2048);
      string[] l_arrKey = null;
      object l_objRecAff;
      object l_objParams = Missing.Value;

      // Entity and module filters shared by every DELETE built below, so no statement reaches rows
      // of another entity or service.
      l_strSQLPrm.Append(" AND LSTURLBASE.VPNAME = '" + m_SqlEscape(p_strEntity) + "'");
      l_strSQLPrm.Append(" AND LSTURLBASE.SERVICE = '" + m_SqlEscape(p_strModule) + "'");

      // goAsyncMode is handed l_strConditionValues and l_arrKey by reference before the
      // transaction opens; both branches below read them after it returns.
      goAsyncMode(p_strNbRefAll, p_strNbRefRq, p_strNbRefRmv, p_strNbRef, ref l_strConditionValues, ref l_arrKey, ref p_oCmd, "LSTURLBASE", "LSTURLBASE.BASEURL", "", true);

      p_iTrans = p_objConn.BeginTrans();
      // Exact, case-sensitive match on "ALL"; any other value takes the key-list branch.
      if (string.Compare(p_strNbRefAll, "ALL") == 0)
      {
        // p_strNbRefRq is appended to the IN clause as-is, so it must already be SQL list text.
        // When it is empty nothing is deleted, yet the transaction is still begun and committed.
        if (!string.IsNullOrEmpty(p_strNbRefRq))
        {
          l_strSQLDel.Append("DELETE FROM LSTURLBASE ");
          l_strSQLDel.Append(" WHERE LSTURLBASE.BASEURL in (");
          l_strSQLDel.Append(p_strNbRefRq);
          l_strSQLDel.Append(") " );
          l_strSQLDel.Append(l_strSQLPrm.ToString());
          if (l_strConditionValues.Length != 0)
          {
            l_strSQLDel.Append(" and LSTURLBASE.BASEURL not in (");
            l_strSQLDel.Append(l_strConditionValues.ToString());
            l_strSQLDel.Append(")");
          }

          p_oCmd.CommandText = l_strSQLDel.ToString();
          p_oCmd.Execute(out l_objRecAff, ref l_objParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
        }
      }
      else
        {
          var loopTo = l_arrKey.GetLength(0) - 1;
          // The loop starts at index 1, so l_arrKey[0] is skipped; an array of length 1 deletes
          // nothing. Each entry holds its encoded key after the first '=': for "k=abc", j is 1 and
          // Substring(2, 5 - 1 - 1) gives "abc".
          for (i = 1; i <= loopTo; i++)
          {
            j = l_arrKey[i].IndexOf('=');
            // Text already left in l_strConditionValues by goAsyncMode stays at the front of the
            // first batch, so the first key then takes the comma path.
            if (l_strConditionValues.Length == 0)
            {
              l_strConditionValues.Append("'");
              l_strConditionValues.Append(m_SqlEscape(GetIdToStr(l_arrKey[i].Substring(j + 1, l_arrKey[i].Length - 1 - j))));
              l_strConditionValues.Append("'");
            }
            else
            {
              l_strConditionValues.Append(",'");
              l_strConditionValues.Append(m_SqlEscape(GetIdToStr(l_arrKey[i].Substring(j + 1, l_arrKey[i].Length - 1 - j))));
              l_strConditionValues.Append("'");
            }

            // A batch is flushed once the quoted list passes 2500 characters or at the last index,
            // keeping each IN list bounded. With l_arrKey of length 4 and short keys, i runs from
            // 1 to 3 and a single DELETE is issued at i = 3. Clearing the list after each flush
            // lets the next batch start without a leading comma.
            if (l_strConditionValues.Length > 2500 | i == l_arrKey.GetLength(0) - 1)
            {
              l_strSQLDel.Append("DELETE FROM LSTURLBASE ");
              l_strSQLDel.Append(" WHERE LSTURLBASE.BASEURL in (");
              l_strSQLDel.Append(l_strConditionValues.ToString());
              l_strSQLDel.Append(") ");
              l_strSQLDel.Append(l_strSQLPrm.ToString());
              p_oCmd.CommandText = l_strSQLDel.ToString();
              l_strSQLDel.Remove(0, l_strSQLDel.Length);
              p_oCmd.Execute(out l_objRecAff, ref l_objParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
              l_strConditionValues.Remove(0, l_strConditionValues.Length);
            }
          }
        }
      p_objConn.CommitTrans();


      l_strSQLPrm = null;
      l_strSQLDel = null;
      l_strConditionValues = null;
      return l_blnRetour;
    }
		/// <summary>
		/// Splits the cause on single spaces and asks the COM ReturnCode object for the label of
		/// the first two tokens in the thread locale; extra tokens are ignored. Fewer than two
		/// tokens gives "", an empty label returns the input unchanged, and any exception,
		/// including a null input, gives "".
		/// </summary>
		public string TranslateCause(string p_strCause)
		{
			string l_strLabelCause = p_strCause;
			
			try
			{
				string[] l_strCause = p_strCause.Split(' ');

				if(l_strCause.Length < 2)
				{
					l_strLabelCause = "";
					return l_strLabelCause;
				}

				if (m_objReturnCode == null)
				{
					m_objReturnCode = new SERVEROBRLib.ReturnCodeClass();
				}

				string l_strTecLabel = Conversions.ToString(m_objReturnCode.GetLabel(l_strCause[0], l_strCause[1], Convert.ToUInt32(GetThreadLocale())));

				if (string.IsNullOrEmpty(l_strTecLabel))
				{
					l_strLabelCause = p_strCause;
					return l_strLabelCause;
				}

				l_strLabelCause = l_strTecLabel;
			}
			catch (Exception ex)
			{
				l_strLabelCause = "";
			}

			return l_strLabelCause;
		}
		
		/// <summary>
		/// DBNull becomes "", and any other value becomes its ToString() text.
		/// </summary>
		public string GetValueFromDbToStr(ref ADODB.Recordset p_oRs, string p_strField)
		{
			string l_strValue;
			
			if (p_oRs.Fields[p_strField].Value == System.DBNull.Value)
        	{
          		l_strValue = "";
        	}
        	else
        	{
          		l_strValue = p_oRs.Fields[p_strField].Value.ToString();
        	}
			
			return l_strValue;
		}
		
		/// <summary>
		/// Rewrites the value in place as SQL literal text for the given type (case-sensitive
		/// match). DBLSTRING turns an empty or null value into "null,null" and leaves other values
		/// unchanged. For other types an empty or null value becomes "null". Values starting with
		/// "{fn" are left untouched for STRING, DATE and DATETIME. Any type other than these goes
		/// through AmountToSql.
		/// </summary>
		public void FormatValue(ref string p_strValue, string p_strType)
		{
			if (string.Compare(p_strType, "DBLSTRING") == 0)
			{
				if (string.IsNullOrEmpty(p_strValue))
				{
					p_strValue = "null,null";
				}
			}
			else
			{
        		if (string.IsNullOrEmpty(p_strValue))
        		{
            		p_strValue = "null";
        		}
				else if (string.Compare(p_strType, "STRING") == 0)
				{
					if (p_strValue.StartsWith ("{fn") == false)
					{
						// The value is trimmed, its quotes are doubled and it gets an N prefix, so
						// a b'c becomes N'b''c'.
						p_strValue = "N'" + (p_strValue.Trim().Replace("'", "''")) + "'";
					}
				}
				else if (string.Compare(p_strType, "DATE") == 0)
				{
					if (p_strValue.StartsWith ("{fn") == false)
					{
						// Expects month at characters 0–1, day at 3–4 and year at 6–9, the
						// MM-dd-yyyy layout that SetDataToHash writes, and emits an ODBC {ts}
						// escape at midnight. Input shorter than 10 characters throws
						// ArgumentOutOfRangeException.
						p_strValue = "{ts '" + p_strValue.Substring (6, 4) + "-" + 
                                 p_strValue.Substring (0, 2) + "-" + p_strValue.Substring (3, 2) + " 00:00:00'}";
					} 
				} 
				else if (string.Compare(p_strType, "DATETIME") == 0)
				{
					if (p_strValue.StartsWith ("{fn") == false)
					{
						// Same layout as DATE, followed by everything from character 11 onward as
						// the time part.
						p_strValue = "{ts '" + p_strValue.Substring (6, 4) + "-" + 
                                 p_strValue.Substring (0, 2) + "-" + p_strValue.Substring (3, 2) + " " +
                                 p_strValue.Substring (11) + "'}";
					}
				}
				else
				{
					p_strValue = AmountToSql (p_strValue);
				} 
			}
		}
		
		
		/// <summary>
		/// Copies one recordset row into two hashtables keyed by the upper-cased field name:
		/// p_hashVal gets the value as a string, and p_hashType gets a DATE, STRING or DECIMAL tag.
		/// With p_i == 1 entries are added, so a key that already exists throws ArgumentException.
		/// Any other p_i overwrites values only and leaves the type tags as they were.
		/// </summary>
		public void SetDataToHash(ref System.Collections.Hashtable p_hashVal, ref System.Collections.Hashtable p_hashType, ref ADODB.Recordset p_objRs, int p_i)
		{
			string l_strFieldName = "";
			DataTypeEnum l_iFieldType;
			int l_iIndex;
			
        	for (l_iIndex = 0; l_iIndex <= p_objRs.Fields.Count - 1; l_iIndex++)
        	{
        		l_iFieldType = p_objRs.Fields[l_iIndex].Type;
        		l_strFieldName = string.Copy (p_objRs.Fields[l_iIndex].Name.ToUpper());
		
          		if (p_i == 1)
          		{
	            	// A DBNull value's ToString() is "", so null fields take the empty branch
	            	// below.
	            	if (!string.IsNullOrEmpty(p_objRs.Fields[l_iIndex].Value.ToString()))
	            	{
	              		if (l_iFieldType == DataTypeEnum.adDBTimeStamp)
	              		{
	                		// Timestamps keep only the date part, formatted MM-dd-yyyy with
	                		// literal dashes.
	                		p_hashVal.Add (l_strFieldName, Conversions.ToDate(p_objRs.Fields[l_iIndex].Value).ToString("MM-dd-yyyy"));
	                		p_hashType.Add (l_strFieldName, "DATE");
								}
	              		else if ((l_iFieldType == DataTypeEnum.adChar) || (l_iFieldType == DataTypeEnum.adVarChar)
	              		 	||  (l_iFieldType == DataTypeEnum.adWChar) || (l_iFieldType == DataTypeEnum.adVarWChar))
	              		{
	                		p_hashVal.Add (l_strFieldName, p_objRs.Fields[l_iIndex].Value.ToString().Trim());
	                		p_hashType.Add (l_strFieldName, "STRING");
	              		}
	              		else if (l_iFieldType == DataTypeEnum.adBoolean)
	              		{
	                		// Booleans are stored as "0" or "1" and tagged DECIMAL, so FormatValue
	                		// later passes them through AmountToSql unchanged.
	                		if (Conversions.ToBoolean(p_objRs.Fields[l_iIndex].Value) == false)
	                		{
	                  			p_hashVal.Add (l_strFieldName, "0");
	                		}
	                		else
	                		{	
	                  			p_hashVal.Add (l_strFieldName, "1");
	                		}
	                		
	                		p_hashType.Add (l_strFieldName, "DECIMAL");
	              		}
	              		else
	              		{
	              			p_hashVal.Add (l_strFieldName, p_objRs.Fields[l_iIndex].Value.ToString());
	                		p_hashType.Add (l_strFieldName, "DECIMAL");
	              		}
	            	}
	            	else
	            	{
	              		p_hashVal.Add (l_strFieldName, "");
	              		if (l_iFieldType == DataTypeEnum.adDate)
	              		{
	                		p_hashType.Add (l_strFieldName, "DATE");
	              		}
	              		else if ((l_iFieldType == DataTypeEnum.adChar) || (l_iFieldType == DataTypeEnum.adVarChar)
	              		 	||  (l_iFieldType == DataTypeEnum.adWChar) || (l_iFieldType == DataTypeEnum.adVarWChar))
	              		{
	                		p_hashType.Add (l_strFieldName, "STRING");
	              		}
	              		else
	              		{
	                		p_hashType.Add (l_strFieldName, "DECIMAL");
	              		}
	            	}
          		}
          		else
          		{
	            	if (!string.IsNullOrEmpty(p_objRs.Fields[l_iIndex].Value.ToString()))
	            	{
	              		if (l_iFieldType == DataTypeEnum.adDBTimeStamp)
	              		{
	                		p_hashVal[l_strFieldName] = Conversions.ToDate(p_objRs.Fields[l_iIndex].Value).ToString("MM-dd-yyyy");
	              		}
	              		else if ((l_iFieldType == DataTypeEnum.adChar) || (l_iFieldType == DataTypeEnum.adVarChar)
	              		 	||  (l_iFieldType == DataTypeEnum.adWChar) || (l_iFieldType == DataTypeEnum.adVarWChar))
	              		{
	                		p_hashVal[l_strFieldName] = p_objRs.Fields[l_iIndex].Value.ToString().Trim();
	              		}
	              		else if (l_iFieldType == DataTypeEnum.adBoolean)
	              		{
	                		if (Conversions.ToBoolean(p_objRs.Fields[l_iIndex].Value) == false)
	                		{
	                  			p_hashVal[l_strFieldName] = "0";
	                		}
	                		else
	                		{
	                  			p_hashVal[l_strFieldName] = "1";
	                		}
	              		}
	              		else
	              		{
	                		p_hashVal[l_strFieldName] = p_objRs.Fields[l_iIndex].Value.ToString();
	              		}
	            	}
	            	else
	            	{
	              		p_hashVal[l_strFieldName] = "";
	            	}
          		}
        	}

		}

    /// <summary>
    /// Replaces the first "password=..." match, up to and including the next semicolon, with
    /// Password=**** and keeps the semicolon. For example, Server=x;Password=abc;Db=y becomes
    /// Server=x;Password=****;Db=y. String.Replace replaces every occurrence of that exact matched
    /// text, and a null input throws inside Match, which the catch absorbs before null is returned.
    /// </summary>
    private string m_BlindPassword(string p_strValue)
    {
      string l_strRetour = p_strValue;
      Match l_objMatch;
      try
      {
        Regex l_objRegexp = new Regex("password=[^;]+;?", RegexOptions.IgnoreCase);
        l_objMatch = l_objRegexp.Match(p_strValue);
        if (l_objMatch.Success)
        {
          l_strRetour = p_strValue.Replace(l_objMatch.Value, l_objMatch.Value.EndsWith(";") ? "Password=****;" : "Password=****");
        }
        l_objMatch = null;
      }
      catch (Exception err)
      {
        l_objMatch = null;
      }
      return l_strRetour;
    }

    /// <summary>
    /// Appends one element per field to p_strXml, named by the upper-cased field name. Fields
    /// holding DBNull append nothing, while non-null values whose text is empty give an empty
    /// element. Text goes into CDATA and is password-masked when p_blnSecurity is set. Binary is
    /// written as Base64, booleans as 0/1, and numbers through AmountToSql when p_blnSqlForm is
    /// set; otherwise AmountToDbl is used for doubles and decimals and raw text for the rest.
    /// </summary>
    public void DbDataBinding(ref StringBuilder p_strXml, ref ADODB.Recordset p_oRs, bool p_blnSecurity = false, bool p_blnSqlForm = false)
    {
      DataTypeEnum l_iFieldType;
      string l_strFieldName = "";
      string l_strValue;
      int i;
      
      for (i = 0; i <= p_oRs.Fields.Count - 1; i++)
      {
        l_iFieldType = p_oRs.Fields[i].Type;
        l_strFieldName = string.Copy(p_oRs.Fields[i].Name.ToUpper());

        if (p_oRs.Fields[i].Value == System.DBNull.Value)
        {
          l_strValue = "";
        }
        else
        {
          l_strValue = p_oRs.Fields[i].Value.ToString();
          if (string.IsNullOrEmpty(l_strValue))
          {
            p_strXml.Append("<");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append("></");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
          }
          else if (l_iFieldType == DataTypeEnum.adDBTimeStamp)
          {
            // '/' in a custom DateTime format is replaced by the current culture's date separator,
            // and DateTime.Parse reads back the ToString() text in the current culture.
            if (GetThreadLocale() == 1033)
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
              p_strXml.Append(DateTime.Parse(l_strValue).ToString("MM/dd/yyyy HH:mm:ss"));
              p_strXml.Append("</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
            else
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
              p_strXml.Append(DateTime.Parse(l_strValue).ToString("dd/MM/yyyy HH:mm:ss"));
              p_strXml.Append("</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
          }
          else if ((l_iFieldType == DataTypeEnum.adChar) || (l_iFieldType == DataTypeEnum.adVarChar) ||
            (l_iFieldType == DataTypeEnum.adLongVarChar) || (l_iFieldType == DataTypeEnum.adLongVarWChar) ||
            (l_iFieldType == DataTypeEnum.adVarWChar) || (l_iFieldType == DataTypeEnum.adWChar))
          {
            if (p_blnSecurity)
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append("><![CDATA[");
              p_strXml.Append(m_BlindPassword(l_strValue));
              p_strXml.Append("]]></");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
            else
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append("><![CDATA[");
              p_strXml.Append(l_strValue);
              p_strXml.Append("]]></");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
          }
          else if (l_iFieldType == DataTypeEnum.adLongVarBinary)
          {
            p_strXml.Append("<");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append("><![CDATA[");
            // The cast needs the field value to be a byte array; Base64 output contains no "]]>"
            // sequence, so it fits inside CDATA.
            p_strXml.Append(Convert.ToBase64String((byte[])p_oRs.Fields[i].Value));
            p_strXml.Append("]]></");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
          }
          else if (l_iFieldType == DataTypeEnum.adBoolean)
          {
            // bool.Parse accepts the "True"/"False" text that Boolean.ToString() produces.
            if (bool.Parse(l_strValue) == false)
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">0</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
            else
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">1</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
          }
          else if ((l_iFieldType == DataTypeEnum.adDouble) || (l_iFieldType == DataTypeEnum.adDecimal))
          {
            if (p_blnSqlForm)
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
              p_strXml.Append(AmountToSql(l_strValue));
              p_strXml.Append("</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
            else
            {
              p_strXml.Append("<");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
              // Appending a double formats it with the current culture, so the decimal separator
              // can be a comma.
              p_strXml.Append(AmountToDbl(l_strValue));
              p_strXml.Append("</");
              p_strXml.Append(l_strFieldName);
              p_strXml.Append(">");
            }
          }
          else if (p_blnSqlForm)
          {
            p_strXml.Append("<");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
            p_strXml.Append(AmountToSql(l_strValue));
            p_strXml.Append("</");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
          }
          else
          {
            p_strXml.Append("<");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
            p_strXml.Append(l_strValue);
            p_strXml.Append("</");
            p_strXml.Append(l_strFieldName);
            p_strXml.Append(">");
          }
        }
      }
    }

    /// <summary>
    /// Formats the single field at index p_I as a string using the same rules as DbDataBinding, but
    /// with no XML and with DBNull returned as "". In SQL form timestamps keep only the date. Text
    /// columns hit an empty branch, so they are returned exactly as read and never reach the
    /// SQL-form conversion at the end.
    /// </summary>
    public string DbElmntBinding(ref ADODB.Recordset p_oRs, int p_I, bool p_blnSqlForm)
    {
      DataTypeEnum l_iFieldType;
      string l_strFieldName;
      string l_strValue;

      l_iFieldType = p_oRs.Fields[p_I].Type;
      l_strFieldName = string.Copy(p_oRs.Fields[p_I].Name.ToUpper());

      if (p_oRs.Fields[p_I].Value == System.DBNull.Value)
      {
        l_strValue = "";
      }
      else
      {
        l_strValue = p_oRs.Fields[p_I].Value.ToString();

        if (!string.IsNullOrEmpty(l_strValue))
        { 
          if (l_iFieldType == DataTypeEnum.adDBTimeStamp)
          {
            if (p_blnSqlForm)
            {
              l_strValue = DateTime.Parse(l_strValue).ToString("MM/dd/yyyy");
            }
            else if (GetThreadLocale() == 1033)
            {
              l_strValue = DateTime.Parse(l_strValue).ToString("MM/dd/yyyy HH:mm:ss");
            }
            else
            {
              l_strValue = DateTime.Parse(l_strValue).ToString("dd/MM/yyyy HH:mm:ss");
            }
          }
          else if ((l_iFieldType == DataTypeEnum.adChar) || (l_iFieldType == DataTypeEnum.adVarChar) ||
            (l_iFieldType == DataTypeEnum.adLongVarChar) || (l_iFieldType == DataTypeEnum.adLongVarWChar) ||
            (l_iFieldType == DataTypeEnum.adVarWChar) || (l_iFieldType == DataTypeEnum.adWChar));
          else if (l_iFieldType == DataTypeEnum.adBoolean)
          {
            if (bool.Parse(l_strValue) == false)
            {
              l_strValue = "0";
            }
            else
            {
              l_strValue = "1";
            }
          }
          else if ((l_iFieldType == DataTypeEnum.adDouble) || (l_iFieldType == DataTypeEnum.adDecimal))
          {
            if (p_blnSqlForm)
            {
              l_strValue = AmountToSql(l_strValue).ToString();
            }
            else
            {
              l_strValue = AmountToDbl(l_strValue).ToString();
            }
          }
          else if (p_blnSqlForm)
          {
            l_strValue = AmountToSql(l_strValue).ToString();
          }
        }
      }
      return l_strValue;
    }

    /// <summary>
    /// Evaluates the XPath relative to the navigator's current position, using the namespace
    /// manager when one is given, and returns the node's string value, or "" when nothing matches.
    /// </summary>
    public string GetTagValue(string p_strXmlField, ref XPathNavigator p_objXPathNav, [Optional, DefaultParameterValue(null)] ref XmlNamespaceManager p_oNSManager)
    {
      string l_strValue = "";
      XPathNavigator l_tagResult = null;
      
      if (p_oNSManager == null)
      {
        l_tagResult = p_objXPathNav.SelectSingleNode(p_strXmlField);
      }
      else
      {
        l_tagResult = p_objXPathNav.SelectSingleNode(p_strXmlField, p_oNSManager);
      }

      if (l_tagResult == null)
      {
        l_strValue = "";
      }
      else
      {
        l_strValue = l_tagResult.Value;
      }
      l_tagResult = null;

      return l_strValue;
    }

    /// <summary>
    /// Copies the XPath node's InnerText, or "" when the node is absent, into the hashtable under
    /// the database field name. Update mode sets the entry whether or not it exists, while insert
    /// mode uses Add, which throws ArgumentException when the key is already present.
    /// </summary>
    public void SetTagValue(ref Hashtable p_oHashBenefValue, string p_strDbField, string p_strXmlField, ref XmlDocument p_objXmlDoc, bool p_blnIsUpdate)
    {
      XmlNode l_tagResult = null;
      
      l_tagResult = p_objXmlDoc.SelectSingleNode(p_strXmlField);
      if(p_blnIsUpdate)
      {
        if (l_tagResult == null)
        {
          p_oHashBenefValue[p_strDbField] = "";
        }
        else
        {
          p_oHashBenefValue[p_strDbField] = l_tagResult.InnerText;
        }
      }
      else
      {
        if (l_tagResult == null)
        {
          p_oHashBenefValue.Add(p_strDbField, "");
        }
        else
        {
          p_oHashBenefValue.Add(p_strDbField, l_tagResult.InnerText);
        }
      }
      l_tagResult = null;
    }

    /// <summary>
    /// Navigator variant with the same rules, using the node's Value; the insert path runs the
    /// XPath query a second time to read it.
    /// </summary>
    public void SetTagValue(ref Hashtable p_oHashBenefValue, string p_strDbField, string p_strXmlField, ref XPathNavigator p_objXPathNav, bool p_blnIsUpdate)
    {
      XPathNavigator l_tagResult = null;

      l_tagResult = p_objXPathNav.SelectSingleNode(p_strXmlField);
      if (p_blnIsUpdate)
      {
        if (l_tagResult == null)
        {
          p_oHashBenefValue[p_strDbField] = "";
        }
        else
        {
          p_oHashBenefValue[p_strDbField] = l_tagResult.Value;
        }
      }
      else
      {
        if (l_tagResult == null)
        {
          p_oHashBenefValue.Add(p_strDbField, "");
        }
        else
        {
          p_oHashBenefValue.Add(p_strDbField, p_objXPathNav.SelectSingleNode(p_strXmlField).Value);
        }
      }
      l_tagResult = null;
    }

   
    /// <summary>
    /// Subtracts 2440588 from the day number and adds the result to 1970-01-01, so 2440588 + n
    /// gives the date n days after that origin. Zero or negative input returns "", and positive
    /// values below 2440588 give dates before the origin. The output is month-first when the thread
    /// locale is 1033 and day-first otherwise, with '/' taken from the current culture.
    /// </summary>
    public string GetDateFromJulian(int l_iDays)
    {
      int l_iEpochToJulian = 2440588;
      DateTime l_DateResult = DateTime.MinValue;
      string l_strResult = "";

      if (l_iDays>0)
      {
       l_DateResult = new DateTime(1970, 1, 1).AddDays(l_iDays - l_iEpochToJulian);

       if (GetThreadLocale()==1033)
       {
        l_strResult= l_DateResult.ToString("MM/dd/yyyy");
       }
       else
       {
        l_strResult= l_DateResult.ToString("dd/MM/yyyy");
       }
      }
      l_DateResult = DateTime.MinValue;
      return l_strResult;
    }
    /*
    ' Vérifier si la chaîne ne contient que des chiffres
    */
    public bool IsValidNumber(string p_strNumber)
    {
      // Matches one or more digits and nothing else. In .NET, \d matches any Unicode decimal
      // digit. An empty string is rejected, and a null string makes IsMatch throw
      // ArgumentNullException.
      Regex objRegexp = new Regex("^\\d+$");
      bool l_blnResult;
      
      if (objRegexp.IsMatch(p_strNumber))
      {
        l_blnResult = true;
      }
      else
      {
        l_blnResult = false;
      }

      return l_blnResult;
    }

    /*
    ' Convertir les montants français en montants anglais (nécessaire pour requetage bd)
    */
    public string AmountToSql(string p_strValue)
    {
      // Replaces every comma with a dot, so "1,5" becomes "1.5"; a null value throws
      // NullReferenceException.
      return p_strValue.Replace(",", ".");
    }
    /*
    ' Convertir un string en Double
    */
    public double AmountToDbl(string p_strAmount)
    {
      // Tries three parses in the current culture: the text as is, then with dots turned into
      // commas, then with commas turned into dots. When all three fail, the last TryParse leaves
      // the result at 0. A null amount fails the first parse and then throws on Replace.
      double l_dblResult;

      if (!double.TryParse(p_strAmount, out l_dblResult))
      {
        if (!double.TryParse(p_strAmount.Replace(".",","), out l_dblResult))
        {
          double.TryParse(p_strAmount.Replace(",","."), out l_dblResult);      
        }
      }
      return l_dblResult;
    }

    /*
    ' Vérifier si la chaîne ne contient que des chiffres et virgules ou des chiffres et des points
    */
    public bool IsValidAmount(string p_strAmount)
    {
      // Accepts 1–14 digits, optionally followed by one '.' or ',' and 0–5 more digits: "12," and
      // "3.14159" pass, while ",5", "1.123456" and a 15-digit integer fail.
      Regex objRegexp = new Regex("^([\\d]{1,14}\\.[\\d]{0,5}|[\\d]{1,14}\\,[\\d]{0,5}|[\\d]{1,14})$");
      bool l_blnResult;

      if (objRegexp.IsMatch(p_strAmount))
      {
        l_blnResult = true;
      }
      else
      {
        l_blnResult = false;
      }

      return l_blnResult;
    }
    
  }
}
