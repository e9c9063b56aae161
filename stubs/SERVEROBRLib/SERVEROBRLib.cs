// Stands in for SERVEROBRLib, the product's reference-data COM server (not to be had here), with
// the members 004/005 call: Account (IBAN check digits, ISO 13616 mod 97), Country and currency
// (names and codes from .NET's culture data, SEPA membership from the list below), ReturnCode
// (the server's label table is not here: no label, so callers keep the raw cause), FastXmlFile
// (reads an import file element by element) and ApiFmt (image resize through System.Drawing;
// reports handed on to the CrystalDecisions stand-in).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Text;
using System.Xml;

namespace SERVEROBRLib
{
    public class Account
    {
        // Countries whose IBAN starts its BBAN with the bank's four BIC letters.
        static readonly string[] s_BicBankCodeCountries = { "BG", "GI", "IE", "NL", "RO", "GB", "MT", "LV" };

        static string m_Bban(string p_strAccount, string p_strCountry, string p_strBIC)
        {
            string l_strBban = (p_strAccount ?? "").Replace(" ", "").ToUpperInvariant();
            string l_strBic = (p_strBIC ?? "").Trim().ToUpperInvariant();
            if (Array.IndexOf(s_BicBankCodeCountries, p_strCountry) >= 0 && l_strBic.Length >= 4
                && !l_strBban.StartsWith(l_strBic.Substring(0, 4)))
                l_strBban = l_strBic.Substring(0, 4) + l_strBban;
            return l_strBban;
        }

        // Remainder mod 97 of the text with letters read as 10..35; -1 when a character is neither.
        static int m_Mod97(string p_strText)
        {
            var l_sb = new StringBuilder();
            foreach (char c in p_strText)
            {
                if (c >= '0' && c <= '9') l_sb.Append(c);
                else if (c >= 'A' && c <= 'Z') l_sb.Append(c - 'A' + 10);
                else return -1;
            }
            return l_sb.Length == 0 ? -1 : (int)(BigInteger.Parse(l_sb.ToString()) % 97);
        }

        public object GetIBANKeyAccount(string p_strAccount, string p_strCountry, string p_strBIC)
        {
            if (string.IsNullOrEmpty(p_strCountry) || p_strCountry.Length != 2) return "";
            int l_iRest = m_Mod97(m_Bban(p_strAccount, p_strCountry, p_strBIC) + p_strCountry.ToUpperInvariant() + "00");
            return l_iRest < 0 ? "" : (98 - l_iRest).ToString("00");
        }

        public object IsValidIBANAccount(string p_strAccount, string p_strCountry, string p_strBIC, string p_strKey)
        {
            if (string.IsNullOrEmpty(p_strCountry) || p_strCountry.Length != 2 || p_strKey == null
                || p_strKey.Length != 2 || !char.IsDigit(p_strKey[0]) || !char.IsDigit(p_strKey[1]))
                return false;
            return m_Mod97(m_Bban(p_strAccount, p_strCountry, p_strBIC) + p_strCountry.ToUpperInvariant() + p_strKey) == 1;
        }
    }

    public class Country
    {
        // SEPA scheme countries and territories (EU, EEA, CH, GB, MC, SM, VA, AD and their
        // territories that take part in SEPA).
        internal static readonly string[] SepaZone = {
            "AD", "AT", "AX", "BE", "BG", "BL", "CH", "CY", "CZ", "DE", "DK", "EE", "ES", "FI", "FR", "GB",
            "GF", "GG", "GI", "GP", "GR", "HR", "HU", "IE", "IM", "IS", "IT", "JE", "LI", "LT", "LU", "LV",
            "MC", "MF", "MQ", "MT", "NL", "NO", "PL", "PM", "PT", "RE", "RO", "SE", "SI", "SK", "SM", "VA", "YT" };

        internal static RegionInfo Region(string p_strCode)
        {
            if (string.IsNullOrEmpty(p_strCode) || p_strCode.Length != 2) return null;
            try
            {
                var l_oRegion = new RegionInfo(p_strCode.ToUpperInvariant());
                return string.Equals(l_oRegion.TwoLetterISORegionName, p_strCode, StringComparison.OrdinalIgnoreCase) ? l_oRegion : null;
            }
            catch (ArgumentException) { return null; }
        }

        public object ExistIsoCode(string p_strCode, uint p_lcid) => Region(p_strCode) != null;

        public object GetNameFromIsoCountryCode(string p_strCode, uint p_lcid) => Region(p_strCode)?.DisplayName ?? "";

        public object IsInSEPAZone(string p_strCode, uint p_lcid) => Array.IndexOf(SepaZone, (p_strCode ?? "").ToUpperInvariant()) >= 0;

        public object GetSEPAZoneSQLList(uint p_lcid) => string.Join(",", SepaZone.Select(c => "'" + c + "'"));
    }

    public class currency
    {
        // ISO 4217 minor units where they are not 2.
        static readonly Dictionary<string, int> s_Decimals = new Dictionary<string, int> {
            { "BHD", 3 }, { "IQD", 3 }, { "JOD", 3 }, { "KWD", 3 }, { "LYD", 3 }, { "OMR", 3 }, { "TND", 3 },
            { "BIF", 0 }, { "CLP", 0 }, { "DJF", 0 }, { "GNF", 0 }, { "ISK", 0 }, { "JPY", 0 }, { "KMF", 0 },
            { "KRW", 0 }, { "PYG", 0 }, { "RWF", 0 }, { "UGX", 0 }, { "VND", 0 }, { "VUV", 0 }, { "XAF", 0 },
            { "XOF", 0 }, { "XPF", 0 } };

        static RegionInfo m_RegionOf(string p_strIso)
        {
            if (string.IsNullOrEmpty(p_strIso) || p_strIso.Length != 3) return null;
            foreach (var l_oCulture in CultureInfo.GetCultures(CultureTypes.SpecificCultures))
            {
                RegionInfo l_oRegion;
                try { l_oRegion = new RegionInfo(l_oCulture.Name); } catch (ArgumentException) { continue; }
                if (string.Equals(l_oRegion.ISOCurrencySymbol, p_strIso, StringComparison.OrdinalIgnoreCase)) return l_oRegion;
            }
            return null;
        }

        public object ExistIsoCode(string p_strIso, uint p_lcid) => m_RegionOf(p_strIso) != null;

        public object GetNameFromIsoCurrencyCode(string p_strIso, uint p_lcid) => m_RegionOf(p_strIso)?.CurrencyEnglishName ?? "";

        public object GetIsoFromIsoCountryCode(string p_strCountry) => Country.Region(p_strCountry)?.ISOCurrencySymbol ?? "";

        public string FormatIsoAmount(string p_strIso, double p_dblAmount)
        {
            int l_iDec;
            if (!s_Decimals.TryGetValue((p_strIso ?? "").ToUpperInvariant(), out l_iDec)) l_iDec = 2;
            return p_dblAmount.ToString("N" + l_iDec, CultureInfo.CurrentCulture);
        }
    }

    public class currencyClass : currency { }

    public class ReturnCode
    {
        // The server's table of return-code labels is not here: no code has a label.
        public object GetLabel(string p_strModule, string p_strCode, uint p_lcid) => "";
    }

    public class ReturnCodeClass : ReturnCode { }

    public class Profil { }

    /// <summary>Reads an XML file one element of a given name at a time (document order).</summary>
    public class FastXmlFile
    {
        XmlDocument m_oDoc;
        XmlNodeList m_oNodes;
        int m_iPos;

        public void SetDoc(string p_strFile)
        {
            m_oDoc = new XmlDocument { XmlResolver = null };
            m_oDoc.Load(p_strFile);
            m_oNodes = null;
        }

        public object FirstXMLValue(string p_strName)
        {
            m_oNodes = m_oDoc.GetElementsByTagName(p_strName);
            m_iPos = 0;
            return NextXMLValue();
        }

        public object NextXMLValue()
        {
            if (m_oNodes == null || m_iPos >= m_oNodes.Count) return "";
            return m_oNodes[m_iPos++].OuterXml;
        }

        public object XMLHeader()
        {
            var l_oDecl = m_oDoc?.FirstChild as XmlDeclaration;
            return l_oDecl == null ? "" : l_oDecl.OuterXml;
        }
    }

    public class FastXmlFileClass : FastXmlFile { }

    public class ApiFmt
    {
        /// <summary>Writes the picture scaled to the given size as a PNG temp file and returns its path.</summary>
        public string ChangeImageSize(string p_strFile, int p_iWidth, int p_iHeight)
        {
            string l_strOut = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(p_strFile) + "_" + p_iWidth + "x" + p_iHeight + ".png");
            using (var l_oSrc = System.Drawing.Image.FromFile(p_strFile))
            using (var l_oDst = new System.Drawing.Bitmap(l_oSrc, p_iWidth, p_iHeight))
                l_oDst.Save(l_strOut, System.Drawing.Imaging.ImageFormat.Png);
            return l_strOut;
        }

        /// <summary>Fills the report's formula fields from "KEY=value;..." and LANG, then writes it as PDF.</summary>
        public void GenerateReport(int p_iLang, string p_strParams, string p_strReport, string p_strPdfFile)
        {
            var l_oReport = new CrystalDecisions.CrystalReports.Engine.ReportDocument();
            l_oReport.Load(p_strReport);
            var l_oCtrl = l_oReport.ReportClientDocument.DataDefController;
            var l_lstValues = (p_strParams ?? "").Split(';').Where(s => s.Contains('='))
                .Select(s => new KeyValuePair<string, string>(s.Substring(0, s.IndexOf('=')), s.Substring(s.IndexOf('=') + 1)))
                .Concat(new[] { new KeyValuePair<string, string>("LANG", p_iLang.ToString()) });
            foreach (var l_kv in l_lstValues)
            {
                int l_iIndex = l_oCtrl.DataDefinition.FormulaFields.Find(l_kv.Key,
                    CrystalDecisions.ReportAppServer.DataDefModel.CrFieldDisplayNameTypeEnum.crFieldDisplayNameName,
                    CrystalDecisions.ReportAppServer.DataDefModel.CeLocale.ceLocaleUserDefault);
                if (l_iIndex < 0) continue;
                var l_oField = l_oCtrl.DataDefinition.FormulaFields[l_iIndex];
                var l_oCopy = (CrystalDecisions.ReportAppServer.DataDefModel.FormulaField)l_oField.Clone(true);
                l_oCopy.Text = l_kv.Value;
                l_oCtrl.FormulaFieldController.Modify(l_oField, l_oCopy);
            }
            l_oReport.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, p_strPdfFile);
        }
    }
}
