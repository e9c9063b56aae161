// Stand-in for XSWebApiLib, the COM client of the product's signature service (XSAPI), which
// cannot be had here. XSAPIConnect opens a session on a workgroup; XSAPIDocManager lists, locks,
// seals, signs, sends, re-evaluates and deletes signature orders. This stand-in does that work
// itself on the orders table S_TFI of the database the service shares with 011 (the tenant's
// Dsn setting), with only the members 011 calls. Methods answer as the COM server does: 0 and
// ErrorString on failure, non-zero on success, results in the Xml/Seal/Detail properties.
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace XSWebApiLib.XSAPI
{
}

namespace XSWebApiLib
{
    public class XSAPIConnect
    {
        /// <summary>The tenant of the last opened session: the service reads that tenant's database.</summary>
        internal static string Tenant;

        public string ConnexionGUID { get; set; }

        public int ChangeWorkgroupAndGetGUID(string workgroup, string tenant)
        {
            // No workgroup, no session: ConnexionGUID stays null (the caller reports the service unavailable).
            if (string.IsNullOrEmpty(workgroup))
                return 0;
            Tenant = tenant;
            ConnexionGUID = Guid.NewGuid().ToString("B").ToUpperInvariant();
            return 1;
        }
    }

    [Guid("7098ED1C-B4A5-4D97-8BA6-855ED1C3477E")]
    public class XSAPIDocManager
    {
        public string Entity { get; set; }
        public string UserName { get; set; }
        public string ConnexionGUID { get; set; }
        public string ErrorString { get; set; }
        public string XmlList { get; set; }
        public string SealList { get; set; }
        public int SignAction { get; set; }
        public string FileDetail { get; set; }
        public string DecimalsOfCurrency { get; set; }

        const string SupervisorUser = "$SuperV$";
        const int CntrPrepared = 2, CntrArchived = 16, CntrSigned = 32;

        OleDbConnection Open()
        {
            var conn = new OleDbConnection(CalneZo.MyConfig.AppSettings(XSAPIConnect.Tenant, "Dsn"));
            conn.Open();
            return conn;
        }

        int Run(Func<OleDbConnection, int> work)
        {
            try
            {
                using (var conn = Open())
                    return work(conn);
            }
            catch (Exception ex)
            {
                ErrorString = ex.Message;
                return 0;
            }
        }

        static OleDbCommand Command(OleDbConnection conn, string sql, params object[] values)
        {
            var cmd = new OleDbCommand() { Connection = conn, CommandText = sql };
            foreach (var v in values)
            {
                if (v is int)
                    cmd.Parameters.Add("?", OleDbType.Integer).Value = v;
                else
                    cmd.Parameters.Add("?", OleDbType.VarChar, 256).Value = v ?? (object)DBNull.Value;
            }
            return cmd;
        }

        /// <summary>The order row as column name → value (strings trimmed), or null.</summary>
        static Dictionary<string, object> ReadOrder(OleDbConnection conn, int reference)
        {
            using (var cmd = Command(conn, "SELECT * FROM S_TFI WHERE REF_TFI=?", reference))
            using (var dr = cmd.ExecuteReader())
            {
                if (!dr.Read())
                    return null;
                var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < dr.FieldCount; i++)
                    row[dr.GetName(i)] = dr.IsDBNull(i) ? null : dr[i] is string s ? s.Trim() : dr[i];
                return row;
            }
        }

        static int Int(object o) => o == null ? 0 : Convert.ToInt32(o, CultureInfo.InvariantCulture);
        static string Str(object o) => o == null ? "" : Convert.ToString(o, CultureInfo.InvariantCulture).Trim();

        static IEnumerable<int> Refs(string reflist) =>
            reflist.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(r => int.Parse(r.Trim(), CultureInfo.InvariantCulture));

        /// <summary>The PDSREF elements of a request: reference (leading text), GUID and the other children.</summary>
        static IEnumerable<XElement> PdsRefs(string xml) => XElement.Parse("<root>" + xml + "</root>").Elements("PDSREF");
        static int RefOf(XElement pdsref) => int.Parse(pdsref.Nodes().OfType<XText>().First().Value.Trim(), CultureInfo.InvariantCulture);

        Dictionary<string, object> CheckOrder(OleDbConnection conn, XElement pdsref, bool lockedByMe)
        {
            int reference = RefOf(pdsref);
            var row = ReadOrder(conn, reference);
            if (row == null)
                throw new Exception($"Order {reference} not found");
            if (!string.Equals(Str(row["GUID_TFI"]).Trim('{', '}'), ((string)pdsref.Element("GUID") ?? "").Trim().Trim('{', '}'), StringComparison.OrdinalIgnoreCase))
                throw new Exception($"Order {reference}: GUID mismatch");
            if (lockedByMe && Str(row["USRLCK_TFI"]) != UserName)
                throw new Exception($"Order {reference} is not locked by {UserName}");
            return row;
        }

        static void Unlock(OleDbConnection conn, int reference)
        {
            Command(conn, "UPDATE S_TFI SET USRLCK_TFI=NULL,LOCKTYPE_TFI=0,LOCKDESC_TFI=NULL WHERE REF_TFI=?", reference).ExecuteNonQuery();
        }

        public int UserLockFileList(int locktype, string reflist, string guid)
        {
            return Run(conn =>
            {
                foreach (int reference in Refs(reflist))
                {
                    var row = ReadOrder(conn, reference);
                    if (row == null)
                        throw new Exception($"Order {reference} not found");
                    string owner = Str(row["USRLCK_TFI"]);
                    if (owner != "" && owner != UserName)
                        throw new Exception($"Order {reference} is locked by {owner}");
                    Command(conn, "UPDATE S_TFI SET USRLCK_TFI=?,LOCKTYPE_TFI=? WHERE REF_TFI=?", UserName, locktype, reference).ExecuteNonQuery();
                    Command(conn, "INSERT INTO S_TFI_HSTLOCK (REF,USRLCK,LOCKTYPE,DATE_REC) VALUES (?,?,?,?)", reference, UserName, locktype,
                        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)).ExecuteNonQuery();
                }
                return 1;
            });
        }

        public int UserUnlockFileList(string reflist, string guid)
        {
            return Run(conn =>
            {
                foreach (int reference in Refs(reflist))
                {
                    var row = ReadOrder(conn, reference);
                    if (row == null)
                        throw new Exception($"Order {reference} not found");
                    string owner = Str(row["USRLCK_TFI"]);
                    if (owner != "" && owner != UserName && UserName != SupervisorUser)
                        throw new Exception($"Order {reference} is locked by {owner}");
                    Unlock(conn, reference);
                }
                return 1;
            });
        }

        /// <summary>
        /// Prepares signing: each order must be locked by the user and waiting for signatures. The
        /// seal to sign is the SHA-256 of the order's file. Returns -1 with SealList, or with
        /// SignAction 3 when the user has nothing left to sign on these orders.
        /// </summary>
        public int ProcessFileList(string xml)
        {
            return Run(conn =>
            {
                var seals = new StringBuilder();
                foreach (var pdsref in PdsRefs(xml))
                {
                    var row = CheckOrder(conn, pdsref, true);
                    if (Int(row["CNTR_TFI"]) != CntrPrepared || Int(row["RAN_TFI"]) >= Int(row["NBPTR_TFI"]) || Str(row["S1A_TFI"]) == UserName)
                        continue;
                    byte[] hash;
                    using (var sha = SHA256.Create())
                        hash = sha.ComputeHash(File.ReadAllBytes(Str(row["FILN_TFI"])));
                    seals.Append("<PDSREF>").Append(RefOf(pdsref)).Append("<GUID>").Append(SecurityElement.Escape(Str(row["GUID_TFI"])))
                         .Append("</GUID><SEAL>").Append(BitConverter.ToString(hash).Replace("-", "")).Append("</SEAL></PDSREF>");
                }
                SignAction = seals.Length == 0 ? 3 : 1;
                SealList = seals.ToString();
                return -1;
            });
        }

        /// <summary>
        /// Stores one signature per order: the rank goes up, the first signer and dates are kept, the
        /// order is signed once it has all the signatures it needs, and it is unlocked.
        /// </summary>
        public int SignFileList(string xml)
        {
            return Run(conn =>
            {
                var refs = PdsRefs(xml).ToList();
                var rows = new List<Dictionary<string, object>>();
                foreach (var pdsref in refs)
                {
                    var row = CheckOrder(conn, pdsref, true);
                    if (Int(row["CNTR_TFI"]) != CntrPrepared)
                        throw new Exception($"Order {RefOf(pdsref)} is not waiting for signatures");
                    if (Str(row["S1A_TFI"]) == UserName)
                        throw new Exception($"Order {RefOf(pdsref)} is already signed by {UserName}");
                    rows.Add(row);
                }
                foreach (var row in rows)
                {
                    int reference = Int(row["REF_TFI"]);
                    int rank = Int(row["RAN_TFI"]) + 1;
                    var now = DateTime.Now;
                    int day = (int)(now.Date - new DateTime(1970, 1, 1)).TotalDays + 2440588, seconds = (int)now.TimeOfDay.TotalSeconds;
                    string who = rank == 1 ? "S1A_TFI=?,S1D_TFI=?,S1T_TFI=?" : "S2D_TFI=?,S2T_TFI=?";
                    var values = new List<object>();
                    if (rank == 1) values.Add(UserName);
                    values.AddRange(new object[] { day, seconds, rank, rank >= Int(row["NBPTR_TFI"]) ? CntrSigned : CntrPrepared, reference });
                    Command(conn, "UPDATE S_TFI SET " + who + ",RAN_TFI=?,CNTR_TFI=? WHERE REF_TFI=?", values.ToArray()).ExecuteNonQuery();
                    Unlock(conn, reference);
                }
                return 1;
            });
        }

        /// <summary>
        /// Hands fully signed orders over for transmission: they are archived and unlocked. When one
        /// of them is not fully signed, none is sent and all are unlocked.
        /// </summary>
        public int SendFile(string xml)
        {
            return Run(conn =>
            {
                var refs = PdsRefs(xml).ToList();
                var rows = refs.Select(r => CheckOrder(conn, r, true)).ToList();
                int unsigned = rows.FindIndex(row => Int(row["CNTR_TFI"]) != CntrSigned);
                foreach (var pdsref in refs)
                {
                    if (unsigned < 0)
                        Command(conn, "UPDATE S_TFI SET CNTR_TFI=? WHERE REF_TFI=?", CntrArchived, RefOf(pdsref)).ExecuteNonQuery();
                    Unlock(conn, RefOf(pdsref));
                }
                if (unsigned >= 0)
                    throw new Exception($"Order {RefOf(refs[unsigned])} is not fully signed");
                return 1;
            });
        }

        /// <summary>Cancels (removes) an order that nobody else holds.</summary>
        public int DeleteFile(string xml)
        {
            return Run(conn =>
            {
                foreach (var pdsref in PdsRefs(xml))
                {
                    var row = CheckOrder(conn, pdsref, false);
                    string owner = Str(row["USRLCK_TFI"]);
                    if (owner != "" && owner != UserName)
                        throw new Exception($"Order {RefOf(pdsref)} is locked by {owner}");
                    Command(conn, "DELETE FROM S_TFI WHERE REF_TFI=?", RefOf(pdsref)).ExecuteNonQuery();
                }
                return 1;
            });
        }

        /// <summary>
        /// Applies the signature rule to the given orders: one waiting for signatures that already has
        /// the number it needs becomes signed. FileDetail is the JSON result (ids handled, one message
        /// per error with file paths as stored, end code and message).
        /// </summary>
        public int ApplyRules(string ids)
        {
            return Run(conn =>
            {
                var handled = new List<string>();
                var errors = new List<string>();
                foreach (int reference in Refs(ids))
                {
                    var row = ReadOrder(conn, reference);
                    if (row == null)
                    {
                        errors.Add($"Order {reference} not found");
                        continue;
                    }
                    if (!File.Exists(Str(row["FILN_TFI"])))
                    {
                        errors.Add($"Order {reference}: file {Str(row["FILN_TFI"])} not found");
                        continue;
                    }
                    if (Int(row["CNTR_TFI"]) == CntrPrepared && Int(row["RAN_TFI"]) >= Int(row["NBPTR_TFI"]))
                        Command(conn, "UPDATE S_TFI SET CNTR_TFI=? WHERE REF_TFI=?", CntrSigned, reference).ExecuteNonQuery();
                    handled.Add(reference.ToString(CultureInfo.InvariantCulture));
                }
                var result = new { ids = handled, errorlist = errors, enderrcode = errors.Count == 0 ? "0" : "1", endmessage = $"{handled.Count} order(s) processed, {errors.Count} error(s)" };
                FileDetail = Newtonsoft.Json.JsonConvert.SerializeObject(result).Replace("\\\\", "\\");
                return 1;
            });
        }

        /// <summary>Decimals of each reference currency in use, as a JSON object (ISO code → digits).</summary>
        public int LoadDecimalsOfCurrency()
        {
            return Run(conn =>
            {
                var result = new SortedDictionary<string, int>();
                using (var cmd = Command(conn, "SELECT DISTINCT DEVISE FROM DEVISE_REF_WEB"))
                using (var dr = cmd.ExecuteReader())
                    while (dr.Read())
                    {
                        string iso = Str(dr["DEVISE"]).ToUpperInvariant();
                        if (iso != "")
                            result[iso] = CurrencyDigits(iso);
                    }
                DecimalsOfCurrency = Newtonsoft.Json.JsonConvert.SerializeObject(result);
                return 1;
            });
        }

        static int CurrencyDigits(string iso)
        {
            foreach (var culture in CultureInfo.GetCultures(CultureTypes.SpecificCultures))
            {
                try
                {
                    if (new RegionInfo(culture.Name).ISOCurrencySymbol == iso)
                        return culture.NumberFormat.CurrencyDecimalDigits;
                }
                catch (ArgumentException)
                {
                }
            }
            return 2;
        }

        /// <summary>
        /// Orders of one list (Rjct, Disc, AFBlock, Lock, Arcv) of the entity, narrowed by the
        /// filter clause the caller built, from the 1-based row "from", at most "limit" rows (-1: all).
        /// XmlList is the &lt;root&gt; document without its closing tag.
        /// </summary>
        public int BuildXmlList(string typelist, string column, string filterclause, string order, string from, string limit)
        {
            string where;
            switch (typelist)
            {
                case "Rjct": where = "S_TFI.REJET_TFI<>0"; break;
                case "Disc": where = "S_TFI.REFUS_TFI<>0"; break;
                case "AFBlock": where = "S_TFI.AF_REJECT_TFI<>0"; break;
                case "Lock": where = "S_TFI.USRLCK_TFI IS NOT NULL"; break;
                case "Arcv": where = "S_TFI.CNTR_TFI=" + CntrArchived; break;
                default: ErrorString = "Unknown list " + typelist; return 0;
            }
            string filter = (filterclause ?? "").Trim();
            if (filter.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase))
                filter = filter.Substring(6);
            else if (filter.StartsWith("AND ", StringComparison.OrdinalIgnoreCase))
                filter = filter.Substring(4);
            if (filter != "")
                where += " AND (" + filter + ")";
            return Run(conn =>
            {
                var xml = new StringBuilder("<root>");
                string sql = "SELECT S_TFI.*,E.NOM AS NOMVPS,C.NOM AS NOMCLIENT,S.LIBELLE,D.DEVISE,U.NOM_UTIL,U.PRENOM_UTIL FROM S_TFI " +
                             "LEFT OUTER JOIN ENTITE E ON S_TFI.VPS_TFI=E.VPNAME LEFT OUTER JOIN ENTITE C ON S_TFI.VC_TFI=C.VPNAME " +
                             "LEFT OUTER JOIN SRVC S ON S_TFI.VFS_TFI=S.VXNAME " +
                             "LEFT OUTER JOIN (SELECT VPNAME,MIN(DEVISE) AS DEVISE FROM DEVISE_REF_WEB GROUP BY VPNAME) D ON D.VPNAME=S_TFI.VC_TFI " +
                             "LEFT OUTER JOIN (SELECT VUNAME,MIN(NOM_UTIL) AS NOM_UTIL,MIN(PRENOM_UTIL) AS PRENOM_UTIL FROM UTILS GROUP BY VUNAME) U ON U.VUNAME=S_TFI.S1A_TFI " +
                             "WHERE S_TFI.VPS_TFI=? AND " + where + " ORDER BY S_TFI.REF_TFI";
                int first = Math.Max(1, int.Parse(from, CultureInfo.InvariantCulture)), max = int.Parse(limit, CultureInfo.InvariantCulture);
                int n = 0, written = 0;
                using (var cmd = Command(conn, sql, Entity))
                using (var dr = cmd.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        if (++n < first || (max > 0 && written >= max))
                            continue;
                        var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 0; i < dr.FieldCount; i++)
                            row[dr.GetName(i)] = dr.IsDBNull(i) ? null : dr[i];
                        AppendFile(xml, row);
                        written++;
                    }
                }
                XmlList = xml.ToString();
                return 1;
            });
        }

        static DateTime? FromJulian(object day, object seconds)
        {
            int d = Int(day);
            return d == 0 ? (DateTime?)null : new DateTime(1970, 1, 1).AddDays(d - 2440588).AddSeconds(Int(seconds));
        }

        void AppendFile(StringBuilder xml, Dictionary<string, object> row)
        {
            var culture = CultureInfo.CurrentCulture;
            Func<DateTime?, string> date = d => d.HasValue ? d.Value.ToString(culture) : "";
            Func<bool, string> flag = b => b ? "1" : "0";
            string file = Str(row["FILN_TFI"]);
            string currency = Str(row["DEVISE"]);
            decimal total = row["TOT_TFI"] == null ? 0 : Convert.ToDecimal(row["TOT_TFI"], CultureInfo.InvariantCulture);
            int cntr = Int(row["CNTR_TFI"]);
            int reference = Int(row["REF_TFI"]);
            string guid = Str(row["GUID_TFI"]);
            var elements = new List<KeyValuePair<string, string>>();
            Action<string, string> add = (k, v) => elements.Add(new KeyValuePair<string, string>(k, v ?? ""));
            add("ref", reference.ToString(CultureInfo.InvariantCulture));
            add("refstring", Str(row["VPS_TFI"]) + "-" + reference.ToString(CultureInfo.InvariantCulture));
            add("guid", guid);
            add("lock", flag(row["USRLCK_TFI"] != null));
            add("locktype", Int(row["LOCKTYPE_TFI"]).ToString(CultureInfo.InvariantCulture));
            add("lockdesc", Str(row["LOCKDESC_TFI"]));
            add("userlock", Str(row["USRLCK_TFI"]));
            add("signint", flag(Int(row["SIGNINT_TFI"]) != 0));
            add("rank", Int(row["RAN_TFI"]).ToString(CultureInfo.InvariantCulture));
            add("nbptr", Int(row["NBPTR_TFI"]).ToString(CultureInfo.InvariantCulture));
            add("arcv", flag(cntr == CntrArchived));
            add("bin", "0");
            add("disc", flag(Int(row["REFUS_TFI"]) != 0));
            add("rjct", flag(Int(row["REJET_TFI"]) != 0));
            add("afrjct", flag(Int(row["AF_REJECT_TFI"]) != 0));
            add("saved", "0");
            add("paraphaccfct", "0");
            add("paraphopeunitacc", flag(Int(row["PARAPH_OPE_UNIT_ACC_TFI"]) != 0));
            add("allowedwaiting", "0");
            add("secprot", Int(row["ISA_TFI"]).ToString(CultureInfo.InvariantCulture));
            add("pki", "0");
            add("autacksealalgo", "0");
            add("certinfo", "");
            add("password", "");
            add("p2f", "0");
            add("currency", currency);
            add("fileamount", total.ToString("N2", culture) + (currency == "" ? "" : " " + currency));
            add("maxamountdisplay", "0");
            add("edit", "0");
            add("delete", "0");
            add("extract", "0");
            add("annul", "0");
            add("annulnote", "");
            foreach (var k in new[] { "edit", "ticket", "ticketresume", "paraph" })
            {
                add(k + "status", "0");
                add(k + "guid", "");
            }
            add("paraphsealstatus", "0");
            add("paraphsealinfos", "");
            add("vnbtotrn", Int(row["CUT_TFI"]).ToString(CultureInfo.InvariantCulture));
            add("dbvtotamount", total.ToString(CultureInfo.InvariantCulture));
            add("fullsign1", (Str(row["PRENOM_UTIL"]) + " " + Str(row["NOM_UTIL"])).Trim());
            add("nomvps", Str(row["NOMVPS"]));
            add("nomclient", Str(row["NOMCLIENT"]));
            add("superviseur", flag(UserName == SupervisorUser));
            add("libservice", Str(row["LIBELLE"]));
            long length = File.Exists(file) ? new FileInfo(file).Length : 0;
            var items = new Dictionary<int, string>
            {
                [1001] = Str(row["APP_TFI"]), [1002] = Str(row["VPS_TFI"]), [1003] = Int(row["PROL_TFI"]).ToString(CultureInfo.InvariantCulture),
                [1004] = Str(row["VFS_TFI"]), [1005] = Str(row["VC_TFI"]), [1006] = Str(row["VC_TFI"]), [1007] = Path.GetFileName(file),
                [1008] = length.ToString(CultureInfo.InvariantCulture), [1009] = date(FromJulian(row["CRED_TFI"], row["CRET_TFI"])),
                [1010] = date(FromJulian(row["PRD_TFI"], row["PRT_TFI"])), [1012] = Str(row["REFEXT_TFI"]), [1013] = Str(row["REFANT_TFI"]),
                [1014] = date(FromJulian(row["S1D_TFI"], row["S1T_TFI"])), [1015] = date(FromJulian(row["DATEEXEC_TFI"], 0)),
                [1016] = Str(row["URGENT_TFI"]), [1017] = total.ToString(culture), [1018] = Int(row["CUT_TFI"]).ToString(CultureInfo.InvariantCulture),
                [1019] = Path.GetFileNameWithoutExtension(file), [1030] = Str(row["AMOUNTDEV_TFI"]),
            };
            for (int i = 0; i < 10; i++)
                items[1020 + i] = Str(row["REF" + i + "_TFI"]);
            xml.Append("<file>");
            foreach (var e in elements)
                xml.Append('<').Append(e.Key).Append('>').Append(SecurityElement.Escape(e.Value)).Append("</").Append(e.Key).Append('>');
            foreach (var i in items)
                xml.Append("<item i=\"").Append(i.Key).Append("\">").Append(SecurityElement.Escape(i.Value)).Append("</item>");
            xml.Append("</file>");
        }

        /// <summary>
        /// The remittances (payment information blocks) of an order's payment file, with their
        /// records, totals and header data. FileDetail is the &lt;root&gt; document without its
        /// closing tag.
        /// </summary>
        public int ViewOtherFile(string id, string guid, string linesperpage)
        {
            return Run(conn =>
            {
                var pdsref = new XElement("PDSREF", id, new XElement("GUID", guid));
                var row = CheckOrder(conn, pdsref, false);
                var remittances = ReadRemittances(Str(row["FILN_TFI"]));
                var nf = CultureInfo.CurrentCulture.NumberFormat;
                bool signed = Int(row["CNTR_TFI"]) == CntrSigned || Int(row["CNTR_TFI"]) == CntrArchived;
                string currencyref = remittances.Select(r => r.Currency).FirstOrDefault() ?? "";
                var root = new XElement("PDSREF",
                    new XElement("NREMISE", remittances.Count),
                    new XElement("SEPMIL", nf.NumberGroupSeparator == "\u00A0" ? " " : nf.NumberGroupSeparator),
                    new XElement("SEPDEC", nf.NumberDecimalSeparator),
                    new XElement("VIREMENT", remittances.Any(r => r.Transfer) ? 1 : 0),
                    new XElement("RANG", Int(row["RAN_TFI"])),
                    new XElement("DECNB", CurrencyDigits(currencyref)),
                    new XElement("PTRNAME", UserName),
                    new XElement("CURRENCYREF", currencyref),
                    new XElement("TRI", 0),
                    new XElement("REMISELIST", string.Join("~", remittances.Select(r => r.Id))),
                    new XElement("RECORDNBLIST", string.Join("~", remittances.Select(r => r.Records.Count))),
                    new XElement("REFUSALRECLIST", string.Join("~", remittances.Select(r => ""))),
                    new XElement("OPTRREFRECLIST", string.Join("~", remittances.Select(r => ""))));
                foreach (var r in remittances)
                {
                    int digits = CurrencyDigits(r.Currency);
                    Func<decimal, string> amount = a => a.ToString("N" + digits, CultureInfo.CurrentCulture);
                    decimal total = r.Records.Sum(x => x.Amount);
                    root.Add(new XElement("REMISETAB",
                        new XElement("ID", r.Id), new XElement("HPREF", r.Reference), new XElement("HPNAME", r.Name),
                        new XElement("HPACCOUNT", r.Account), new XElement("HPULTIMATE", r.Ultimate), new XElement("HPDATE", r.Date),
                        new XElement("RECORDNB", r.Records.Count), new XElement("CURRENCY", r.Currency), new XElement("DECNB", digits),
                        new XElement("AMOUNTTOT", amount(total)), new XElement("SIGNEDTOT", amount(signed ? total : 0)),
                        new XElement("REFUSEDTOT", amount(0)), new XElement("PENDINGTOT", amount(signed ? 0 : total)),
                        new XElement("OTHPTRACCTOT", amount(0)), new XElement("OTHPTRREFTOT", amount(0))));
                }
                FileDetail = "<root>" + root.ToString(SaveOptions.DisableFormatting);
                return 1;
            });
        }

        /// <summary>
        /// One page of the records of one remittance, for the paraph (approval) view. XmlList is the
        /// &lt;root&gt; document without its closing tag.
        /// </summary>
        public int ConsultParaphBuildXmlList(string xml, string linesperpage)
        {
            return Run(conn =>
            {
                var request = XElement.Parse(xml);
                int reference = RefOf(request), remid = (int)request.Element("REMISE"), page = (int)request.Element("PAGE");
                int lines = int.Parse(linesperpage, CultureInfo.InvariantCulture);
                var row = ReadOrder(conn, reference);
                if (row == null)
                    throw new Exception($"Order {reference} not found");
                var remittance = ReadRemittances(Str(row["FILN_TFI"])).FirstOrDefault(r => r.Id == remid);
                if (remittance == null)
                    throw new Exception($"Remittance {remid} not found");
                var cp = new XElement("cp", new XElement("colamount", 1),
                    new XElement("title", "Name"), new XElement("title", "Account"), new XElement("title", "Reference"));
                foreach (var rec in remittance.Records.Skip((Math.Max(page, 1) - 1) * lines).Take(lines > 0 ? lines : int.MaxValue))
                    cp.Add(new XElement("record", new XElement("id", rec.Id), new XElement("montant", rec.Amount.ToString(CultureInfo.CurrentCulture)),
                        new XElement("notes", ""), new XElement("status", ""), new XElement("currency", remittance.Currency), new XElement("remise", remid),
                        new XElement("page", page), new XElement("waiting", 0), new XElement("refused", 0),
                        new XElement("c1", rec.Name), new XElement("c2", rec.Account), new XElement("c3", rec.Reference)));
                XmlList = "<root>" + new XElement("pdsref", new XElement("remise", cp)).ToString(SaveOptions.DisableFormatting);
                return 1;
            });
        }

        class Record
        {
            public string Id, Name, Account, Reference;
            public decimal Amount;
        }

        class Remittance
        {
            public int Id;
            public bool Transfer;
            public string Reference, Name, Account, Ultimate, Date, Currency;
            public List<Record> Records = new List<Record>();
        }

        /// <summary>The PmtInf blocks of an ISO 20022 credit transfer or direct debit initiation file.</summary>
        static List<Remittance> ReadRemittances(string path)
        {
            var doc = XDocument.Load(path);
            Func<XElement, string, XElement> child = (e, name) => e?.Elements().FirstOrDefault(x => x.Name.LocalName == name);
            Func<XElement, string[], string> text = (e, names) =>
            {
                foreach (var n in names)
                    e = child(e, n);
                return e == null ? "" : e.Value.Trim();
            };
            var result = new List<Remittance>();
            foreach (var pmtinf in doc.Descendants().Where(e => e.Name.LocalName == "PmtInf"))
            {
                bool transfer = child(pmtinf, "Dbtr") != null;
                string party = transfer ? "Dbtr" : "Cdtr";
                var r = new Remittance
                {
                    Id = result.Count + 1,
                    Transfer = transfer,
                    Reference = text(pmtinf, new[] { "PmtInfId" }),
                    Name = text(pmtinf, new[] { party, "Nm" }),
                    Account = text(pmtinf, new[] { party + "Acct", "Id", "IBAN" }),
                    Ultimate = text(pmtinf, new[] { "Ultmt" + party, "Nm" }),
                    Date = transfer ? text(pmtinf, new[] { "ReqdExctnDt" }) : text(pmtinf, new[] { "ReqdColltnDt" }),
                };
                string other = transfer ? "Cdtr" : "Dbtr";
                foreach (var tx in pmtinf.Elements().Where(e => e.Name.LocalName == "CdtTrfTxInf" || e.Name.LocalName == "DrctDbtTxInf"))
                {
                    var amt = tx.Descendants().FirstOrDefault(e => e.Name.LocalName == "InstdAmt");
                    if (amt != null && string.IsNullOrEmpty(r.Currency))
                        r.Currency = (string)amt.Attribute("Ccy");
                    r.Records.Add(new Record
                    {
                        Id = (r.Records.Count + 1).ToString(CultureInfo.InvariantCulture),
                        Amount = amt == null ? 0 : decimal.Parse(amt.Value.Trim(), CultureInfo.InvariantCulture),
                        Name = text(tx, new[] { other, "Nm" }),
                        Account = text(tx, new[] { other + "Acct", "Id", "IBAN" }),
                        Reference = text(tx, new[] { "PmtId", "EndToEndId" }),
                    });
                }
                r.Currency = r.Currency ?? "";
                result.Add(r);
            }
            if (result.Count == 0)
                throw new Exception("No remittance in " + Path.GetFileName(path));
            return result;
        }
    }
}
