/*
 * Exposes POST administration endpoints under v1/admin. They provision holding banks, enterprises,
 * subsidiaries, agencies, accounts, contracts, signature rules, users and signers, send a user
 * e-mail, and list banks, contract banks and profiles. Each action first checks the model state
 * built from the data-annotation attributes on its query class. It then calls a private helper, or
 * an AddCertSigner instance, and maps exceptions to HTTP status codes. Every helper reads the
 * tenant name from the action arguments; those that reach the back end create a fresh
 * SERVERSOBLib.SOB object from that tenant's settings. Query fields are passed to it positionally,
 * so no state is kept between requests.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Net;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Description;
using System.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using CalneZo.Requests.Common;
using Swashbuckle.Swagger.Annotations;

namespace CalneZo
{
    /// <summary>
    /// Administration api controller
    /// </summary>
    [RoutePrefix("v1/admin")]
    [GroupName("Administration Api")]
    [UmapiRole(UmapiRoleLevel.AdminApi)]
    public class SAdminController : ApiController
    {

        /********************************************************/
        /*                                                      */
        /*                  CLASSES DE RETOUR                   */
        /*                                                      */
        /********************************************************/
        #region Classes de retour

        ///<summary>
        /// Provisionning request retrun
        ///</summary>
        public class ProvResponse
        {
            /// <summary>
            /// Entity code (institution, holding, subsidiary, enterprise)
            /// </summary>
            public string entitycode { get; set; }
        }

        ///<summary>
        /// Account creation yrequest retrun
        ///</summary>
        public class CreateAccountResponse
        {
        }

        ///<summary>
        /// Agency creation request retrun
        ///</summary>
        public class CreateAgencyResponse
        {
            /// <summary>
            /// Agency code
            /// </summary>
            public string agencycode { get; set; }
        }

        ///<summary>
        /// Ebics contract creation yrequest retrun
        ///</summary>
        public class CreatEbicsContractResponse
        {
        }

        ///<summary>
        /// Ftp contract creation yrequest retrun
        ///</summary>
        public class CreatFtpContractResponse
        {
        }

        ///<summary>
        /// SFtp contract creation yrequest retrun
        ///</summary>
        public class CreatSftpContractResponse
        {
        }

        ///<summary>
        /// Swift contract creation yrequest retrun
        ///</summary>
        public class CreatSwiftContractResponse
        {
        }

        ///<summary>
        /// Signature rules rquest return
        ///</summary>
        public class SignatureRulesResponse
        {
        }

        ///<summary>
        /// Bank list rquest return
        ///</summary>
        public class BankListResponse
        {
            /// <summary>
            /// Entity code for generating a bank contract (institution, holding, subsidiary, enterprise)
            /// </summary>
            public string entitycode { get; set; }

            /// <summary>
            /// Bank name
            /// </summary>
            public string name { get; set; }

            /// <summary>
            /// Bank Identifier code ISO 9362
            /// </summary>
            public string bic { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            public string isocountrycode { get; set; }
        }

        ///<summary>
        /// Contract bank list rquest return
        ///</summary>
        public class ContractBankListResponse
        {
            /// <summary>
            /// Entity code of the bank contract (institution, holding, subsidiary, enterprise)
            /// </summary>
            public string entitycode { get; set; }

            /// <summary>
            /// Service code of the bank contract
            /// </summary>
            public string servicecode { get; set; }

            /// <summary>
            /// Url for the browser
            /// </summary>
            public string url { get; set; }
        }
        ///<summary>
        /// User creation request return
        ///</summary>
        public class CreateUserResponse
        {
            /// <summary>
            /// User identifier
            /// </summary>
            public string usercode { get; set; }
        }
        ///<summary>
        /// Profil list request return
        ///</summary>
        public class ProfilListResponse
        {
            /// <summary>
            /// Profil identifier (can obtain by profile create request, cant be by profil list request)
            /// </summary>
            public string id { get; set; }

            /// <summary>
            /// Profil name
            /// </summary>
            public string name { get; set; }
        }

        ///<summary>
        /// Signer provisionning request return
        ///</summary>
        public class ProvSignerResponse
        {
            /// <summary>
            /// User identifier
            /// </summary>
            public string usercode { get; set; }
        }

        ///<summary>
        /// Send mail user request return
        ///</summary>
        public class SendMailUserResponse
        {
        }
        #endregion

        /********************************************************/
        /*                                                      */
        /*                  CLASSES DE REQUETES                 */
        /*                                                      */
        /********************************************************/
        #region Classes de requetes

        ///<summary>
        /// Provisionning request parameter
        ///</summary>
        public class ProvHoldingQuery
        {
            /// <summary>
            /// Holding bank name
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string holdingname { get; set; }

            /// <summary>
            /// Address 1
            /// </summary>
            [MaxLength(50)]
            public string address1 { get; set; }

            /// <summary>
            /// Address 2
            /// </summary>
            [MaxLength(50)]
            public string address2 { get; set; }

            /// <summary>
            /// Address 3
            /// </summary>
            [MaxLength(50)]
            public string address3 { get; set; }

            /// <summary>
            /// National id
            /// </summary>
            [MaxLength(50)]
            public string nationalid { get; set; }

            /// <summary>
            /// Post code
            /// </summary>
            [MaxLength(10)]
            public string postcode { get; set; }

            /// <summary>
            /// State
            /// </summary>
            [MaxLength(50)]
            public string state { get; set; }

            /// <summary>
            /// Town
            /// </summary>
            [MaxLength(50)]
            public string town { get; set; }

            /// <summary>
            /// Country
            /// </summary>
            [MaxLength(50)]
            public string country { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string isocountrycode { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Provisioning request parameter
        ///</summary>
        public class ProvEnterpriseQuery
        {
            /// <summary>
            /// Enterprise
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string enterprisename { get; set; }

            /// <summary>
            /// Address 1
            /// </summary>
            [MaxLength(50)]
            public string address1 { get; set; }

            /// <summary>
            /// Address 2
            /// </summary>
            [MaxLength(50)]
            public string address2 { get; set; }

            /// <summary>
            /// Address 3
            /// </summary>
            [MaxLength(50)]
            public string address3 { get; set; }

            /// <summary>
            /// National id
            /// </summary>
            [MaxLength(50)]
            public string nationalid { get; set; }

            /// <summary>
            /// Post code
            /// </summary>
            [MaxLength(10)]
            public string postcode { get; set; }

            /// <summary>
            /// State
            /// </summary>
            [MaxLength(50)]
            public string state { get; set; }

            /// <summary>
            /// Town
            /// </summary>
            [MaxLength(50)]
            public string town { get; set; }

            /// <summary>
            /// Country
            /// </summary>
            [MaxLength(50)]
            public string country { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string isocountrycode { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Provisionning request parameter
        ///</summary>
        public class ProvSubsidiaryQuery
        {

            /// <summary>
            /// Parent entity code (holding, subsidiary, enterprise or sass)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Subsidiary
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string subsidiaryname { get; set; }

            /// <summary>
            /// Address 1
            /// </summary>
            [MaxLength(50)]
            public string address1 { get; set; }

            /// <summary>
            /// Address 2
            /// </summary>
            [MaxLength(50)]
            public string address2 { get; set; }

            /// <summary>
            /// Address 3
            /// </summary>
            [MaxLength(50)]
            public string address3 { get; set; }

            /// <summary>
            /// National id
            /// </summary>
            [MaxLength(50)]
            public string nationalid { get; set; }

            /// <summary>
            /// Post code
            /// </summary>
            [MaxLength(10)]
            public string postcode { get; set; }

            /// <summary>
            /// State
            /// </summary>
            [MaxLength(50)]
            public string state { get; set; }

            /// <summary>
            /// Town
            /// </summary>
            [MaxLength(50)]
            public string town { get; set; }

            /// <summary>
            /// Country
            /// </summary>
            [MaxLength(50)]
            public string country { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string isocountrycode { get; set; }
            public void validate()
            {
            }
        }

        /// <summary>
        /// Url wkpage request type
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum wkpageadmfontype
        {
            /// <summary>
            /// Institution / Holding / Enterprise / Subsidiary
            /// </summary>
            [EnumMember(Value = "prov")]
            prov,
            /// <summary>
            /// User
            /// </summary>
            [EnumMember(Value = "user")]
            user,
            /// <summary>
            /// Agency
            /// </summary>
            [EnumMember(Value = "agency")]
            agency,
            /// <summary>
            /// Account
            /// </summary>
            [EnumMember(Value = "account")]
            account,
            /// <summary>
            /// Contract
            /// </summary>
            [EnumMember(Value = "contract")]
            contract
        }

        ///<summary>
        /// Url wkpage request parameter
        ///</summary>
        public class UrlWkPageAdmFonPdsaaQuery
        {
            /// <summary>
            /// Url wkpage type
            /// </summary>
            [Required]
            [EnumDataType(typeof(wkpageadmfontype))]
            public wkpageadmfontype type { get; set; }
            /// <summary>
            /// Url callback mode request
            /// </summary>
            [EnumDataType(typeof(urlcallbackmode))]
            public urlcallbackmode mode { get; set; }
            /// <summary>
            /// Url frame mode
            /// </summary>
            public bool frame { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Url wkpage request return
        ///</summary>
        public class UrlWkPageAdmfonaaResponse
        {
            /// <summary>
            /// Url
            /// </summary>
            public string url;
        }

        ///<summary>
        /// Agency creation request parameter
        ///</summary>
        public class CreateAgencyQuery
        {
            /// <summary>
            /// Account holding bank entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Agency name
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string agencyname { get; set; }

            /// <summary>
            /// Address 1
            /// </summary>
            [MaxLength(50)]
            public string address1 { get; set; }

            /// <summary>
            /// Address 2
            /// </summary>
            [MaxLength(50)]
            public string address2 { get; set; }

            /// <summary>
            /// Address 3
            /// </summary>
            [MaxLength(50)]
            public string address3 { get; set; }

            /// <summary>
            /// Post code
            /// </summary>
            [MaxLength(10)]
            public string postcode { get; set; }

            /// <summary>
            /// State
            /// </summary>
            [MaxLength(50)]
            public string state { get; set; }

            /// <summary>
            /// Country
            /// </summary>
            [MaxLength(50)]
            public string country { get; set; }

            /// <summary>
            /// Domiciliation
            /// </summary>
            [MaxLength(50)]
            public string domiciliation { get; set; }

            /// <summary>
            /// Bic code
            /// </summary>
            [Required]
            [RegularExpression(@"[a-zA-Z0-9]{8}([a-zA-Z0-9]{3})?")]
            public string biccode { get; set; }

            /// <summary>
            /// Other identifier type
            /// </summary>
            [Required]
            public OtherID otheridtype { get; set; }

            /// <summary>
            /// Other identifier
            /// </summary>
            [Required]
            [MaxLength(50)]
            public string otherid { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string isocountrycode { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Account creation request parameter
        ///</summary>
        public class CreateAccountQuery
        {
            /// <summary>
            /// Account holding entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Account holding bank agency code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string agencycode { get; set; }

            /// <summary>
            /// Account name
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string accountname { get; set; }

            /// <summary>
            /// Account number
            /// </summary>
            [Required]
            [MaxLength(50)]
            public string accountnumber { get; set; }

            /// <summary>
            /// Account currency code ISO 4217
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string currencycode { get; set; }

            /// <summary>
            /// Account Iban key
            /// </summary>
            [MaxLength(2)]
            public string ibankey { get; set; }

            /// <summary>
            /// Account transmitter
            /// </summary>
            [MaxLength(35)]
            public string transmitter { get; set; }

            /// <summary>
            /// Client identifier
            /// </summary>
            [MaxLength(16)]
            public string clientid { get; set; }

            /// <summary>
            /// Country code ISO 3311
            /// </summary>
            [Required]
            [MaxLength(3)]
            public string isocountrycode { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Ebics Contract creation request parameter
        ///</summary>
        public class CreatEbicsContractQuery
        {
            /// <summary>
            /// Contract holding entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Contract holding bank bank code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Service code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// Service code recon
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecoderecon { get; set; }

            /// <summary>
            /// Label
            /// </summary>
            [MaxLength(128)]
            public string label { get; set; }

            /// <summary>
            /// Ebics format
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string ebicsformat { get; set; }

            /// <summary>
            /// Ebics Partner identifier
            /// </summary>
            [Required]
            [MaxLength(35)]
            public string ebicspartnerid { get; set; }

            /// <summary>
            /// Ebics user identifier
            /// </summary>
            [Required]
            [MaxLength(35)]
            public string ebicsuserid { get; set; }

            /// <summary>
            /// Ebics test mode
            /// </summary>
            [Required]
            public bool ebicstestmode { get; set; }

            /// <summary>
            /// Internal signature
            /// </summary>
            [Required]
            public bool internalsignature { get; set; }

            /// <summary>
            /// Real signature
            /// </summary>
            [Required]
            public bool realsignature { get; set; }

            /// <summary>
            /// Automatic transmission
            /// </summary>
            [Required]
            public bool autotransmission { get; set; }

            /// <summary>
            /// Max amount mode
            /// 0 : unlimited, 1 : limited
            /// </summary>
            [Required]
            public int maxamountmode { get; set; }

            /// <summary>
            /// Max amount
            /// </summary>
            [Required]
            public double maxamount { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Ftp Contract creation request parameter
        ///</summary>
        public class CreatFtpContractQuery
        {
            /// <summary>
            /// Contract holding entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Contract holding bank bank code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Service code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// Service code recon
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecoderecon { get; set; }

            /// <summary>
            /// Label
            /// </summary>
            [MaxLength(128)]
            public string label { get; set; }

            /// <summary>
            /// FTP user identifier
            /// </summary>
            [Required]
            [MaxLength(80)]
            public string userid { get; set; }

            /// <summary>
            /// Ftp password
            /// </summary>
            [Required]
            [MaxLength(80)]
            public string password { get; set; }

            /// <summary>
            /// FTP account
            /// </summary>
            [Required]
            [MaxLength(80)]
            public string account { get; set; }

            /// <summary>
            /// Internal signature
            /// </summary>
            [Required]
            public bool internalsignature { get; set; }

            /// <summary>
            /// Real signature
            /// </summary>
            [Required]
            public bool realsignature { get; set; }

            /// <summary>
            /// Automatic transmission
            /// </summary>
            [Required]
            public bool autotransmission { get; set; }

            /// <summary>
            /// Max amount mode
            /// 0 : unlimited, 1 : limited
            /// </summary>
            [Required]
            public int maxamountmode { get; set; }

            /// <summary>
            /// Max amount
            /// </summary>
            [Required]
            public double maxamount { get; set; }

            public void validate()
            {
            }
        }

        ///<summary>
        /// Sftp Contract creation request parameter
        ///</summary>
        public class CreatSftpContractQuery
        {
            /// <summary>
            /// Contract holding entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Contract holding bank bank code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Service code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// Service code recon
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecoderecon { get; set; }

            /// <summary>
            /// Label
            /// </summary>
            [MaxLength(128)]
            public string label { get; set; }

            /// <summary>
            /// FTP user identifier
            /// </summary>
            [Required]
            [MaxLength(80)]
            public string userid { get; set; }

            /// <summary>
            /// Ftp password
            /// </summary>
            [Required]
            [MaxLength(80)]
            public string password { get; set; }

            /// <summary>
            /// Internal signature
            /// </summary>
            [Required]
            public bool internalsignature { get; set; }

            /// <summary>
            /// Real signature
            /// </summary>
            [Required]
            public bool realsignature { get; set; }

            /// <summary>
            /// Automatic transmission
            /// </summary>
            [Required]
            public bool autotransmission { get; set; }

            /// <summary>
            /// Max amount mode
            /// 0 : unlimited, 1 : limited
            /// </summary>
            [Required]
            public int maxamountmode { get; set; }

            /// <summary>
            /// Max amount
            /// </summary>
            [Required]
            public double maxamount { get; set; }
            public void validate()
            {
            }
        }

        ///<summary>
        /// Sftp Contract creation request parameter
        ///</summary>
        public class CreatSwiftContractQuery
        {
            /// <summary>
            /// Contract holding entity code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Contract holding bank bank code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Service code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// Service code recon
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecoderecon { get; set; }

            /// <summary>
            /// Label
            /// </summary>
            [MaxLength(128)]
            public string label { get; set; }

            /// <summary>
            /// Requestor DN
            /// </summary>
            [Required]
            [MaxLength(255)]
            public string requestordn { get; set; }

            /// <summary>
            /// Request type
            /// </summary>
            [Required]
            [MaxLength(255)]
            public string requesttype { get; set; }

            /// <summary>
            /// File info
            /// </summary>
            [Required]
            [MaxLength(255)]
            public string fileinfo { get; set; }
            /// <summary>
            /// Internal signature
            /// </summary>
            [Required]
            public bool internalsignature { get; set; }

            /// <summary>
            /// Real signature
            /// </summary>
            [Required]
            public bool realsignature { get; set; }

            /// <summary>
            /// Automatic transmission
            /// </summary>
            [Required]
            public bool autotransmission { get; set; }

            /// <summary>
            /// Max amount mode
            /// 0 : unlimited, 1 : limited
            /// </summary>
            [Required]
            public int maxamountmode { get; set; }

            /// <summary>
            /// Max amount
            /// </summary>
            [Required]
            public double maxamount { get; set; }
            public void validate()
            {
            }
        }
        /// <summary>
        /// Ranking setting
        /// </summary>
        public class rankright
        {
            /// <summary>
            /// User code banker
            /// </summary>
            public string usercode;

            /// <summary>
            /// Max amount
            /// </summary>
            public double amount;

            /// <summary>
            /// Detail right (ONLY SWIFT)
            /// </summary>
            public bool detail;
        }

        ///<summary>
        /// Contract's rules
        ///</summary>
        public class SignatureRulesQuery
        {
            /// <summary>
            /// Entity code contract (institution, holding, subsidiary, enterprise)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Bank code
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// Service code rules
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// Protocol type
            /// </summary>
            [Required]
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }

            /// <summary>
            /// Internal signature rank
            /// </summary>
            [Required]
            public int rankinternalsig { get; set; }

            /// <summary>
            /// Internal visualisation right
            /// </summary>
            public System.Collections.Generic.List<string> internalvisurights { get; set; }

            /// <summary>
            /// Internal rank right 1
            /// </summary>
            public System.Collections.Generic.List<rankright> internalrank1rights { get; set; }

            /// <summary>
            /// Internal rank right 2
            /// </summary>
            public System.Collections.Generic.List<rankright> internalrank2rights { get; set; }

            /// <summary>
            /// Real signature rank
            /// </summary>
            [Required]
            public int rankrealsig { get; set; }

            /// <summary>
            /// Real visualisation right
            /// </summary>
            public System.Collections.Generic.List<string> realvisurights { get; set; }

            /// <summary>
            /// Real archive right (ONLY FTP)
            /// </summary>
            public System.Collections.Generic.List<string> realarchiverights { get; set; }

            /// <summary>
            /// Real rank right 1          
            /// </summary>
            public System.Collections.Generic.List<rankright> realrank1rights { get; set; }

            /// <summary>
            /// Real rank right 2
            /// </summary>
            public System.Collections.Generic.List<rankright> realrank2rights { get; set; }

            /// <summary>
            /// Notify other internal signers
            /// </summary>
            [Required]
            public bool notifyinternalsig { get; set; }

            /// <summary>
            /// Joinfile to other internal signers
            /// </summary>
            [Required]
            public bool joinfileinternalsig { get; set; }

            /// <summary>
            /// Notify other real signers
            /// </summary>
            [Required]
            public bool notifyrealsig { get; set; }

            /// <summary>
            /// Joinfile to other real signers
            /// </summary>
            [Required]
            public bool joinfilerealsig { get; set; }

            /// <summary>
            /// Activate internal paraph
            /// </summary>
            [Required]
            public bool internalparaph { get; set; }

            /// <summary>
            /// Activate real paraph
            /// </summary>
            [Required]
            public bool realparaph { get; set; }

            /// <summary>
            /// Automatic transmission after last full signature
            /// </summary>
            [Required]
            public bool autotranmission { get; set; }

            /// <summary>
            /// Session detail (ONLY EBICS)
            /// </summary>
            [Required]
            public bool detailsession { get; set; }

            public void validate()
            {
            }

        }


        ///<summary>
        /// Bank list request parameter
        ///</summary>
        public class BankListQuery
        {
            /// <summary>
            /// Protocol
            /// </summary>
            [Required]
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }

            public void validate()
            {
            }
        }

        ///<summary>
        /// Contract bank list request parameter
        ///</summary>
        public class ContractBankListQuery
        {
            /// <summary>
            /// Protocol
            /// </summary>
            [Required]
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }

            public void validate()
            {
            }
        }

        ///<summary>
        /// User creation request's parameter
        ///</summary>
        public class CreateUserQuery
        {

            /// <summary>
            /// Parent entity code (institution, holding, subsidiary, enterprise or sass)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Lastname
            /// </summary>
            [Required]
            [MaxLength(128)]
            public string lastname { get; set; }

            /// <summary>
            /// Firstname
            /// </summary>
            [MaxLength(50)]
            public string firstname { get; set; }

            /// <summary>
            /// Email
            /// </summary>
            [MaxLength(128)]
            [DataType(DataType.EmailAddress)]
            public string email { get; set; }

            /// <summary>
            /// Profil
            /// </summary>
            [Required]
            [MaxLength(50)]
            public string idprf { get; set; }

            /// <summary>
            /// langue code company (P5/language.xml)
            /// </summary>
            public int lcid { get; set; }

            public void validate()
            {
            }
        }

        ///<summary>
        /// Profil list request's parameter
        ///</summary>
        public class ProfilListQuery
        {
            /// <summary>
            /// Entity code (institution, holding, subsidiary, enterprise)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            public void validate()
            {
            }

        }

        ///<summary>
        /// Signer provisioning request's parameter
        ///</summary>
        public class ProvSignerQuery
        {
            /// <summary>
            /// Entity code (institution, holding, subsidiary, enterprise)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }

            /// <summary>
            /// Email
            /// </summary>
            [MaxLength(128)]
            [DataType(DataType.EmailAddress)]
            public string email { get; set; }
            public void validate()
            {
            }
        }
        ///<summary>
        /// Send mail user request's parameter
        ///</summary>
        public class SendMailUserQuery
        {
            /// <summary>
            /// User code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9$]{1,8}$")]
            public string usercode { get; set; }
            public void validate()
            {
            }
        }
        #endregion

        #region Controller

        /// <summary>
        /// Create an account with or without its bank agency. 
        /// 
        /// To create a non existing account with a new agency, fill in the agency code and necessary fields.
        /// 
        /// The agency parameter is ignored if the agency already exists.
        /// </summary>
        /// <returns></returns>
        [Route("createaccount")]
        [HttpPost]
        [ResponseType(typeof(CreateAccountResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreateAccountResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateAccount(CreateAccountQuery oQuery)
        {

            // The model-state check, the helper call and the result all sit inside this try. Any
            // exception from the tenant lookup, the configuration reads or the back end is
            // therefore turned into an HTTP result by the catches below, instead of escaping to
            // the framework.
            try
            {
                // CreateAccountQuery rules: entitycode and agencycode must be the literal "$AA$"
                // or 1 to 8 letters, digits or underscores. RegularExpressionAttribute requires
                // the whole value to match, so "AG_01" passes and "AGENCY_001" (10 characters)
                // fails. accountname allows up to 128 characters, accountnumber 50, and
                // currencycode and isocountrycode 3; all of these are required, and Required also
                // rejects empty strings. ibankey (at most 2), transmitter (35) and clientid (16)
                // may be omitted.
                if (!ModelState.IsValid)
                {
                    // Returns 400 with the per-field errors collected during binding, so the back
                    // end is never called with a value that broke one of the attributes.
                    return BadRequest(ModelState);
                }

                // If the request has no body, Web API binds oQuery as null and the model state
                // still counts as valid. The helper's first access to a query field then throws
                // NullReferenceException, which the general catch below reports as 400.
                var res = createaccount(oQuery);

                // CreateAccountResponse has no members, so a successful call answers 200 with the
                // JSON body {}.
                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                // The exception message is sent as the HTTP reason phrase of the 403 response; no
                // body is written.
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                // UnauthorizedAccessException maps to 401 in the same way, with its message
                // carried only in the reason phrase.
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                // DuplicateException gives a bare 409 with no message. This catch must stay above
                // the general Exception catch, because C# rejects a catch for a derived type
                // placed after a catch for its base.
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                // Every other failure becomes 400 with the exception message as the body. That
                // includes the plain Exception thrown by the helper when CreateCompte returns 0,
                // and configuration or conversion errors, so back-end failures are reported as bad
                // requests rather than 500.
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates the account through SOB.CreateCompte and returns an empty response. Arguments
        /// are positional: an empty string fills the second slot, and two more empty strings follow
        /// the creation timestamp before isocountrycode. A return value of 0 is treated as failure
        /// and any other value as success. The optional ibankey, transmitter and clientid may reach
        /// the call as null.
        /// </summary>
        private CreateAccountResponse createaccount(CreateAccountQuery oQuery)
        {
            CreateAccountResponse response = new CreateAccountResponse();
            // The tenant name comes from the action arguments under the key "Tenant". The
            // dictionary indexer throws KeyNotFoundException when the key is absent, and a value
            // that is not a string becomes null through the as cast. The same name selects the
            // configuration below and becomes the SOB ServerName.
            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            // DateTime.Now is the server's local time, and HH is the 24-hour clock, so two in the
            // afternoon prints as 14. In a custom format string the ':' is the current culture's
            // time separator.
            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            // In AppendFormat, doubled braces are literal braces, so the text reads {ts '...'}
            // with the formatted time between the quotes. This is the ODBC timestamp escape form,
            // and it is passed to the back end as the creation time.
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            // A new SOB is built for each call. ServerName is the tenant, DsnFiType is the
            // tenant's DsnType setting converted to a 16-bit integer, and DsnFi is the tenant's
            // Dsn setting. A DsnType value that Convert.ToInt16 cannot convert throws before any
            // back-end call, and the action reports it as 400.
            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            if (sob.CreateCompte(oQuery.entitycode, "", oQuery.agencycode, oQuery.accountname, oQuery.accountnumber, oQuery.ibankey, oQuery.currencycode, oQuery.transmitter, oQuery.clientid, tscrea.ToString(), "", "", oQuery.isocountrycode) == 0)
            {
                // This is a plain Exception, not a DuplicateException, so the caller sees 400 with
                // the text "account number not created" rather than 409.
                throw new Exception("account number not created");
            }

            return response;
        }

        /// <summary>
        /// Create a holding bank, ready to be configured via the /createagency and /createaccount requests
        /// </summary>
        /// <returns></returns>
        [Route("provholding")]
        [HttpPost]
        [ResponseType(typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ProvHolding(ProvHoldingQuery oQuery)
        {

            try
            {

                // ProvHoldingQuery rules: holdingname is required with at most 128 characters, and
                // isocountrycode is required with at most 3, so "FRA" passes and "FRAN" fails. The
                // three address lines, nationalid, state, town and country are optional with at
                // most 50 characters each; postcode is optional with at most 10. MaxLength lets
                // null through, so omitted optional fields arrive as null.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = ProvHolding2(oQuery);

                // The 200 body is a ProvResponse whose entitycode is whatever code CreateEntite
                // returned for the new holding.
                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates a holding-bank entity through SOB.CreateEntite with entity type BANQUE_HOLDING
        /// and an empty parent code, and returns the code the call produces. The name comes first,
        /// followed by the type, the parent code, nationalid, a 0 and an empty string, then the
        /// address fields, with town filling two consecutive positions. The literal "1" and the
        /// timestamp come last.
        /// </summary>
        private ProvResponse ProvHolding2(ProvHoldingQuery oQuery)
        {
            ProvResponse response = new ProvResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };

            // Casting BANQUE_HOLDING to int and then converting to UInt32 sends the value 2. The 0
            // and the empty strings fill positions that this endpoint does not expose to callers.
            response.entitycode = sob.CreateEntite(oQuery.holdingname, Convert.ToUInt32((int)EntityType.BANQUE_HOLDING), "", oQuery.nationalid, 0, "", oQuery.address1, oQuery.address2, oQuery.address3, oQuery.postcode, oQuery.state, oQuery.town, oQuery.town, oQuery.isocountrycode, "1", tscrea.ToString());

            return response;
        }

        /// <summary>
        /// Create an enterprise ready to be configured via the /createaccount request
        /// </summary>
        /// <returns></returns>
        [Route("proventerprise")]
        [HttpPost]
        [ResponseType(typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ProvEnterprise(ProvEnterpriseQuery oQuery)
        {
            try
            {

                // ProvEnterpriseQuery applies the same limits as the holding query, with
                // enterprisename in place of holdingname. A 129-character name fails
                // MaxLength(128), and a missing or empty isocountrycode fails Required, so the
                // request stops here with 400 before any back-end call.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // The helper returns the generated entity code, which the caller needs when it
                // later creates accounts under this enterprise.
                var res = ProvEnterprise2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Follows the same sequence as ProvHolding2, using entity type ENTREPRISE (sent as 4) and
        /// enterprisename. The parent-code slot again receives an empty string, and town again
        /// fills two consecutive positions after state.
        /// </summary>
        private ProvResponse ProvEnterprise2(ProvEnterpriseQuery oQuery)
        {
            ProvResponse response = new ProvResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };

            response.entitycode = sob.CreateEntite(oQuery.enterprisename, Convert.ToUInt32((int)EntityType.ENTREPRISE), "", oQuery.nationalid, 0, "", oQuery.address1, oQuery.address2, oQuery.address3, oQuery.postcode, oQuery.state, oQuery.town, oQuery.town, oQuery.isocountrycode, "1", tscrea.ToString());

            return response;

        }

        /// <summary>
        /// Create a subsidiary ready to be configured via the /createagency and /createaccount requests
        /// </summary>
        /// <returns></returns>
        [Route("provsubsidiary")]
        [HttpPost]
        [ResponseType(typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ProvResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ProvSubsidiary(ProvSubsidiaryQuery oQuery)
        {
            try
            {
                // ProvSubsidiaryQuery adds a required entitycode for the parent, matched like the
                // other codes: "$AA$" or 1 to 8 letters, digits or underscores, so "HOLD_1" passes
                // and "HOLD-1" fails on the hyphen. subsidiaryname is required with at most 128
                // characters. The address fields have the same limits as in the holding query.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = ProvSubsidiary2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Differs from the holding and enterprise helpers in two ways. It uses entity type
        /// FILIALE, sent as 3. It also passes the validated parent entitycode in the third
        /// argument, where those helpers pass an empty string, which ties the subsidiary to that
        /// parent code.
        /// </summary>
        private ProvResponse ProvSubsidiary2(ProvSubsidiaryQuery oQuery)
        {
            ProvResponse response = new ProvResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };

            response.entitycode = sob.CreateEntite(oQuery.subsidiaryname, Convert.ToUInt32((int)EntityType.FILIALE), oQuery.entitycode, oQuery.nationalid, 0, "", oQuery.address1, oQuery.address2, oQuery.address3, oQuery.postcode, oQuery.state, oQuery.town, oQuery.town, oQuery.isocountrycode, "1", tscrea.ToString());

            return response;

        }

        /// <summary>
        /// Redirects to the web page
        /// </summary>
        /// <returns></returns>
        [Route("geturlwkpage")]
        [HttpPost]
        [ResponseType(typeof(UrlWkPageAdmfonaaResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(UrlWkPageAdmfonaaResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult geturlwkpage(UrlWkPageAdmFonPdsaaQuery oQuery)
        {
            try
            {

                // In the query, type is required and bound through StringEnumConverter using the
                // EnumMember names "prov", "user", "agency", "account" and "contract".
                // EnumDataType rejects a number outside the defined members, such as 7. mode and
                // frame are not required: an omitted frame is false, and an omitted mode takes the
                // enum's default value.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // No back-end call is made on this path; the URL is built only from the tenant's
                // configuration and the query.
                var res = geturlwkpage2(oQuery);

                // Only the redirectresult mode answers with a redirect to the built URL. Any other
                // mode, including the default from an omitted mode, returns the URL inside a 200
                // body.
                if (oQuery.mode == urlcallbackmode.redirectresult)
                {
                    // Redirect(string) builds a Uri from the text. An OlbUrl setting that does not
                    // yield an absolute URL therefore throws UriFormatException here, and the
                    // general catch reports it as 400.
                    return Redirect(res.url);
                }
                else
                {
                    return Ok(res);
                }
            }
            catch (ForbiddenException)
            {
                // Unlike the other actions, 403 and 401 here carry no reason phrase. There is also
                // no DuplicateException catch, so this endpoint never answers 409.
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Builds the page URL from four parts: the tenant's OlbUrl setting, a fixed FrameMain
        /// path, a service code chosen by type, and an optional frame switch. For example, with
        /// base B, type agency and frame false, the result is B +
        /// "/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=AFAGENCE&amp;FRAMEMODE=NONE".
        /// </summary>
        private UrlWkPageAdmfonaaResponse geturlwkpage2(UrlWkPageAdmFonPdsaaQuery oQuery)
        {

            UrlWkPageAdmfonaaResponse response = new UrlWkPageAdmfonaaResponse();
            try
            {
                // The base setting is joined as it is, with no slash trimming, so a base ending in
                // '/' produces "//cgi" in the result.
                response.url = MyConfig.AppSettings(ActionContext.ActionArguments["Tenant"] as string, "OlbUrl") + "/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=";

                // Each of the five enum members appends its own fixed code. A value outside them
                // would append nothing and leave REDIRECT_SERVICE empty, but EnumDataType
                // validation keeps such values from reaching this method.
                switch (oQuery.type)
                {
                    case wkpageadmfontype.prov:
                        response.url += "AFENTITE";
                        break;
                    case wkpageadmfontype.user:
                        response.url += "AFUSERS";
                        break;
                    case wkpageadmfontype.agency:
                        response.url += "AFAGENCE";
                        break;
                    case wkpageadmfontype.account:
                        response.url += "AFCOMPTE";
                        break;
                    case wkpageadmfontype.contract:
                        response.url += "AFCONTRA";
                        break;
                }


                // frame true leaves the URL as built; false, which is also the value when the
                // field is omitted, appends FRAMEMODE=NONE.
                if (!oQuery.frame)
                {
                    response.url += "&FRAMEMODE=NONE";
                }
            }
            catch (Exception)
            {
                // throw; rethrows the same exception with its original stack trace, so the status
                // code is still decided by the catches in geturlwkpage.
                throw;
            }
            return response;

        }

        /// <summary>
        /// Create a bank's agency
        /// </summary>
        /// <returns></returns>
        [Route("creatagency")]
        [HttpPost]
        [ResponseType(typeof(CreateAgencyResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreateAgencyResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreatAgency(CreateAgencyQuery oQuery)
        {
            try
            {
                // CreateAgencyQuery rules: biccode must be exactly 8 or 11 letters or digits,
                // because the attribute requires the whole value to match. "ABCDEF12" and
                // "ABCDEF12XYZ" pass, while 9 or 10 characters fail. bankcode follows the "$AA$"
                // or 1 to 8 word-character rule. agencyname allows at most 128 characters, otherid
                // at most 50, and otheridtype must bind to an OtherID value.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // The helper returns the agency code that a later createaccount request passes as
                // its agencycode.
                var res = CreatAgency2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates the agency under the bank given by bankcode through SOB.CreateAgence and returns
        /// the generated agency code. otheridtype is sent as its enum member name through
        /// ToString(), not as a number. The address fields, isocountrycode, domiciliation and
        /// biccode follow in that order, then the timestamp, an empty string and the literal "1".
        /// </summary>
        private CreateAgencyResponse CreatAgency2(CreateAgencyQuery oQuery)
        {

            CreateAgencyResponse response = new CreateAgencyResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            response.agencycode = sob.CreateAgence(oQuery.bankcode, oQuery.agencyname, oQuery.otheridtype.ToString(), oQuery.otherid, oQuery.address1, oQuery.address2, oQuery.address3, oQuery.postcode, oQuery.state, oQuery.isocountrycode, oQuery.domiciliation, oQuery.biccode, tscrea.ToString(), "", "1");

            return response;

        }


        /// <summary>
        /// Create a ebics contract
        /// </summary>
        /// <returns></returns>
        [Route("createebicscontract")]
        [HttpPost]
        [ResponseType(typeof(CreatEbicsContractResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreatEbicsContractResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateEbicsContract(CreatEbicsContractQuery oQuery)
        {
            try
            {
                // CreatEbicsContractQuery rules: bankcode allows only 1 to 8 letters or digits,
                // with no underscore and no "$AA$", so "BANK_1" fails here while entitycode
                // "ENT_1" passes. servicecode and the optional servicecoderecon allow 1 to 8 word
                // characters. ebicsformat is required with at most 128 characters, and
                // ebicspartnerid and ebicsuserid with at most 35 each.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = CreateEbicsContract2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates an EBICS contract through SOB.CreateEbicsContrat. The order is: entity, bank and
        /// service codes, label, format, and the internal and real signature flags. Then come
        /// partner id, user id, the test-mode flag, the recon service code, the auto-transmission
        /// flag, the amount, the amount mode and the timestamp. The integer result decides between
        /// success and the two error messages below.
        /// </summary>
        private CreatEbicsContractResponse CreateEbicsContract2(CreatEbicsContractQuery oQuery)
        {
            CreatEbicsContractResponse response = new CreatEbicsContractResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            // Booleans are sent as "1" or "0". maxamount is converted to text with the current
            // culture, so 1500.5 can become "1500,5" under a culture with a decimal comma.
            // maxamountmode sends "1" only for exactly 1, so 2 or -1 both send "0".
            int result = sob.CreateEbicsContrat(oQuery.entitycode, oQuery.bankcode, oQuery.servicecode, oQuery.label, oQuery.ebicsformat, oQuery.internalsignature ? "1" : "0", oQuery.realsignature ? "1" : "0", oQuery.ebicspartnerid, oQuery.ebicsuserid, oQuery.ebicstestmode ? "1" : "0", oQuery.servicecoderecon, oQuery.autotransmission ? "1" : "0", oQuery.maxamount.ToString(), oQuery.maxamountmode == 1 ? "1" : "0", tscrea.ToString());

            // Results 1 and 2 throw plain exceptions, which the action reports as 400 with these
            // messages, not as 409. 0 and every other code count as success and return the empty
            // response.
            switch (result)
            {
                case 1:
                    throw new Exception("already exist");
                case 2:
                    throw new Exception("hostid not exist");
            }

            return response;
        }


        /// <summary>
        /// Create an ftp contract
        /// </summary>
        /// <returns></returns>
        [Route("createftpcontract")]
        [HttpPost]
        [ResponseType(typeof(CreatFtpContractResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreatFtpContractResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateFtpContract(CreatFtpContractQuery oQuery)
        {
            try
            {
                // CreatFtpContractQuery shares the entity, bank and service code rules with the
                // EBICS query. Its protocol fields userid, password and account are each required
                // with at most 80 characters. The boolean flags, maxamountmode and maxamount keep
                // their default values when they are left out of the JSON.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = CreateFtpContract2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates an FTP contract through SOB.CreateFtpContrat. Compared with the EBICS call, the
        /// protocol slots carry userid, password and account, placed after the two signature flags
        /// and before the recon service code. Only result 1 is treated as a failure.
        /// </summary>
        private CreatFtpContractResponse CreateFtpContract2(CreatFtpContractQuery oQuery)
        {
            CreatFtpContractResponse response = new CreatFtpContractResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            // The amount and amount-mode conversions are the same as in the EBICS call. Because
            // all arguments are strings or flags encoded as strings, swapping two positions would
            // not cause a compile error.
            int result = sob.CreateFtpContrat(oQuery.entitycode, oQuery.bankcode, oQuery.servicecode, oQuery.label, oQuery.internalsignature ? "1" : "0", oQuery.realsignature ? "1" : "0", oQuery.userid, oQuery.password, oQuery.account, oQuery.servicecoderecon, oQuery.autotransmission ? "1" : "0", oQuery.maxamount.ToString(), (oQuery.maxamountmode == 1 ? "1" : "0"), tscrea.ToString());

            // Only 1 is checked and reported as 400 "already exist". Every other return value, 2
            // included, counts as success.
            if (result == 1)
            {
                throw new Exception("already exist");
            }
            return response;
        }

        /// <summary>
        /// Create a sftp contract
        /// </summary>
        /// <returns></returns>
        [Route("createsftpcontract")]
        [HttpPost]
        [ResponseType(typeof(CreatSftpContractResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreatSftpContractResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateSftpContract(CreatSftpContractQuery oQuery)
        {
            try
            {
                // CreatSftpContractQuery matches the FTP query without the account field. userid
                // and password are required with at most 80 characters each, and the code fields
                // follow the same patterns as in the other contract queries.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = CreateSftpContract2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates an SFTP contract through SOB.CreateSFtpContrat. The call has one slot fewer than
        /// the FTP call because there is no account, so the recon service code comes directly after
        /// the password. A result of 1 is reported as "already exist"; any other value means
        /// success.
        /// </summary>
        private CreatSftpContractResponse CreateSftpContract2(CreatSftpContractQuery oQuery)
        {
            CreatSftpContractResponse response = new CreatSftpContractResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            int result = sob.CreateSFtpContrat(oQuery.entitycode, oQuery.bankcode, oQuery.servicecode, oQuery.label, oQuery.internalsignature ? "1" : "0", oQuery.realsignature ? "1" : "0", oQuery.userid, oQuery.password, oQuery.servicecoderecon, oQuery.autotransmission ? "1" : "0", oQuery.maxamount.ToString(), (oQuery.maxamountmode == 1 ? "1" : "0"), tscrea.ToString());

            if (result == 1)
            {
                throw new Exception("already exist");
            }
            return response;
        }

        /// <summary>
        /// Create a swift contract
        /// </summary>
        /// <returns></returns>
        [Route("createswiftcontract")]
        [HttpPost]
        [ResponseType(typeof(CreatSwiftContractResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreatSwiftContractResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateSwiftContract(CreatSwiftContractQuery oQuery)
        {
            try
            {
                // CreatSwiftContractQuery replaces the transfer credentials with requestordn,
                // requesttype and fileinfo. Each is required with at most 255 characters, and the
                // shared code fields keep the patterns used by the other contract queries.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                CreatSwiftContractResponse res = CreateSwiftContract2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates a SWIFT contract through SOB.CreateSwiftContrat. requestordn, requesttype and
        /// fileinfo fill the protocol slots between the signature flags and the recon service code.
        /// The flags, amount and amount mode are encoded as in the other contract helpers.
        /// </summary>
        private CreatSwiftContractResponse CreateSwiftContract2(CreatSwiftContractQuery oQuery)
        {
            CreatSwiftContractResponse response = new CreatSwiftContractResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            int result = sob.CreateSwiftContrat(oQuery.entitycode, oQuery.bankcode, oQuery.servicecode, oQuery.label, oQuery.internalsignature ? "1" : "0", oQuery.realsignature ? "1" : "0", oQuery.requestordn, oQuery.requesttype, oQuery.fileinfo, oQuery.servicecoderecon, oQuery.autotransmission ? "1" : "0", oQuery.maxamount.ToString(), (oQuery.maxamountmode == 1 ? "1" : "0"), tscrea.ToString());
            // As with FTP and SFTP, only a result of 1 is an error, reported as 400; other values
            // return the empty response.
            if (result == 1)
            {
                throw new Exception("already exist");
            }
            return response;
        }


        /// <summary>
        /// Edit a contract rules;
        /// </summary>
        /// <returns></returns>
        [Route("signaturerules")]
        [HttpPost]
        [ResponseType(typeof(SignatureRulesResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(SignatureRulesResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult SignatureRules(SignatureRulesQuery oQuery)
        {
            try
            {
                // SignatureRulesQuery rules: entitycode and bankcode accept "$AA$" or 1 to 8 word
                // characters, while servicecode accepts only the word-character form. protocol
                // must be a defined Protocol value. The two rank integers are required, and the
                // visibility, archive and rank lists may be omitted. Each rankright carries a
                // usercode, an amount and a detail flag.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                SignatureRulesResponse res = SignatureRules2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Encodes each visibility, archive and rank list as a type code plus a delimited string,
        /// then calls SOB.UpdateContratRules once. The call receives the protocol number, the three
        /// contract codes, the two ranks, the type codes and strings, and eight flags as "1" or
        /// "0", followed by the literal "1" and the timestamp. The return value is not examined, so
        /// the endpoint succeeds whenever no exception occurs.
        /// </summary>
        private SignatureRulesResponse SignatureRules2(SignatureRulesQuery oQuery)
        {
            SignatureRulesResponse response = new SignatureRulesResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);


            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };

            string internalvisurights = "";
            // The visualisation and archive lists have no [Required], so a missing list reaches
            // formatselection as null and gives type 0.
            int internalvisutype = formatselection(oQuery.internalvisurights, out internalvisurights);

            string realvisurights = "";
            // For example, realvisurights ["*"] gives type 3 and an empty string, while
            // ["C1","C2"] gives type 1 and "C1:C2:".
            int realvisutype = formatselection(oQuery.realvisurights, out realvisurights);

            string realarchiverights = "";
            // An empty realarchiverights list [] gives type 2 with an empty string, which differs
            // from an omitted list, which gives type 0.
            int realarchivetype = formatselection(oQuery.realarchiverights, out realarchiverights);

            //Rank
            string internalrank1rights = "";
            // The rank lists are optional in the query, so an omitted list reaches
            // formatselectionrank as null and gives type 0.
            int internalrank1type = formatselectionrank(oQuery.internalrank1rights, out internalrank1rights);
            string internalrank2rights = "";
            // An empty rank list and an omitted rank list both give type 0. Unlike the visibility
            // encoder, the rank encoder has no separate code for an empty list.
            int internalrank2type = formatselectionrank(oQuery.internalrank2rights, out internalrank2rights);

            string realrank1rights = "";
            int realrank1type = formatselectionrank(oQuery.realrank1rights, out realrank1rights);
            string realrank2rights = "";
            // For example, realrank2rights holding two entries, {R1, 1000, false} and {R2, 250.5,
            // true}, gives type 1 and "R1;1000;0:R2;250.5;1:" under a culture whose decimal
            // separator is a dot.
            int realrank2type = formatselectionrank(oQuery.realrank2rights, out realrank2rights);

            // The order interleaves codes and strings. The internal visibility type and list come
            // first, then the real visibility and archive types followed by their two lists, then
            // the four rank types followed by the four rank strings. After the eight flags come
            // "1" and the timestamp. Every argument is a string, so a reordering compiles and
            // shifts meanings.
            sob.UpdateContratRules((int)oQuery.protocol, oQuery.entitycode, oQuery.bankcode, oQuery.servicecode, oQuery.rankinternalsig.ToString(), oQuery.rankrealsig.ToString(), internalvisutype.ToString(), internalvisurights, realvisutype.ToString(), realarchivetype.ToString(), realvisurights, realarchiverights, internalrank1type.ToString(), internalrank2type.ToString(), realrank1type.ToString(), realrank2type.ToString(), internalrank1rights, internalrank2rights, realrank1rights, realrank2rights, oQuery.notifyinternalsig ? "1" : "0", oQuery.joinfileinternalsig ? "1" : "0", oQuery.notifyrealsig ? "1" : "0", oQuery.joinfilerealsig ? "1" : "0", oQuery.internalparaph ? "1" : "0", oQuery.realparaph ? "1" : "0", oQuery.autotranmission ? "1" : "0", oQuery.detailsession ? "1" : "0", "1", tscrea.ToString());

            return response;
        }

        /// <summary>
        /// Maps a list of account selections to a visibility type and a colon-terminated string. A
        /// single "*" gives type 3 (all), a non-empty list gives type 1 with each entry followed by
        /// ":", and an empty list gives type 2 (mask). For example, ["A1","B2"] gives type 1 and
        /// "A1:B2:". A null list gives type 0 and an empty string.
        /// </summary>
        private int formatselection(List<string> selectionlist, out string accountlist)
        {
            // The out parameter must be assigned on every path. Setting it before the null test
            // covers the early return as well as the admin and empty-list branches, which append
            // nothing.
            int visutype = 0;
            accountlist = "";

            if (selectionlist == null)
            {
                return visutype;
            }

            //Cas admin
            if ((selectionlist.Count == 1) && (selectionlist[0] == "*"))
            {
                // "*" counts only when it is the only entry. ["*","A1"] falls through to the list
                // branch and gives type 1 with "*:A1:".
                visutype = 3;
            }
            //Cas liste de compte 
            else if (selectionlist.Count > 0)
            {
                visutype = 1;
                // Each entry is followed by its own ':', so the last one is terminated too. For
                // example, ["A1"] gives "A1:" rather than "A1".
                foreach (string account in selectionlist)
                {
                    accountlist += account;
                    accountlist += ":";
                }
            }
            //Cas de masque
            else if (selectionlist.Count == 0)
            {
                // Once the null check and the Count > 0 branch have run, Count can only be 0 here,
                // so this test is true whenever it is reached.
                visutype = 2;
            }
            return visutype;
        }

        /// <summary>
        /// Serialises rank rights as usercode;amount;detail entries, each ended by ":". The type is
        /// 1 when at least one entry exists and 0 when the list is empty. For example, {usercode
        /// "U1", amount 500, detail true} gives "U1;500;1:". A null list is treated as empty.
        /// </summary>
        private int formatselectionrank(List<rankright> selectionlist, out string accountlist)
        {
            // The type stays 0 unless the loop body runs at least once. It is set to 1 on every
            // pass, so the result depends only on whether any entry exists.
            int visutype = 0;
            accountlist = "";

            if (selectionlist == null)
            {
                return visutype;
            }

            foreach (rankright user in selectionlist)
            {
                visutype = 1;
                // Concatenating a null usercode appends nothing, so an entry with no usercode
                // still contributes ";amount;flag:". For example, {null, 10, false} gives
                // ";10;0:".
                accountlist += user.usercode;
                accountlist += ";";
                // double.ToString() uses the current culture, so an amount of 1500.5 becomes
                // "1500,5" under a culture with a decimal comma, while whole amounts such as 500
                // print as "500".
                accountlist += user.amount.ToString();
                accountlist += ";"; 
                // The detail flag is encoded as "1" or "0" in the third field of each entry.
                accountlist += user.detail ? "1" : "0";
                accountlist += ":";
            }

            return visutype;
        }


        /// <summary>
        /// Get bank list
        /// </summary>
        /// <returns></returns>
        [Route("banklist")]
        [HttpPost]
        [ResponseType(typeof(List<BankListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<BankListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult BankList(BankListQuery oQuery)
        {
            try
            {
                // BankListQuery has only protocol, which is required and must be a defined
                // Protocol value; anything else stops the request with 400 before the back end is
                // called.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<BankListResponse> res = BankList2(oQuery);

                return Ok(res);
            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Asks SOB.GetBanksList for XML and maps each item element to a BankListResponse. The
        /// child elements map as vpname to entitycode, nom to name, idbic to bic and codepays to
        /// isocountrycode. Items are kept in document order.
        /// </summary>
        private List<BankListResponse> BankList2(BankListQuery oQuery)
        {
            List<BankListResponse> response = new List<BankListResponse>();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            // The first argument is the constant 1. The protocol enum is sent as its underlying
            // number through Convert.ToInt32.
            String xmlinfo = sob.GetBanksList(1, Convert.ToInt32(oQuery.protocol));

            // A null XmlResolver stops the parser from fetching external DTDs or entities
            // referenced by the XML the back end returns.
            XmlDocument xmldoc = new XmlDocument() { XmlResolver = null };//to removed warning XXE on Fortify
            // LoadXml throws XmlException on malformed or empty text, and the action turns that
            // into 400.
            xmldoc.LoadXml(xmlinfo);

            // "//banks/item" selects every item element whose parent is a banks element, wherever
            // it sits in the document. If nothing matches, the result is an empty list and the
            // action answers 200 with [].
            foreach (XmlNode node in xmldoc.SelectNodes("//banks/item"))
            {
                // Every item needs vpname, nom, idbic and codepays children that contain text. A
                // missing child makes the indexer return null, and an empty element has no
                // FirstChild; either case throws NullReferenceException and the whole request
                // fails with 400.
                BankListResponse bank = new BankListResponse { entitycode = node["vpname"].FirstChild.Value, name = node["nom"].FirstChild.Value, bic = node["idbic"].FirstChild.Value, isocountrycode = node["codepays"].FirstChild.Value };
                response.Add(bank);
            }

            return response;
        }

        /// <summary>
        /// Get contract bank list
        /// </summary>
        /// <returns></returns>
        [Route("contractbanklist")]
        [HttpPost]
        [ResponseType(typeof(List<ContractBankListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ContractBankListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ContractBankList(ContractBankListQuery oQuery)
        {
            try
            {
                // ContractBankListQuery, like BankListQuery, requires only a defined Protocol
                // value.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<ContractBankListResponse> res = ContractBankList2(oQuery);

                return Ok(res);
            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Asks SOB.GetBankContractUrlOfSaaSList for XML keyed by the protocol number. It then
        /// splits each item's vpxname into entity and service codes and pairs them with the item's
        /// url text.
        /// </summary>
        private List<ContractBankListResponse> ContractBankList2(ContractBankListQuery oQuery)
        {
            List<ContractBankListResponse> response = new List<ContractBankListResponse>();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            String xmlinfo = sob.GetBankContractUrlOfSaaSList(Convert.ToInt32(oQuery.protocol));

            XmlDocument xmldoc1 = new XmlDocument() { XmlResolver = null };//to removed warning XXE on Fortify
            xmldoc1.LoadXml(xmlinfo);
            foreach (XmlNode node in xmldoc1.SelectNodes("//bankcontracts/item"))
            {
                // Split('-') cuts at every hyphen. "BNK1-SVC01" gives entitycode "BNK1" and
                // servicecode "SVC01", while "A-B-C" keeps only "A" and "B".
                string[] infos = node["vpxname"].FirstChild.Value.Split('-');
                // A vpxname without a hyphen yields a single-element array, so infos[1] throws
                // IndexOutOfRangeException and the whole list fails with 400. A missing url child
                // fails the same way.
                ContractBankListResponse bank = new ContractBankListResponse { entitycode = infos[0], servicecode = infos[1], url = node["url"].FirstChild.Value };
                response.Add(bank);
            }

            return response;
        }


        /// <summary>
        /// Create a user
        /// </summary>
        /// <returns></returns>
        [Route("createuser")]
        [HttpPost]
        [ResponseType(typeof(CreateUserResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(CreateUserResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult CreateUser(CreateUserQuery oQuery)
        {
            try
            {
                // CreateUserQuery rules: entitycode follows the "$AA$" or 1 to 8 word-character
                // rule. lastname is required with at most 128 characters, firstname is optional
                // with at most 50, and idprf is required with at most 50. email allows at most 128
                // characters; DataType(EmailAddress) is metadata only and, unlike
                // EmailAddressAttribute, adds no format check. lcid has no attribute and is 0 when
                // omitted.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                var res = CreateUser2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Creates a user through SOB.CreateUser and returns the generated user code. After the
        /// timestamp, the call receives two tenant settings for the UMAPI login and its encrypted
        /// password.
        /// </summary>
        private CreateUserResponse CreateUser2(CreateUserQuery oQuery)
        {
            CreateUserResponse response = new CreateUserResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;
            // Both settings are read per request from the tenant's configuration. The password
            // value is passed in its stored form; nothing here decrypts it.
            string umapiuss = MyConfig.AppSettings(tenant, "UmapiLogin");
            string umapipasswordcrypted = MyConfig.AppSettings(tenant, "UmapiCryptedPassword");
            string time = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            StringBuilder tscrea = new StringBuilder();
            tscrea.AppendFormat("{{ts '{0}'}}", time);

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            // lcid is sent as decimal text, so an omitted lcid sends "0". Two empty strings sit
            // between email and lcid, and idprf comes after lcid.
            response.usercode = sob.CreateUser(oQuery.entitycode, oQuery.lastname, oQuery.firstname, oQuery.email, "", "", Convert.ToString(oQuery.lcid), oQuery.idprf, tscrea.ToString(), umapiuss, umapipasswordcrypted);

            return response;
        }

        /// <summary>
        /// Get profil list
        /// </summary>
        /// <returns></returns>
        [Route("profillist")]
        [HttpPost]
        [ResponseType(typeof(List<ProfilListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ProfilListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ProfilList(ProfilListQuery oQuery)
        {
            try
            {
                // ProfilListQuery has only entitycode, matched like the other entity codes, so
                // "$AA$" or "ENT_01" pass and "ENT 01" fails on the space.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<ProfilListResponse> res = ProfilList2(oQuery);

                return Ok(res);
            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Asks SOB.GetProfilsList for the entity's profiles as XML and maps every item under a
        /// profils element to an id and a name. Items are kept in document order.
        /// </summary>
        private List<ProfilListResponse> ProfilList2(ProfilListQuery oQuery)
        {
            List<ProfilListResponse> response = new List<ProfilListResponse>();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            String xmlinfo = sob.GetProfilsList(oQuery.entitycode);

            XmlDocument xmldoc = new XmlDocument() { XmlResolver = null };//to removed warning XXE on Fortify
            xmldoc.LoadXml(xmlinfo);

            foreach (XmlNode node in xmldoc.SelectNodes("//profils/item"))
            {
                // idprf becomes id and profil becomes name. An item missing either child, or with
                // an empty one, throws and fails the whole request with 400.
                ProfilListResponse profile = new ProfilListResponse { id = node["idprf"].FirstChild.Value, name = node["profil"].FirstChild.Value };
                response.Add(profile);
            }

            return response;
        }

        /// <summary>
        /// Create a signer (with skanetic HSM = certificate create / Goodkeys = skanetic social id / CFCA HSM = activation code)
        /// </summary>
        /// <returns></returns>
        [Route("provsigner")]
        [HttpPost]
        [ResponseType(typeof(ProvSignerResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(ProvSignerResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult ProvSigner(ProvSignerQuery oQuery)
        {
            try
            {
                // ProvSignerQuery requires entitycode with the usual pattern. email is optional
                // with at most 128 characters and no format check, so it may reach the back end as
                // null.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                ProvSignerResponse res = ProvSigner2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Makes a single SOB.CreateSBOSigner call with the entity code and e-mail, and returns
        /// whatever user code it produces. Unlike the creation helpers, it sends no timestamp and
        /// checks no result code.
        /// </summary>
        private ProvSignerResponse ProvSigner2(ProvSignerQuery oQuery)
        {
            ProvSignerResponse response = new ProvSignerResponse();

            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };

            response.usercode = sob.CreateSBOSigner(oQuery.entitycode, oQuery.email);

            return response;
        }

        /// <summary>
        /// Assign a certificate to a signer
        /// </summary>
        /// <returns></returns>
        [Route("addcertsigner")]
        [HttpPost]
        [ResponseType(typeof(AddCertSigner.Response))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(AddCertSigner.Response))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult AddCertSigner(AddCertSigner.AddCertSignerQuery oQuery)
        {
            try
            {
                // The query type is declared inside AddCertSigner, and its own annotations feed
                // the same model-state check as the other actions.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                AddCertSigner oRestApi = new AddCertSigner();
                // The current ActionContext is passed together with the query. The returned
                // Response is sent as the 200 body, and exceptions thrown by Add go through the
                // same catches as the other actions.
                AddCertSigner.Response res = oRestApi.Add(ActionContext, oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Send an email with totp to the user
        /// </summary>
        /// <returns></returns>
        [Route("sendmailuser")]
        [HttpPost]
        [ResponseType(typeof(SendMailUserResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(SendMailUserResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.NotFound)]
        [SwaggerResponse(HttpStatusCode.Conflict)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public System.Web.Http.IHttpActionResult SendMailUser(SendMailUserQuery oQuery)
        {
            try
            {
                // SendMailUserQuery requires usercode as 1 to 8 letters, digits or '$'. "$AB12"
                // passes, while "USER-01" fails on the hyphen. Unlike the entity-code pattern, '$'
                // may appear anywhere here, and underscores are not allowed.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }
                SendMailUserResponse res = SendMailUser2(oQuery);

                return Ok(res);

            }
            catch (ForbiddenException fe)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = e.Message });
            }
            catch (DuplicateException)
            {
                return StatusCode(HttpStatusCode.Conflict);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// Builds an HTML body for the user with SOB.GetHtmlMailContent and sends it through a
        /// SERVERNTFLib.Report. The recipients come from SOB.GetEmailUtil for the same user code.
        /// The returned response is always empty.
        /// </summary>
        private SendMailUserResponse SendMailUser2(SendMailUserQuery oQuery)
        {
            SendMailUserResponse response = new SendMailUserResponse();
            string tenant = ActionContext.ActionArguments["Tenant"] as string;

            SERVERSOBLib.SOB sob = new SERVERSOBLib.SOB() { ServerName = tenant, DsnFiType = Convert.ToInt16(MyConfig.AppSettings(tenant, "DsnType")), DsnFi = MyConfig.AppSettings(tenant, "Dsn") };
            string urlol = MyConfig.AppSettings(tenant, "OlbUrl");
            // The tenant's OlbUrl setting is passed together with the user code, so the mail
            // content is generated with the same base setting that geturlwkpage uses.
            string content = sob.GetHtmlMailContent(oQuery.usercode, urlol);
            // EntityName is the literal "$AA$", the same token the code patterns accept. Alias is
            // "MAIL", ServerName is the tenant, RegroupMode is 1, and the subject is a fixed
            // French line. Message carries the HTML content from the previous step.
            SERVERNTFLib.Report Mailing = new SERVERNTFLib.Report() { EntityName = "$AA$", Alias = "MAIL", ServerName = tenant, Recipients = sob.GetEmailUtil(oQuery.usercode), RegroupMode = 1, Subject = "Déclaration de votre compte", Message = content };
            // Send is called once and nothing it returns is inspected; only an exception turns
            // this call into an error, which the action reports as 400.
            Mailing.Send();

            return response;
        }


        /// <summary>
        /// Type d'entité pour la création d'une entreprise ou d'une fulliale
        /// </summary>
        private enum EntityType : int
        {
            /// <summary>
            /// Institution financière
            /// </summary>
            INSTITUTION_FINANCIERE = 1,
            /// <summary>
            /// Banque mère
            /// </summary>
            BANQUE_HOLDING = 2,
            /// <summary>
            /// Filiale
            /// </summary>
            FILIALE = 3,
            /// <summary>
            /// Entreprise
            /// </summary>
            ENTREPRISE = 4,
            /// <summary>
            /// SaaS
            /// </summary>
            SAAS = 5
        }

        #endregion

    }
}
