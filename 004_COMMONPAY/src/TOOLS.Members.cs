using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic.CompilerServices;

namespace COMMONPAY
{
	// Members of TOOLS that TOOLS.cs and the VB parts (001, 005, 008) call and no file held.
	public partial class TOOLS
	{
		// Above this number of selected rows a mass job is handed to the asynchronous server.
		public const long ASYNC_THRESHOLD = 1000;

		/// <summary>
		/// Reads a list selection: p_strNbRef holds the checked rows as "µKEY=idµKEY=id…" (split
		/// into p_arrKey, entry 0 is what precedes the first µ). With p_strNbRefAll "ALL" the
		/// selection is every row of p_strNbRefRq (a SELECT of ids or an id list) except the rows
		/// unchecked in p_strNbRefRmv, which are put in p_strConditionValues as a NOT IN list (each
		/// value in p_strQuote, or decoded by GetIdToStr and quoted when p_blnStrId; unquoted, a number).
		/// Returns true when the selection is larger than ASYNC_THRESHOLD.
		/// </summary>
		public bool goAsyncMode(string p_strNbRefAll, string p_strNbRefRq, string p_strNbRefRmv, string p_strNbRef,
			ref StringBuilder p_strConditionValues, ref string[] p_arrKey, ref ADODB.Command p_oCmd,
			string p_strTable, string p_strIdColumn, string p_strQuote = "", bool p_blnStrId = false)
		{
			long l_lngCount;
			object l_objRecAff;

			p_arrKey = (p_strNbRef ?? "").Split('µ');
			if (string.Compare(p_strNbRefAll, "ALL") != 0)
			{
				return p_arrKey.Length - 1 > ASYNC_THRESHOLD;
			}
			if (string.IsNullOrEmpty(p_strNbRefRq))
			{
				return false;
			}

			string[] l_arrRmv = (p_strNbRefRmv ?? "").Split('µ');
			object[] l_arrParams = new object[0];
			var l_strSQL = new StringBuilder("SELECT COUNT(*) FROM " + p_strTable + " WHERE " + p_strIdColumn + " IN (" + p_strNbRefRq + ")");
			for (int i = 1; i < l_arrRmv.Length; i++)
			{
				int j = l_arrRmv[i].IndexOf('=');
				string l_strValue = l_arrRmv[i].Substring(j + 1);
				if (l_strValue.Length == 0)
				{
					continue;
				}
				if (p_blnStrId)
				{
					l_strValue = GetIdToStr(l_strValue);
				}
				if (p_strConditionValues.Length != 0)
				{
					p_strConditionValues.Append(",");
				}
				string l_strQuote = p_blnStrId ? "'" : (p_strQuote ?? "");
				p_strConditionValues.Append(l_strQuote);
				p_strConditionValues.Append(l_strQuote.Length == 0 ? long.Parse(l_strValue).ToString() : l_strValue.Replace("'", "''"));
				p_strConditionValues.Append(l_strQuote);

				Array.Resize(ref l_arrParams, l_arrParams.Length + 1);
				l_arrParams[l_arrParams.Length - 1] = l_strValue;
			}
			if (l_arrParams.Length != 0)
			{
				l_strSQL.Append(" AND " + p_strIdColumn + " NOT IN (" + string.Join(",", System.Linq.Enumerable.Repeat("?", l_arrParams.Length)) + ")");
			}
			p_oCmd.CommandText = l_strSQL.ToString();
			object l_objParams = l_arrParams;
			l_lngCount = Conversions.ToLong(p_oCmd.Execute(out l_objRecAff, ref l_objParams, -1).Fields[0].Value);
			return l_lngCount > ASYNC_THRESHOLD;
		}

		// A text as an id safe in XML attributes, URLs and the µKEY=id lists: its UTF-8 bytes in hex.
		public string GetStrToId(string p_strValue)
		{
			var l_sb = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(p_strValue ?? ""))
			{
				l_sb.Append(b.ToString("X2"));
			}
			return l_sb.ToString();
		}

		public string GetIdToStr(string p_strId)
		{
			if (string.IsNullOrEmpty(p_strId))
			{
				return "";
			}
			byte[] l_arrBytes = new byte[p_strId.Length / 2];
			for (int i = 0; i < l_arrBytes.Length; i++)
			{
				l_arrBytes[i] = byte.Parse(p_strId.Substring(2 * i, 2), NumberStyles.HexNumber);
			}
			return Encoding.UTF8.GetString(l_arrBytes);
		}

		public string TxtToBase64(string p_strValue)
		{
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strValue ?? ""));
		}

		public string Base64ToTxt(string p_strValue)
		{
			return string.IsNullOrEmpty(p_strValue) ? "" : Encoding.UTF8.GetString(Convert.FromBase64String(p_strValue));
		}

		// The process's RSA key (m_oRsa, its XML in m_strKeyInfo), made on first use.
		private static RSACryptoServiceProvider m_GetRsa()
		{
			lock (m_xslCompil.SyncRoot)
			{
				if (m_oRsa == null)
				{
					m_oRsa = new RSACryptoServiceProvider(2048);
					if (m_strKeyInfo == null)
					{
						m_strKeyInfo = m_oRsa.ToXmlString(true);
					}
					else
					{
						m_oRsa.FromXmlString(m_strKeyInfo);
					}
				}
				return m_oRsa;
			}
		}

		/// <summary>
		/// A text (a selection query handed to the browser and back) encrypted with the process's
		/// RSA key, block by block, in base64.
		/// </summary>
		public string TxtToBase64Enc(string p_strValue)
		{
			RSACryptoServiceProvider l_oRsa = m_GetRsa();
			byte[] l_arrData = Encoding.UTF8.GetBytes(p_strValue ?? "");
			int l_iBlock = l_oRsa.KeySize / 8 - 11;
			var l_oOut = new MemoryStream();
			for (int i = 0; i < l_arrData.Length; i += l_iBlock)
			{
				byte[] l_arrPart = new byte[Math.Min(l_iBlock, l_arrData.Length - i)];
				Array.Copy(l_arrData, i, l_arrPart, 0, l_arrPart.Length);
				byte[] l_arrEnc = l_oRsa.Encrypt(l_arrPart, false);
				l_oOut.Write(l_arrEnc, 0, l_arrEnc.Length);
			}
			return Convert.ToBase64String(l_oOut.ToArray());
		}

		public string Base64ToTxtEnc(string p_strValue)
		{
			if (string.IsNullOrEmpty(p_strValue))
			{
				return "";
			}
			RSACryptoServiceProvider l_oRsa = m_GetRsa();
			byte[] l_arrData = Convert.FromBase64String(p_strValue);
			int l_iBlock = l_oRsa.KeySize / 8;
			var l_oOut = new MemoryStream();
			for (int i = 0; i < l_arrData.Length; i += l_iBlock)
			{
				byte[] l_arrPart = new byte[l_iBlock];
				Array.Copy(l_arrData, i, l_arrPart, 0, l_iBlock);
				byte[] l_arrDec = l_oRsa.Decrypt(l_arrPart, false);
				l_oOut.Write(l_arrDec, 0, l_arrDec.Length);
			}
			return Encoding.UTF8.GetString(l_oOut.ToArray());
		}

		// A file name not yet taken in p_strPath: <prefix>_<unique>.<extension>
		public string Get_TempFileName(string p_strPath, string p_strPrefix, string p_strExtension)
		{
			string l_strFile;
			do
			{
				l_strFile = Path.Combine(p_strPath, p_strPrefix + "_" + Guid.NewGuid().ToString("N") + "." + p_strExtension);
			}
			while (File.Exists(l_strFile));
			return l_strFile;
		}

		/// <summary>
		/// The entity's view options of one list of a service (OPTVIEWLIST, kept by 001's
		/// ImplOPTVIEWLIST): DIRTYREAD (read without waiting for locks) and ONLYSEARCH (show rows
		/// only after a search). Both false when the entity set none.
		/// </summary>
		public void OptionViewList(string p_strService, string p_strList, string p_strVpName, ref ADODB.Command p_oCmd,
			ref bool p_blnDirtyRead, ref bool p_blnOnlySearch)
		{
			object l_objRecAff;
			object l_objParams = new object[] { p_strService, Conversions.ToInteger(p_strList), p_strVpName };

			p_blnDirtyRead = false;
			p_blnOnlySearch = false;
			p_oCmd.CommandText = "SELECT DIRTYREAD, ONLYSEARCH FROM OPTVIEWLIST WHERE SERVICE = ? AND LIST = ? AND VPNAME = ?";
			ADODB.Recordset l_objRs = p_oCmd.Execute(out l_objRecAff, ref l_objParams, -1);
			if (!l_objRs.EOF)
			{
				p_blnDirtyRead = l_objRs.Fields["DIRTYREAD"].Value != DBNull.Value && Conversions.ToInteger(l_objRs.Fields["DIRTYREAD"].Value) != 0;
				p_blnOnlySearch = l_objRs.Fields["ONLYSEARCH"].Value != DBNull.Value && Conversions.ToInteger(l_objRs.Fields["ONLYSEARCH"].Value) != 0;
			}
			l_objRs.Close();
		}

		// The entity's partner type (ENTITE.TYPE_PARTENAIRE), -1 when unknown.
		public short GetEntityType(ref ADODB.Command p_oCmd, string p_strVpName)
		{
			object l_objRecAff;
			object l_objParams = new object[] { p_strVpName };
			short l_iType = -1;

			p_oCmd.CommandText = "SELECT TYPE_PARTENAIRE FROM ENTITE WHERE VPNAME = ?";
			ADODB.Recordset l_objRs = p_oCmd.Execute(out l_objRecAff, ref l_objParams, -1);
			if (!l_objRs.EOF && l_objRs.Fields[0].Value != DBNull.Value)
			{
				l_iType = Conversions.ToShort(l_objRs.Fields[0].Value);
			}
			l_objRs.Close();
			return l_iType;
		}

		// To the system event log (Windows), under Mono where MONO_EVENTLOG_TYPE says.
		public void WriteEventLog(string p_strSource, string p_strMessage, EventLogEntryType p_iType)
		{
			EventLog.WriteEntry(p_strSource, p_strMessage, p_iType);
		}

		// A date written MM-dd-yyyy or MM/dd/yyyy in its first ten characters.
		public bool IsValidDate(string p_strDate)
		{
			DateTime l_dtValue;
			if (p_strDate == null || p_strDate.Length < 10 || !Regex.IsMatch(p_strDate.Substring(0, 10), "^\\d{2}[-/]\\d{2}[-/]\\d{4}$"))
			{
				return false;
			}
			return DateTime.TryParseExact(p_strDate.Substring(0, 2) + p_strDate.Substring(3, 2) + p_strDate.Substring(6, 4),
				"MMddyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out l_dtValue);
		}

		// A time written HH:mm:ss.
		public bool IsValidTime(string p_strTime)
		{
			DateTime l_dtValue;
			return p_strTime != null && DateTime.TryParseExact(p_strTime, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out l_dtValue);
		}

		public string XmlEncode(string p_strValue)
		{
			return System.Security.SecurityElement.Escape(p_strValue ?? "");
		}

		/// <summary>
		/// The check key of a SEPA creditor identifier written CC kk BBB national-id: ISO 7064
		/// mod 97-10 over the national id then the country code and "00" (the business code BBB
		/// does not count), letters read as 10..35.
		/// </summary>
		public string GetIcsKey(string p_strIcs)
		{
			string l_strIcs = (p_strIcs ?? "").Replace(" ", "").ToUpperInvariant();
			if (l_strIcs.Length < 8)
			{
				return "";
			}
			string l_strText = l_strIcs.Substring(7) + l_strIcs.Substring(0, 2) + "00";
			int l_iRest = 0;
			foreach (char c in l_strText)
			{
				if (char.IsDigit(c))
				{
					l_iRest = (l_iRest * 10 + (c - '0')) % 97;
				}
				else if (c >= 'A' && c <= 'Z')
				{
					l_iRest = (l_iRest * 100 + (c - 'A' + 10)) % 97;
				}
				else
				{
					return "";
				}
			}
			return (98 - l_iRest).ToString("00");
		}
	}
}
