using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Web.Http;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        /// <summary>
        /// Traces a file history entry. histoname is capped at 12 characters by MaxLength.
        /// </summary>
        public class TraceCommsaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// file history id
            /// </summary>
            [Required]
            public int hstid { get; set; }

            /// <summary>
            /// If given defines the file name, - extra data is ignored
            /// </summary>
            [MaxLength(12)]
            public string histoname { get; set; }

            /// <summary>
            /// Compression type of the sent file, default is none
            /// </summary>
            [EnumDataType(typeof(MyCompression.CompressionType))]
            public MyCompression.CompressionType filedatacompression { get; set; }

        }

        /// <summary>
        /// Re-runs the exits of a given type for a file.
        /// </summary>
        public class ReExitCommsaStandardQuery : PdsHolderQuery
        {
            [Required]
            public int fileid { get; set; }

            /// <summary>
            /// TRS: Receipt transport <br/>
            /// XSF: Normalisation <br/>
            /// XTD: Conversion <br/>
            /// RTS: Receipt transfert <br/>
            /// SGN: Signature engine <br/>
            /// INF: Information <br/>
            /// </summary>
            [Required]
            [EnumDataType(typeof(ExitType))]
            public ExitType type { get; set; }

            /// <summary>
            /// exits has no Required attribute. An explicit empty list fails EnsureOneElement, and
            /// whether an absent list passes depends on that attribute.
            /// </summary>
            [EnsureOneElement(ErrorMessage = "At least one id is required")]
            public List<int> exits { get; set; }

        }

        /// <summary>
        /// jobs is a public property with no validation attribute, so an empty or missing job list is
        /// not rejected at this level.
        /// </summary>
        public class ReRecvCommsaStandardQuery : PdsHolderQuery
        {
            public List<ReRecvJobCommsaStandardQuery> jobs { get; set; }
        }

        /// <summary>
        /// None of these fields is Required. RegularExpression lets null and empty values through,
        /// so any code can be omitted.
        /// </summary>
        public class ReRecvJobCommsaStandardQuery
        {
            /// <summary>
            /// feeder code ($AA$ can be used for everything)
            /// </summary>
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }
            /// <summary>
            /// service code
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }
            /// <summary>
            /// client code
            /// </summary>
            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }
            /// <summary>
            /// BATCH ms<br/>
            /// DSB VPD<br/>
            /// EBIC sEBICS<br/>
            /// EMBK EMISBANK<br/>
            /// EMO2 EMISBANKB2<br/>
            /// FOND FONDIS<br/>
            /// FTP FTPB<br/>
            /// FTPS FTPSB<br/>
            /// SFTP SFTPB<br/>
            /// SWFT SWIFT<br/>
            /// SWSS SWIFTSERVICEAPI<br/>
            /// </summary>
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }
            /// <summary>
            /// target file id
            /// </summary>
            public int id { set; get; }
            /// <summary>
            /// (for LTR) campaign
            /// </summary>
            [RegularExpression(@"^.{1,35}$")]
            public string campaign { get; set; }
        }

        /// <summary>
        /// At least one job is required. Each job then carries its own Required and pattern checks.
        /// </summary>
        public class ReSendCommsaStandardQuery : PdsHolderQuery
        {
            [EnsureOneElement(ErrorMessage = "At least one item is required")]
            public List<ReSendJobCommsaStandardQuery> jobs { get; set; }
        }

        public class ReSendJobCommsaStandardQuery
        {
            /// <summary>
            /// feeder code ($AA$ can be used for everything)
            /// </summary>
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode { get; set; }
            /// <summary>
            /// service code
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }
            /// <summary>
            /// client code
            /// </summary>
            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }
            /// <summary>
            /// BATCH ms<br/>
            /// DSB VPD<br/>
            /// EBIC sEBICS<br/>
            /// EMBK EMISBANK<br/>
            /// EMO2 EMISBANKB2<br/>
            /// FOND FONDIS<br/>
            /// FTP FTPB<br/>
            /// FTPS FTPSB<br/>
            /// SFTP SFTPB<br/>
            /// SWFT SWIFT<br/>
            /// SWSS SWIFTSERVICEAPI<br/>
            /// </summary>
            [Required]
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }
            /// <summary>
            /// target file id
            /// </summary>
            [Required]
            public int id { set; get; }
        }
    }
}
