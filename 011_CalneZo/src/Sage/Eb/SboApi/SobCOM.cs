using System;
using System.Data.OleDb;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using CalneZo;
using Sage.Eb.SageID;

namespace Sage.Eb.SboApi
{
    /// <summary>
    /// The SFB back-office façade of one caller (tenant, sign-in code, user): the holding of a
    /// bank identity, and the store (mailbox) of the files the server holds for a client company
    /// (socid) of that bank identity (octaveid) on a service. The store is the server-held files
    /// table TRF_FIC of the tenant's database; a file counts as read once NBRACCACK is non-zero.
    /// </summary>
    public class SobCOM
    {
        private readonly string tenant;
        private readonly string codeid;
        private readonly string libuser;

        /// <summary>Id of the transmission job started by the last SendComm.</summary>
        public string id { get; private set; }

        public SobCOM(string Tenant, string CodeID, string LibUser)
        {
            tenant = Tenant;
            codeid = CodeID;
            libuser = LibUser;
        }

        /// <summary>Creates the holding entity whose code is the checked identity.</summary>
        public void createHolding(SfbprovController.CreateHoldingQuery oQuery, OctaveInfo oInfo)
        {
            using (OleDbConnection oConnection = Open())
            {
                Execute(oConnection, "INSERT INTO ENTITE(VPNAME,NOM,TYPE_PARTENAIRE,VALIDITE_CONTRAT,ACTIONUSER) VALUES (?,?,2,0,?)", oQuery.octaveid, oQuery.holdingname, libuser);
                Execute(oConnection, "INSERT INTO SIGN_ENT(VPNAME,ENSEIGNE) VALUES (?,?)", oQuery.octaveid, oQuery.holdingname);
            }
        }

        /// <summary>Sends the file (a path on this server) of the client company socid to the bank of
        /// the BIC on the service, through the transfer server; id is then the job's request id.</summary>
        public void SendComm(string ComputerName, string FileName, SfbcommController.SendCommQuery oQuery)
        {
            string client;
            using (OleDbConnection oConnection = Open())
            using (OleDbCommand oCommand = new OleDbCommand("SELECT VPNAME FROM SIGN_ENT WHERE TYPE_AUTRE_IDENT=11 AND ID_ENTREPRISE_OTHE=?", oConnection))
            {
                oCommand.Parameters.Add("?", OleDbType.VarWChar, 50).Value = Regex.Replace(oQuery.socid ?? "", @"[\{\-\}]", "");
                client = (oCommand.ExecuteScalar() as string)?.Trim() ?? throw new Exception("unknown socid " + oQuery.socid);
            }
            SERVERCOMLib.File oFile = new SERVERCOMLib.File
            {
                Dsn = MyConfig.AppSettings(tenant, "Dsn"),
                ServerName = tenant,
                ComputerName = ComputerName ?? "",
                BicCode = oQuery.bic,
                ServiceName = oQuery.service,
                ClientName = client,
                Protocol = (int)oQuery.protocol,
                Reference = oQuery.reference ?? "",
                LogicalFileName = oQuery.filename ?? "",
                FileName = FileName
            };
            oFile.Send();
            id = oFile.RequestID;
        }

        /// <summary>The unread files of the store: &lt;filelist&gt;&lt;item&gt;&lt;id/&gt;&lt;physfilename/&gt;&lt;bic/&gt;&lt;/item&gt;…</summary>
        public string getStoreList(SfbstoreController.ListStoreQuery oQuery)
        {
            XElement oList = new XElement("filelist");
            using (OleDbConnection oConnection = Open())
            using (OleDbCommand oCommand = StoreCommand(oConnection, "SELECT ID_FIC,NOMFICDEP,S.IDBIC FROM TRF_FIC LEFT OUTER JOIN SIGN_ENT S ON S.VPNAME=VPNAMEFIC WHERE NBRACCACK=0 AND ", oQuery.octaveid, oQuery.socid, oQuery.service, null))
            using (OleDbDataReader oReader = oCommand.ExecuteReader())
            {
                while (oReader.Read())
                    oList.Add(new XElement("item", new XElement("id", oReader["ID_FIC"].ToString()),
                        new XElement("physfilename", oReader["NOMFICDEP"].ToString().Trim()), new XElement("bic", oReader["IDBIC"].ToString().Trim())));
            }
            return oList.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>The file of the store named by fileid: &lt;filedata&gt;&lt;item&gt;&lt;physfilename/&gt;&lt;/item&gt;&lt;/filedata&gt;, no item when unknown.</summary>
        public string getStorefile(SfbstoreController.GetStoreQuery oQuery)
        {
            XElement oList = new XElement("filedata");
            using (OleDbConnection oConnection = Open())
            using (OleDbCommand oCommand = StoreCommand(oConnection, "SELECT NOMFICDEP FROM TRF_FIC WHERE ", oQuery.octaveid, oQuery.socid, oQuery.service, oQuery.fileid))
            using (OleDbDataReader oReader = oCommand.ExecuteReader())
            {
                while (oReader.Read())
                    oList.Add(new XElement("item", new XElement("physfilename", oReader["NOMFICDEP"].ToString().Trim())));
            }
            return oList.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>Counts one more read of the file of the store named by fileid.</summary>
        public void setFileRead(SfbstoreController.GetStoreQuery oQuery)
        {
            using (OleDbConnection oConnection = Open())
            using (OleDbCommand oCommand = StoreCommand(oConnection, "UPDATE TRF_FIC SET NBRACCACK=NBRACCACK+1,DATETIMEACC={fn now()} WHERE ", oQuery.octaveid, oQuery.socid, oQuery.service, oQuery.fileid))
            {
                oCommand.ExecuteNonQuery();
            }
        }

        /// <summary>The files of the service for the client companies of socid at the bank
        /// identity octaveid or the banks attached to it; one file when fileid is given.</summary>
        private static OleDbCommand StoreCommand(OleDbConnection oConnection, string sql, string octaveid, string socid, string service, string fileid)
        {
            OleDbCommand oCommand = new OleDbCommand();
            oCommand.Connection = oConnection;
            oCommand.CommandText = sql + "RTRIM(VXNAMEFIC)=? AND (VPNAMEFIC=? OR VPNAMEFIC IN (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY=?))"
                + " AND VCNAMEFIC IN (SELECT VPNAME FROM SIGN_ENT WHERE TYPE_AUTRE_IDENT=11 AND ID_ENTREPRISE_OTHE=?)" + (fileid == null ? " ORDER BY ID_FIC" : " AND ID_FIC=?");
            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = service;
            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = octaveid;
            oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = octaveid;
            oCommand.Parameters.Add("?", OleDbType.VarWChar, 50).Value = Regex.Replace(socid ?? "", @"[\{\-\}]", "");
            if (fileid != null)
                oCommand.Parameters.Add("?", OleDbType.Integer).Value = int.Parse(fileid);
            return oCommand;
        }

        private OleDbConnection Open()
        {
            OleDbConnection oConnection = new OleDbConnection(MyConfig.AppSettings(tenant, "Dsn"));
            oConnection.MyOpen();
            return oConnection;
        }

        private static void Execute(OleDbConnection oConnection, string sql, params string[] values)
        {
            using (OleDbCommand oCommand = new OleDbCommand(sql, oConnection))
            {
                foreach (string value in values)
                    oCommand.Parameters.Add("?", OleDbType.VarWChar, 128).Value = (object)value ?? DBNull.Value;
                oCommand.ExecuteNonQuery();
            }
        }
    }
}
