using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Security.Cryptography;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CalneZo
{
    public partial class PdseaController : ApiController
    {
        #region IHM

        #region SETTING_MDP

        public class GetPolicyPasswordPdseaResponse
        {
            public int length { get; set; }
            public int capitals { get; set; }
            public int digits { get; set; }
        }

        public class CreatePasswordPdseaSet : PdsHolderQuery
        {
            /// <summary>
            /// New password pdsea
            /// </summary>
            [Required]
            [MaxLength(20)]
            [DataType(DataType.Password)]
            public string password { get; set; }
        }

        // --------------------------------

        public class CreatePasswordPdseaResponse
        {
        }

        // --------------------------------

        /// <summary>
        /// Password is reset on service level pdsea
        /// </summary>
        public class ResetPasswordPdseaSet : PdsHolderQuery
        {
            /// <summary>
            /// Email for reset password
            /// </summary>
            [Required]
            [DataType(DataType.EmailAddress)]
            public string email { get; set; }
        }

        // --------------------------------

        public class ResetPasswordPdseaResponse
        {
        }

        // --------------------------------

        public class ChangePasswordPdseaSet : PdsHolderQuery
        {
            /// <summary>
            /// Old password to change
            /// </summary>
            [Required]
            [MaxLength(20)]
            [DataType(DataType.Password)]
            public string oldpassword { get; set; }

            /// <summary>
            /// New password
            /// </summary>
            [Required]
            [MaxLength(20)]
            [DataType(DataType.Password)]
            public string newpassword { get; set; }
        }

        // --------------------------------

        public class ChangePasswordPdseaResponse
        {
        }

        public class MdpData
        {
            public string mdp { get; set; }
            public int recptrpwd { get; set; }
            public int facptrpwd { get; set; }
            public int reset { get; set; }
            public DateTime mdpdt { get; set; }
        }

        #endregion

        #region PDS

        /// <summary>
        /// Both guids and ids are required and must each hold at least one entry.
        /// </summary>
        public class PreparePdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// List of guid for selecting PDSEA orders to prepare
            /// </summary>
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }

            /// <summary>
            /// List of PDSEA order identifiers to prepare
            /// </summary>
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }
        }
        #endregion

        #region RECUP_FICHIERS
        public class GetFileListPdseaQuery
        {
            [Required]
            [MaxLength(128)]
            public string usercode { get; set; }
        }

        public class GetFileListPdseaResponse
        {
            public string entitycode { get; set; }

            public string entityname { get; set; }

            public string holdercode { get; set; }
        }
        #endregion

        #region EXPLORER

        public class CertificatesWarnSettings
        {
            /// <summary>
            /// Reads the certificate expiry alert value from an XML settings fragment; never
            /// throws.
            /// </summary>
            public CertificatesWarnSettings(string xml)
            {
                try
                {
                    // The fragment is wrapped in a synthetic root so that a settings string
                    // holding several top-level elements still parses as one document.
                    var doc = XDocument.Parse("<root>" + xml + "</root>");
                    var xroot = doc.Root;
                    var certElement = xroot.Element("CERT");
                    // Any failure here (bad XML, missing CERT or EXPALERT, non-numeric text) is
                    // swallowed, so expalert stays 0 rather than the request failing.
                    expalert = int.Parse(certElement.Element("EXPALERT").Value);
                }
                catch
                {
                }
            }

            public int expalert { get; set; }
        }

        public class CertificateInfo
        {
            public string cn { get; set; }
            public string serial { get; set; }
            public string cscprov { get; set; }
            public string cscpath { get; set; }
            public bool recalert { get; set; }
        }

        public class CertificatesSettings
        {
            /// <summary>
            /// A null settings array means no certificate information was loaded for the caller.
            /// </summary>
            public CertificatesSettings()
            {
                settings = null;
            }

            public CertificateInfo[] settings { get; set; }
        }

        /// <summary>
        /// Serialized by name, so JSON carries "Edition", "Ticket" or "SummaryTicket" rather than
        /// 0, 1 or 2.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum FileReport
        {
            Edition,
            Ticket,
            SummaryTicket
        };

        public class OrdersListPdseaQuery : PdsHolderPagingQuery
        {
            /// <summary>
            /// Each filter condition is checked by the S_TFI_FilterConditionList attribute before
            /// the listing query is built.
            /// </summary>
            [S_TFI_FilterConditionList]
            public List<FilterCondition> filter { get; set; }
        }

        public class FilePdseaResponse
        {
            public string id { get; set; }
            public string fullid { get; set; }
            public string appid { get; set; }
            public string entitycode { get; set; }
            public string protocolname { get; set; }
            public string servicecode { get; set; }
            public string clientcode { get; set; }
            public bool isinternalsignature { get; set; }
            public string bankcode { get; set; }
            public int signaturerank { get; set; }
            public int nbrsignatureneed { get; set; }
            public string externalreference { get; set; }
            public string previousreference { get; set; }
            public string filename { get; set; }
            public System.Int64 filelength { get; set; }
            public DateTime? previoussignaturedate { get; set; }
            public DateTime? vexecutiondate { get; set; }
            public string vurgent { get; set; }
            public string vtotamount { get; set; }
            public string dbvtotamount { get; set; }
            public string amountdev { get; set; }
            public int vnbrtrn { get; set; }
            public int vnbtotrn { get; set; }
            public bool isarchived { get; set; }
            public bool isbinary { get; set; }
            public bool isrefused { get; set; }
            public bool isrejected { get; set; }
            public bool issaved { get; set; }
            public bool isallowedparaph { get; set; }
            public bool isallowedunitaryoperation { get; set; }
            public bool isallowedwaiting { get; set; }
            public bool islocked { get; set; }
            public int locktype { get; set; }
            public SignatureSecurityProtocol secprottype { get; set; }
            public string fileamount { get; set; }
            public bool maxamountdisplay { get; set; }
            public bool isallowededit { get; set; }
            public bool isalloweddelete { get; set; }
            public bool isallowedextract { get; set; }
            public string guid { get; set; }
            public DateTime? credate { get; set; }
            public DateTime? prepadate { get; set; }
            public PkiType pkitype { get; set; }
            public SignatureSealAgo sealalgo { get; set; }
            public bool iscancelled { get; set; }
            public string cancelnote { get; set; }
            /// <summary>
            /// Zero means no edit request exists; a positive value means one does.
            /// </summary>
            public int editstatus { get; set; }       // 0 : No request, ( > 0 ) : Request exists, etc.
            public string editguid { get; set; }
            public int ticketstatus { get; set; }     // Status of the download request
            public string ticketguid { get; set; }    // GUID of the command if there is an exiting request
            public int ticketresumestatus { get; set; }     // Status of the sumamry ticket download request
            public string ticketresumeguid { get; set; }    // GUID of the command if there is an exiting request for summary ticket download
            public int paraphstatus { get; set; }     // Status of the paraph
            public string paraphguid { get; set; }    // GUID of the command if there is an exiting paraph operation
            public int paraphsealstatus { get; set; }     // Status of the paraph cachet
            public string paraphsealinfos { get; set; }    // Information string of the paraph cachet
            public string description { get; set; }
            public string holdername { get; set; }
            public string entityname { get; set; }
            public string clientname { get; set; }
            public string currency { get; set; }
            public string lockdescription { get; set; }
            public bool issupervisor { get; set; }

            //EXTFIELD Referecnes
            public string extreference0 { get; set; }
            public string extreference1 { get; set; }
            public string extreference2 { get; set; }
            public string extreference3 { get; set; }
            public string extreference4 { get; set; }
            public string extreference5 { get; set; }
            public string extreference6 { get; set; }
            public string extreference7 { get; set; }
            public string extreference8 { get; set; }
            public string extreference9 { get; set; }

            public string servicename { get; set; }

            public string holdercodelock { get; set; }

            public bool isantifraudrejected { get; set; }
        }

        public class OrdersListPdseaResponse
        {
            public string currency { get; set; }
            public int nbdeccurrency { get; set; }
            public string septhousand { get; set; }
            public string sepdecimal { get; set; }
            /// <summary>
            /// Plain fields rather than properties; Newtonsoft.Json serializes public fields as
            /// well, so expalert and files still appear in the response.
            /// </summary>
            public int expalert;
            public string passwordhash { get; set; }
            public bool isdoublefactors { get; set; }
            public CertificatesSettings certslistinfo { get; set; }
            public List<FilePdseaResponse> files;
        }
        #endregion

        #region SIGN

        /// <summary>
        /// Protocol-specific fields for HCA sealing; each is only checked when present, since none
        /// is marked Required.
        /// </summary>
        public class DataHCA
        {
            /// <summary>
            /// Hexadecimal digits only, at least one when a value is given.
            /// </summary>
            [RegularExpression(@"^[0-9A-Fa-f]+$")]
            public string signature;

            [MaxLength(255)]
            public string newautcert;

            [MaxLength(255)]
            public string newenccert;

            /// <summary>
            /// Base64 alphabet only; the empty string also matches.
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string certvalue;

            [MaxLength(255)]
            public string commonname;
        }

        public class SealListPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// List of guid for selecting PDSEA orders to seal
            /// </summary>
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }

            /// <summary>
            /// List of PDSEA order identifiers to prepare
            /// </summary>
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }

            /// <summary>
            /// Specific data for the HCA protocol
            /// </summary>
            public DataHCA hca { get; set; }
        }
        #endregion

        #region SEND

        public class SendPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// List of guid for selecting PDSEA orders to send
            /// </summary>
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }

            /// <summary>
            /// List of PDSEA order identifiers to send
            /// </summary>
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }
        }
        #endregion

        #region SIGNSTORE

        public class CertificateSelector
        {
            /// <summary>
            /// Certificate name
            /// </summary>
            [MaxLength(256)]
            public string name { get; set; }

            /// <summary>
            /// Certificate serial number
            /// </summary>
            [MaxLength(256)]
            public string serial { get; set; }

            /// <summary>
            /// Thumbprint of the cert (hex string without 0x)
            /// </summary>
            [MaxLength(40)]
            public string thumbprint { get; set; }
        }

        /// <summary>
        /// signatures and secprottypes are given per order, but nothing here enforces that their
        /// counts match ids or guids.
        /// </summary>
        public class StoreSignatureListPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// List of guid for selecting PDSEA orders to store the signature
            /// </summary>
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }

            /// <summary>
            /// List of PDSEA order identifiers to store the signature
            /// </summary>
            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }

            /// <summary>
            /// List of signatures on PDSEA orders
            /// </summary>
            [HexDigitsList]
            public List<string> signatures { get; set; }

            /// <summary>
            /// List of the security protocol use for signature of each PDSEA order
            /// </summary>
            public List<SignatureSecurityProtocol> secprottypes { get; set; }

            /// <summary>
            /// Specify the certificate to use for each order
            /// </summary>
            public CertificateSelector certificateselector { get; set; }

            /// <summary>
            /// Mirrors CertificateInfo.recalert.
            /// </summary>
            public bool recalert { get; set; }
        }
        #endregion

        #region UNLOCK

        /// <summary>
        /// Unlocking needs only ids; no guid list is required here.
        /// </summary>
        public class UnlockPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// List of PDSEA order to unlock
            /// </summary>
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<long> ids { get; set; }

            public bool issupea { get; set; }
        }
        #endregion

        #region DEVISE

        public class GetDecimalsResponse
        {
            /// <summary>
            /// Typed as object so the serializer writes whatever shape the caller assigns.
            /// </summary>
            public object decimals
            {
                get;
                set;
            }
        }
        #endregion

        #endregion

        #region PRIVATE API

        #region EXPLORER

        /// <summary>
        /// Event codes with fixed numeric values; the numbers themselves are significant, so they
        /// must not be renumbered.
        /// </summary>
        enum TEventTypeEnum
        {
            XSEVENT_EDIT_FILE = 106,   // hval parameter fileID        Consultation d'un fichier/ordre  
            XSEVENT_EDIT_TICKET = 107,   // hval parameter fileID        Consultation d'un ticket
            XSEVENT_EDIT_INIEBICS = 111,   // hval parameter others        Affichage EBICS ini de la boite aux lettres
        };
        #endregion

        #endregion
    }
}
