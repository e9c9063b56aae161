// Stand-in for SERVERSOBLib.SOB, the product's provisioning server (COM), which cannot be had
// here. It creates entities, bank agencies, accounts, bank contracts, users and signers, keeps
// contract signature rules and lists banks, bank contracts and profiles, with only the members
// 011 calls. This stand-in does that work itself on the tables of the database it is pointed at
// (DsnFi, an OLE DB connection string, through the OleDb stand-in): ENTITE/SIGN_ENT, AGENCE,
// CPTE, WMCONTRACT/EBICSMD, UTILS/IUT/PRU, S_PTR, PRF, PTC, EBICSUSERS_DEM and CONTRACTRULES.
// Codes are made from the names given, 8 characters at most, unique in their table.
using System;
using System.Data.OleDb;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace SERVERSOBLib
{
    public class SOB
    {
        private const int EbicsProtocol = 268435456;

        public string ServerName { get; set; }
        public short DsnFiType { get; set; }
        public string DsnFi { get; set; }

        /// <summary>Creates an entity of the given type (1 institution, 2 holding bank, 3 subsidiary,
        /// 4 enterprise, 5 SaaS) under parent (empty: none) and returns its code.</summary>
        public string CreateEntite(string name, uint type, string parent, string nationalid, int niveau, string alias,
            string address1, string address2, string address3, string postcode, string state, string town, string town2,
            string isocountrycode, string actif, string tscrea)
        {
            using (OleDbConnection conn = Open())
            {
                if (!string.IsNullOrEmpty(parent) && !Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", parent))
                    throw new Exception("parent entity not exist");
                string code = NewCode(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", name);
                Execute(conn, "INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,ATTACH_ENTITY,VALIDITE_CONTRAT) VALUES (?,?,?,?,0)",
                    code, name, (int)type, string.IsNullOrEmpty(parent) ? null : parent);
                Execute(conn, "INSERT INTO SIGN_ENT(VPNAME,ENSEIGNE,ADRESSE1,ADRESSE2,ADRESSE3,CODE_POSTAL,REGION,VILLE,CODEPAYS,ID_ENTREPRISE) VALUES (?,?,?,?,?,?,?,?,?,?)",
                    code, name, address1, address2, address3, postcode, state, town, isocountrycode, nationalid);
                return code;
            }
        }

        /// <summary>Creates an agency of the bank entity bankcode and returns its code.</summary>
        public string CreateAgence(string bankcode, string name, string otheridtype, string otherid, string address1,
            string address2, string address3, string postcode, string state, string isocountrycode, string domiciliation,
            string biccode, string tscrea, string alias, string actif)
        {
            using (OleDbConnection conn = Open())
            {
                if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", bankcode))
                    throw new Exception("bank not exist");
                string code = NewCode(conn, "SELECT 1 FROM AGENCE WHERE CODEAGENCE=?", name);
                Execute(conn, "INSERT INTO AGENCE(CODEAGENCE,VPNAME,NOM,TYPE_AUTRE_IDENT,ID_AUTRE,ADRESSE1,ADRESSE2,ADRESSE3,CODE_POSTAL,REGION,CODEPAYS,DOMICILIATION,IDBIC) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?)",
                    code, bankcode, name, otheridtype, otherid, address1, address2, address3, postcode, state, isocountrycode, domiciliation, biccode);
                return code;
            }
        }

        /// <summary>Creates the account number of entity in the agency. 0: not created (unknown entity
        /// or agency, or the number is already in the agency), 1: created.</summary>
        public int CreateCompte(string entitycode, string alias, string agencycode, string accountname, string accountnumber,
            string ibankey, string currencycode, string transmitter, string clientid, string tscrea, string rib, string bban,
            string isocountrycode)
        {
            using (OleDbConnection conn = Open())
            {
                if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", entitycode)
                    || !Exists(conn, "SELECT 1 FROM AGENCE WHERE CODEAGENCE=?", agencycode)
                    || Exists(conn, "SELECT 1 FROM CPTE WHERE CODEAGENCE=? AND COMPTE=?", agencycode, accountnumber))
                    return 0;
                Execute(conn, "INSERT INTO CPTE(COMPTE,CODEAGENCE,IBAN_KEY,VPNAME,LIBELLE,DEVISE,EMETTEUR,IDCLIENT,CODEPAYS) VALUES (?,?,?,?,?,?,?,?,?)",
                    accountnumber, agencycode, ibankey, entitycode, accountname, currencycode, transmitter, clientid, isocountrycode);
                return 1;
            }
        }

        /// <summary>0: created, 1: the contract already exists, 2: the bank has no EBICS host id.</summary>
        public int CreateEbicsContrat(string entitycode, string bankcode, string servicecode, string label, string ebicsformat,
            string internalsignature, string realsignature, string ebicspartnerid, string ebicsuserid, string ebicstestmode,
            string servicecoderecon, string autotransmission, string maxamount, string maxamountmode, string tscrea)
        {
            using (OleDbConnection conn = Open())
            {
                if (ContractExists(conn, EbicsProtocol, entitycode, bankcode, servicecode))
                    return 1;
                if (!Exists(conn, "SELECT 1 FROM EBICSUSERS_DEM WHERE VPNAME=? AND HOSTID IS NOT NULL", bankcode))
                    return 2;
                AddContract(conn, EbicsProtocol, entitycode, bankcode, servicecode);
                Execute(conn, "INSERT INTO EBICSMD(VPNAME,VXNAME,VCNAME,LIBELLE,SIGN_INTERNE,TEST,FILEFORMAT_W,RECON_SRVC_W) VALUES (?,?,?,?,?,?,?,?)",
                    bankcode, servicecode, entitycode, label, int.Parse(internalsignature), int.Parse(ebicstestmode), ebicsformat, servicecoderecon);
                return 0;
            }
        }

        /// <summary>0: created, 1: the contract already exists.</summary>
        public int CreateFtpContrat(string entitycode, string bankcode, string servicecode, string label, string internalsignature,
            string realsignature, string userid, string password, string account, string servicecoderecon, string autotransmission,
            string maxamount, string maxamountmode, string tscrea)
        {
            return CreateContract(128, entitycode, bankcode, servicecode);
        }

        /// <summary>0: created, 1: the contract already exists.</summary>
        public int CreateSFtpContrat(string entitycode, string bankcode, string servicecode, string label, string internalsignature,
            string realsignature, string userid, string password, string servicecoderecon, string autotransmission,
            string maxamount, string maxamountmode, string tscrea)
        {
            return CreateContract(536870912, entitycode, bankcode, servicecode);
        }

        /// <summary>0: created, 1: the contract already exists.</summary>
        public int CreateSwiftContrat(string entitycode, string bankcode, string servicecode, string label, string internalsignature,
            string realsignature, string requestordn, string requesttype, string fileinfo, string servicecoderecon,
            string autotransmission, string maxamount, string maxamountmode, string tscrea)
        {
            return CreateContract(67108864, entitycode, bankcode, servicecode);
        }

        /// <summary>Records the signature rules of an existing contract, replacing the former ones.</summary>
        public void UpdateContratRules(int protocol, string entitycode, string bankcode, string servicecode, string rankinternalsig,
            string rankrealsig, string internalvisutype, string internalvisurights, string realvisutype, string realarchivetype,
            string realvisurights, string realarchiverights, string internalrank1type, string internalrank2type,
            string realrank1type, string realrank2type, string internalrank1rights, string internalrank2rights,
            string realrank1rights, string realrank2rights, string notifyinternalsig, string joinfileinternalsig,
            string notifyrealsig, string joinfilerealsig, string internalparaph, string realparaph, string autotransmission,
            string detailsession, string actif, string tscrea)
        {
            using (OleDbConnection conn = Open())
            {
                if (!ContractExists(conn, protocol, entitycode, bankcode, servicecode))
                    throw new Exception("contract not exist");
                Execute(conn, "DELETE FROM CONTRACTRULES WHERE VPNAME=? AND VXNAME=? AND VCNAME=? AND PROTOCOLE=?", bankcode, servicecode, entitycode, protocol);
                Execute(conn, "INSERT INTO CONTRACTRULES(VPNAME,VXNAME,VCNAME,PROTOCOLE,RANK_INTERNE,RANK_REEL,VISU_INTERNE,VISU_REEL,ARCHIVE_REEL,RANG_INTERNE,RANG_REEL,OPTIONS) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)",
                    bankcode, servicecode, entitycode, protocol, int.Parse(rankinternalsig), int.Parse(rankrealsig),
                    internalvisutype + "|" + internalvisurights, realvisutype + "|" + realvisurights, realarchivetype + "|" + realarchiverights,
                    internalrank1type + "|" + internalrank1rights + "|" + internalrank2type + "|" + internalrank2rights,
                    realrank1type + "|" + realrank1rights + "|" + realrank2type + "|" + realrank2rights,
                    notifyinternalsig + joinfileinternalsig + notifyrealsig + joinfilerealsig + internalparaph + realparaph + autotransmission + detailsession);
            }
        }

        /// <summary>The banks (institutions with a BIC) that offer the protocol:
        /// &lt;banks&gt;&lt;item&gt;&lt;vpname/&gt;&lt;nom/&gt;&lt;idbic/&gt;&lt;codepays/&gt;&lt;/item&gt;…</summary>
        public string GetBanksList(int valid, int protocol)
        {
            using (OleDbConnection conn = Open())
            {
                return List(conn, "banks", "SELECT E.VPNAME,E.NOM,S.IDBIC,S.CODEPAYS FROM ENTITE E INNER JOIN SIGN_ENT S ON S.VPNAME=E.VPNAME INNER JOIN PTC P ON P.VPNAME=E.VPNAME AND P.TYPE=? WHERE E.TYPE_PARTENAIRE=1 AND S.IDBIC IS NOT NULL AND (?=0 OR E.VALIDITE_CONTRAT=0) ORDER BY E.VPNAME",
                    protocol, valid);
            }
        }

        /// <summary>The bank contracts offered to the SaaS clients (client $AA$) for the protocol, with
        /// their URL: &lt;bankcontracts&gt;&lt;item&gt;&lt;vpxname&gt;BANK-SERVICE&lt;/vpxname&gt;&lt;url/&gt;…</summary>
        public string GetBankContractUrlOfSaaSList(int protocol)
        {
            using (OleDbConnection conn = Open())
            {
                if (protocol != EbicsProtocol)
                    return "<bankcontracts/>";
                return List(conn, "bankcontracts", "SELECT CONCAT(RTRIM(VPNAME),'-',RTRIM(VXNAME)) AS VPXNAME,URL FROM EBICSMD WHERE VCNAME='$AA$' AND URL IS NOT NULL ORDER BY VPNAME,VXNAME");
            }
        }

        /// <summary>Creates a user of the entity with the profile idprf and returns the user code.</summary>
        public string CreateUser(string entitycode, string lastname, string firstname, string email, string phone, string fax,
            string lcid, string idprf, string tscrea, string umapilogin, string umapipassword)
        {
            using (OleDbConnection conn = Open())
            {
                if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", entitycode))
                    throw new Exception("entity not exist");
                if (!Exists(conn, "SELECT 1 FROM PRF WHERE IDPRF=? AND (VPNAME=? OR VPNAME='$AA$')", int.Parse(idprf), entitycode))
                    throw new Exception("profil not exist");
                string code = AddUser(conn, entitycode, lastname, firstname, email, int.Parse(lcid));
                // The user signs in with his mail (his code without one).
                Execute(conn, "INSERT INTO IUT(VUNAME,ID_UTIL) VALUES (?,?)", code, string.IsNullOrEmpty(email) ? code : email);
                Execute(conn, "INSERT INTO PRU(VUNAME,IDPRF,ACTIF) VALUES (?,?,1)", code, int.Parse(idprf));
                return code;
            }
        }

        /// <summary>The profiles usable by the entity: &lt;profils&gt;&lt;item&gt;&lt;idprf/&gt;&lt;profil/&gt;…</summary>
        public string GetProfilsList(string entitycode)
        {
            using (OleDbConnection conn = Open())
            {
                return List(conn, "profils", "SELECT IDPRF,PROFIL FROM PRF WHERE VPNAME=? OR VPNAME='$AA$' ORDER BY IDPRF", entitycode);
            }
        }

        /// <summary>Creates a signer (a user who holds signatures) of the entity and returns its code.</summary>
        public string CreateSBOSigner(string entitycode, string email)
        {
            using (OleDbConnection conn = Open())
            {
                if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", entitycode))
                    throw new Exception("entity not exist");
                string code = AddUser(conn, entitycode, email ?? entitycode, null, email, 0);
                Execute(conn, "INSERT INTO S_PTR(ALI_PTR) VALUES (?)", code);
                return code;
            }
        }

        /// <summary>The welcome mail of a user: who they are, their user code and where to sign in.</summary>
        public string GetHtmlMailContent(string usercode, string url)
        {
            using (OleDbConnection conn = Open())
            {
                var cmd = Command(conn, "SELECT NOM_UTIL,PRENOM_UTIL,VPNAME FROM UTILS WHERE VUNAME=?", usercode);
                using (OleDbDataReader r = cmd.ExecuteReader())
                {
                    if (!r.Read())
                        throw new Exception("user not exist");
                    string name = (r["PRENOM_UTIL"].ToString().Trim() + " " + r["NOM_UTIL"].ToString().Trim()).Trim();
                    return string.Format("<html><body><p>Bonjour {0},</p><p>Votre compte {1} de l'entit&eacute; {2} est d&eacute;clar&eacute;.</p><p><a href=\"{3}\">{3}</a></p></body></html>",
                        WebUtility.HtmlEncode(name), WebUtility.HtmlEncode(usercode), WebUtility.HtmlEncode(r["VPNAME"].ToString().Trim()), WebUtility.HtmlEncode(url));
                }
            }
        }

        /// <summary>The e-mail address of a user (empty when the user has none).</summary>
        public string GetEmailUtil(string usercode)
        {
            using (OleDbConnection conn = Open())
            {
                object o = Command(conn, "SELECT EMAIL_UTIL FROM UTILS WHERE VUNAME=?", usercode).ExecuteScalar();
                if (o == null)
                    throw new Exception("user not exist");
                return o == DBNull.Value ? "" : o.ToString().Trim();
            }
        }

        private int CreateContract(int protocol, string entitycode, string bankcode, string servicecode)
        {
            using (OleDbConnection conn = Open())
            {
                if (ContractExists(conn, protocol, entitycode, bankcode, servicecode))
                    return 1;
                AddContract(conn, protocol, entitycode, bankcode, servicecode);
                return 0;
            }
        }

        private static void AddContract(OleDbConnection conn, int protocol, string entitycode, string bankcode, string servicecode)
        {
            if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", entitycode))
                throw new Exception("entity not exist");
            if (!Exists(conn, "SELECT 1 FROM ENTITE WHERE VPNAME=?", bankcode))
                throw new Exception("bank not exist");
            Execute(conn, "INSERT INTO WMCONTRACT(VPNAME,VXNAME,VCNAME,PROTOCOLE,CONTRACTMODE) VALUES (?,?,?,?,0)",
                bankcode, servicecode, entitycode, protocol);
        }

        private static bool ContractExists(OleDbConnection conn, int protocol, string entitycode, string bankcode, string servicecode)
        {
            return Exists(conn, "SELECT 1 FROM WMCONTRACT WHERE VPNAME=? AND VXNAME=? AND VCNAME=? AND PROTOCOLE=?", bankcode, servicecode, entitycode, protocol);
        }

        private static string AddUser(OleDbConnection conn, string entitycode, string lastname, string firstname, string email, int lcid)
        {
            string code = NewCode(conn, "SELECT 1 FROM UTILS WHERE VUNAME=?", lastname);
            Execute(conn, "INSERT INTO UTILS(VUNAME,VPNAME,NOM_UTIL,PRENOM_UTIL,EMAIL_UTIL,LCID) VALUES (?,?,?,?,?,?)",
                code, entitycode, lastname, firstname, email, lcid);
            return code;
        }

        /// <summary>A code made of the letters and digits of name, upper case, 8 characters at most;
        /// when taken, its first 6 characters and a number from 01 to 99.</summary>
        private static string NewCode(OleDbConnection conn, string existsSql, string name)
        {
            string basecode = new string((name ?? "").ToUpperInvariant().Where(c => (c >= 'A' && c <= 'Z') || (c >= '0' && c <= '9')).ToArray());
            if (basecode.Length == 0)
                basecode = "X";
            string code = basecode.Length > 8 ? basecode.Substring(0, 8) : basecode;
            for (int i = 1; Exists(conn, existsSql, code); i++)
            {
                if (i > 99)
                    throw new Exception("no code left for " + name);
                code = (basecode.Length > 6 ? basecode.Substring(0, 6) : basecode) + i.ToString("00");
            }
            return code;
        }

        private OleDbConnection Open()
        {
            OleDbConnection conn = new OleDbConnection(DsnFi);
            conn.Open();
            return conn;
        }

        private static OleDbCommand Command(OleDbConnection conn, string sql, params object[] values)
        {
            OleDbCommand cmd = new OleDbCommand(sql, conn);
            foreach (object v in values)
                cmd.Parameters.Add(new OleDbParameter("?", v ?? DBNull.Value));
            return cmd;
        }

        private static void Execute(OleDbConnection conn, string sql, params object[] values)
        {
            using (OleDbCommand cmd = Command(conn, sql, values))
                cmd.ExecuteNonQuery();
        }

        private static bool Exists(OleDbConnection conn, string sql, params object[] values)
        {
            using (OleDbCommand cmd = Command(conn, sql, values))
            using (OleDbDataReader r = cmd.ExecuteReader())
                return r.Read();
        }

        /// <summary>The rows as &lt;root&gt;&lt;item&gt;&lt;column&gt;value&lt;/column&gt;…&lt;/item&gt;…, column names in lower case.</summary>
        private static string List(OleDbConnection conn, string root, string sql, params object[] values)
        {
            XElement list = new XElement(root);
            using (OleDbCommand cmd = Command(conn, sql, values))
            using (OleDbDataReader r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    XElement item = new XElement("item");
                    for (int i = 0; i < r.FieldCount; i++)
                        item.Add(new XElement(r.GetName(i).ToLowerInvariant(), r.IsDBNull(i) ? "" : r.GetValue(i).ToString().Trim()));
                    list.Add(item);
                }
            }
            return list.ToString(SaveOptions.DisableFormatting);
        }
    }
}
