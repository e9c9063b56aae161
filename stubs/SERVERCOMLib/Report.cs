// Stand-in for the product's notification server (COM class SERVERNTFLib.Report, CLSID 39A1F5D2-…): sends
// a notification mail and re-sends one from the notification history. There is no mail relay: a mail is
// delivered as an .eml file into the tenant's mail/ folder (see Server.cs); with Dsn set, it is also kept
// in the history the supervision routes read (HST_NTF, DATANTF holding <NTF><TO/><BODY/></NTF>).
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using MySqlConnector;

namespace SERVERNTFLib
{
    [Guid("39A1F5D2-0ED4-11D3-8B65-00A024A7D848")]
    public class Report : SERVERCOMLib.ServerObject
    {
        public string ServerName { get; set; } = "";
        public string EntityName { get; set; } = "";
        public string Alias { get; set; } = "";
        public string Recipients { get; set; } = "";
        public int RegroupMode { get; set; }
        public string Subject { get; set; } = "";
        public string Message { get; set; } = "";

        protected override string Tenant => ServerName;

        public object Send()
        {
            if (string.IsNullOrWhiteSpace(Recipients)) throw new ArgumentException("No recipient");
            string l_strMail = Deliver(Recipients, Subject, Message);
            if (string.IsNullOrEmpty(Dsn)) return true;
            var l_oNtf = new XmlDocument();
            var l_oRoot = (XmlElement)l_oNtf.AppendChild(l_oNtf.CreateElement("NTF"));
            l_oRoot.AppendChild(l_oNtf.CreateElement("TO")).InnerText = Recipients;
            l_oRoot.AppendChild(l_oNtf.CreateElement("BODY")).InnerText = Message ?? "";
            using (var l_oConn = Open())
            {
                int l_iId = NextId(l_oConn, "HST_NTF", "IDHSTNTF");
                Exec(l_oConn, "INSERT INTO HST_NTF (IDHSTNTF,DATENTF,ALIASNTF,VPNAME,OBJECT,NOMDOM,TYPE,TYPENTF,NOMFICTRACE,PTCEXTRAINFO) VALUES (?,?,?,?,?,?,0,?,?,?)",
                    l_iId, DateTime.Now, Alias, EntityName, Subject, ComputerName, RegroupMode, l_strMail, Encoding.UTF8.GetBytes("delivered to " + Recipients));
                Exec(l_oConn, "INSERT INTO DATANTF (IDHSTNTF,DATANTF) VALUES (?,?)", l_iId, Encoding.UTF8.GetBytes(l_oNtf.OuterXml));
            }
            return true;
        }

        /// <summary>Sends notification p_iId of the history again, as a new history entry.</summary>
        public object ReSend(int p_iId, string p_strDsn)
        {
            Dsn = p_strDsn;
            using (var l_oConn = Open())
            {
                byte[] l_aData = Scalar(l_oConn, "SELECT DATANTF FROM DATANTF WHERE IDHSTNTF=?", p_iId) as byte[]
                    ?? throw new Exception("Notification " + p_iId + " not found");
                var l_oNtf = new XmlDocument { XmlResolver = null };
                l_oNtf.LoadXml(Encoding.UTF8.GetString(l_aData));
                string l_strTo = l_oNtf.SelectSingleNode("//NTF/TO")?.InnerText;
                if (string.IsNullOrWhiteSpace(l_strTo)) throw new Exception("Notification " + p_iId + " has no recipient");
                string l_strSubject = Scalar(l_oConn, "SELECT OBJECT FROM HST_NTF WHERE IDHSTNTF=?", p_iId) as string ?? "";
                string l_strMail = Deliver(l_strTo, l_strSubject, l_oNtf.SelectSingleNode("//NTF/BODY")?.InnerText ?? "");
                int l_iNew = NextId(l_oConn, "HST_NTF", "IDHSTNTF");
                Exec(l_oConn, @"INSERT INTO HST_NTF (IDHSTNTF,DATENTF,ALIASNTF,VPNAME,OBJECT,NOMDOM,TYPE,TYPENTF,NUMREQINT,NUMREQEX,NOMFICTRACE,PTCEXTRAINFO)
SELECT ?,?,ALIASNTF,VPNAME,OBJECT,NOMDOM,TYPE,TYPENTF,NUMREQINT,NUMREQEX,?,? FROM HST_NTF WHERE IDHSTNTF=?",
                    l_iNew, DateTime.Now, l_strMail, Encoding.UTF8.GetBytes("delivered again to " + l_strTo), p_iId);
                Exec(l_oConn, "INSERT INTO DATANTF (IDHSTNTF,DATANTF) VALUES (?,?)", l_iNew, l_aData);
            }
            return true;
        }

        /// <summary>Writes the mail into the mail/ folder; returns its path.</summary>
        private string Deliver(string p_strTo, string p_strSubject, string p_strBody)
        {
            var l_sb = new StringBuilder();
            l_sb.Append("To: ").Append(p_strTo.Replace(';', ',')).Append("\r\n");
            l_sb.Append("Subject: =?utf-8?B?").Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strSubject ?? ""))).Append("?=\r\n");
            l_sb.Append("Date: ").Append(DateTime.UtcNow.ToString("r")).Append("\r\n");
            l_sb.Append("MIME-Version: 1.0\r\nContent-Type: text/html; charset=utf-8\r\nContent-Transfer-Encoding: base64\r\n\r\n");
            l_sb.Append(Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strBody ?? ""), Base64FormattingOptions.InsertLineBreaks)).Append("\r\n");
            string l_strPath = Path.Combine(Folder("mail"), $"{DateTime.Now:yyyyMMddHHmmssfff}_{Guid.NewGuid():N}.eml");
            File.WriteAllText(l_strPath, l_sb.ToString());
            return l_strPath;
        }
    }

    /// <summary>The class name the type library gives the notification server.</summary>
    public class ReportClass : Report { }
}
