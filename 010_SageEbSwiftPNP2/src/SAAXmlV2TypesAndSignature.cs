/*
 * Maps the saa.2.0 XML namespace onto plain classes for XmlSerializer, and adds HMAC-SHA256
 * signing for payload files that carry a fixed 31-byte header. The XML classes only hold values.
 * TransmissionReport and HistoryReport are two of the element choices of Header.Item, and they,
 * InterfaceInfo and SecurityInfo reach the routing, product, security, digest and intervention
 * classes through their properties. Signing goes through Signature.Compute, which hashes the
 * source file, builds a PreDataPDU from the payload length and the hash, and writes that header
 * followed by the payload. VerifyXmlV2Lau reverses this by reading the header back through
 * PreDataPDU and hashing what follows it, while Verify and VerifyFinLau hash a whole file against
 * a hash the caller supplies. The three verify methods compare through HashMatches, and Signature
 * keeps no fields, so calls share no state.
 */
namespace Sage.Eb.SwiftPNP2
{
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Runtime.InteropServices;
    using System.Xml.Serialization;

    /// <summary>
    /// Holds the optional interface settings of a message. Its string and class members need no
    /// Specified flag: XmlSerializer leaves out an element whose value is null, and writes an empty
    /// element for an empty string.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class InterfaceInfo
    {
        private string userReferenceField;
        private string routingCodeField;
        /// <summary>
        /// An enum field cannot be null, so every value-type member here that may be absent is
        /// paired with a bool field declared right after it, which records whether the element is
        /// present.
        /// </summary>
        private ValidationLevel validationLevelField;
        /// <summary>
        /// After reading, XmlSerializer sets this to true only when the element appeared in the
        /// input. Otherwise it stays false and ValidationLevel holds the default value of its type.
        /// </summary>
        private bool validationLevelFieldSpecified;
        private bool isModificationAllowedField;
        private bool isModificationAllowedFieldSpecified;
        /// <summary>
        /// RoutingInstruction is a class, so a null value is enough to keep the element out and no
        /// flag is paired with it.
        /// </summary>
        private RoutingInstruction routingInstructionField;
        private MessageCreator messageCreatorField;
        private bool messageCreatorFieldSpecified;
        private MessageContext messageContextField;
        private bool messageContextFieldSpecified;
        private MessageNature messageNatureField;
        private bool messageNatureFieldSpecified;
        /// <summary>
        /// A null array leaves the ProductInfo element out entirely, while an empty array writes
        /// the wrapper element with no Product children.
        /// </summary>
        private Product[] productInfoField;

        public string UserReference
        {
            get
            {
                return this.userReferenceField;
            }
            set
            {
                this.userReferenceField = value;
            }
        }

        public string RoutingCode
        {
            get
            {
                return this.routingCodeField;
            }
            set
            {
                this.routingCodeField = value;
            }
        }

        public ValidationLevel ValidationLevel
        {
            get
            {
                return this.validationLevelField;
            }
            set
            {
                this.validationLevelField = value;
            }
        }

        /// <summary>
        /// XmlSerializer writes ValidationLevel only when this is true. The same rule holds for
        /// every *Specified flag in these types, so set the flag together with the value.
        /// </summary>
        [XmlIgnore]
        public bool ValidationLevelSpecified
        {
            get
            {
                return this.validationLevelFieldSpecified;
            }
            set
            {
                this.validationLevelFieldSpecified = value;
            }
        }

        /// <summary>
        /// Reads back as false both when the element held false and when it was absent.
        /// IsModificationAllowedSpecified is the only way to tell the two apart.
        /// </summary>
        public bool IsModificationAllowed
        {
            get
            {
                return this.isModificationAllowedField;
            }
            set
            {
                this.isModificationAllowedField = value;
            }
        }

        /// <summary>
        /// Must be set to true for even a true IsModificationAllowed to appear in the output.
        /// </summary>
        [XmlIgnore]
        public bool IsModificationAllowedSpecified
        {
            get
            {
                return this.isModificationAllowedFieldSpecified;
            }
            set
            {
                this.isModificationAllowedFieldSpecified = value;
            }
        }

        public RoutingInstruction RoutingInstruction
        {
            get
            {
                return this.routingInstructionField;
            }
            set
            {
                this.routingInstructionField = value;
            }
        }

        /// <summary>
        /// Paired with MessageCreatorSpecified. Assigning a value here without setting the flag
        /// leaves the element out of the output.
        /// </summary>
        public MessageCreator MessageCreator
        {
            get
            {
                return this.messageCreatorField;
            }
            set
            {
                this.messageCreatorField = value;
            }
        }

        [XmlIgnore]
        public bool MessageCreatorSpecified
        {
            get
            {
                return this.messageCreatorFieldSpecified;
            }
            set
            {
                this.messageCreatorFieldSpecified = value;
            }
        }

        public MessageContext MessageContext
        {
            get
            {
                return this.messageContextField;
            }
            set
            {
                this.messageContextField = value;
            }
        }

        [XmlIgnore]
        public bool MessageContextSpecified
        {
            get
            {
                return this.messageContextFieldSpecified;
            }
            set
            {
                this.messageContextFieldSpecified = value;
            }
        }

        /// <summary>
        /// As with the other flagged members, reading a document that lacks this element leaves
        /// MessageNatureSpecified false, so check the flag before trusting this value.
        /// </summary>
        public MessageNature MessageNature
        {
            get
            {
                return this.messageNatureField;
            }
            set
            {
                this.messageNatureField = value;
            }
        }

        [XmlIgnore]
        public bool MessageNatureSpecified
        {
            get
            {
                return this.messageNatureFieldSpecified;
            }
            set
            {
                this.messageNatureFieldSpecified = value;
            }
        }

        /// <summary>
        /// Null array entries are skipped rather than written as nil elements.
        /// </summary>
        [XmlArrayItem(IsNullable=false)]
        public Product[] ProductInfo
        {
            get
            {
                return this.productInfoField;
            }
            set
            {
                this.productInfoField = value;
            }
        }
    }

    /// <summary>
    /// One routing instruction, reached through InterfaceInfo.RoutingInstruction. Only RoutingStep
    /// has a presence flag here. RoutingPoint is a string and is left out when null.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class RoutingInstruction
    {
        private RoutingFunction routingFunctionField;
        private string routingPointField;
        private RoutingStep routingStepField;
        private bool routingStepFieldSpecified;

        public RoutingFunction RoutingFunction
        {
            get
            {
                return this.routingFunctionField;
            }
            set
            {
                this.routingFunctionField = value;
            }
        }

        public string RoutingPoint
        {
            get
            {
                return this.routingPointField;
            }
            set
            {
                this.routingPointField = value;
            }
        }

        public RoutingStep RoutingStep
        {
            get
            {
                return this.routingStepField;
            }
            set
            {
                this.routingStepField = value;
            }
        }

        [XmlIgnore]
        public bool RoutingStepSpecified
        {
            get
            {
                return this.routingStepFieldSpecified;
            }
            set
            {
                this.routingStepFieldSpecified = value;
            }
        }
    }

    /// <summary>
    /// One entry of InterfaceInfo.ProductInfo, written as a Product element inside the ProductInfo
    /// wrapper. All three members are strings, so any of them left null is omitted from that entry.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class Product
    {
        private string vendorNameField;
        private string productNameField;
        private string productVersionField;

        public string VendorName
        {
            get
            {
                return this.vendorNameField;
            }
            set
            {
                this.vendorNameField = value;
            }
        }

        public string ProductName
        {
            get
            {
                return this.productNameField;
            }
            set
            {
                this.productNameField = value;
            }
        }

        public string ProductVersion
        {
            get
            {
                return this.productVersionField;
            }
            set
            {
                this.productVersionField = value;
            }
        }
    }

    /// <summary>
    /// Security details of a message. The two flags decide whether IsSigningRequested and RMAResult
    /// appear at all, and Item carries either the FIN or the SWIFTNet variant.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class SecurityInfo
    {
        private bool isSigningRequestedField;
        private bool isSigningRequestedFieldSpecified;
        private RMAResult rMAResultField;
        private bool rMAResultFieldSpecified;
        /// <summary>
        /// On reading, XmlSerializer stores an instance of whichever of the two mapped elements was
        /// present, so callers test the runtime type of Item to know which variant they hold.
        /// </summary>
        private object itemField;

        /// <summary>
        /// Without IsSigningRequestedSpecified set, even a true value is not written.
        /// </summary>
        public bool IsSigningRequested
        {
            get
            {
                return this.isSigningRequestedField;
            }
            set
            {
                this.isSigningRequestedField = value;
            }
        }

        [XmlIgnore]
        public bool IsSigningRequestedSpecified
        {
            get
            {
                return this.isSigningRequestedFieldSpecified;
            }
            set
            {
                this.isSigningRequestedFieldSpecified = value;
            }
        }

        public RMAResult RMAResult
        {
            get
            {
                return this.rMAResultField;
            }
            set
            {
                this.rMAResultField = value;
            }
        }

        [XmlIgnore]
        public bool RMAResultSpecified
        {
            get
            {
                return this.rMAResultFieldSpecified;
            }
            set
            {
                this.rMAResultFieldSpecified = value;
            }
        }

        /// <summary>
        /// XmlSerializer picks the element name from the runtime type of Item. Any other type
        /// cannot be serialized.
        /// </summary>
        [XmlElement("FINSecurityInfo", typeof(FINSecurityInfo)), XmlElement("SWIFTNetSecurityInfo", typeof(SWIFTNetSecurityInfo))]
        public object Item
        {
            get
            {
                return this.itemField;
            }
            set
            {
                this.itemField = value;
            }
        }
    }

    /// <summary>
    /// Checksum, PAC and MAC results with their values. PACResult and MACResult share the
    /// MACPACResult type but each has its own flag, so either one can be written without the other.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class FINSecurityInfo
    {
        private ChecksumResult checksumResultField;
        private bool checksumResultFieldSpecified;
        /// <summary>
        /// The value strings are not tied to their result flags. Each is written whenever it is
        /// non-null, whatever the matching Specified flag says.
        /// </summary>
        private string checksumValueField;
        private MACPACResult pACResultField;
        private bool pACResultFieldSpecified;
        private string pACValueField;
        private MACPACResult mACResultField;
        private bool mACResultFieldSpecified;
        private string mACValueField;
        /// <summary>
        /// Both signature value fields are typed object with no element mapping, so after reading,
        /// a caller must check the runtime type of whatever XmlSerializer produced before using it.
        /// </summary>
        private object mACSignatureValueField;
        private object pAC2SignatureValueField;

        public ChecksumResult ChecksumResult
        {
            get
            {
                return this.checksumResultField;
            }
            set
            {
                this.checksumResultField = value;
            }
        }

        [XmlIgnore]
        public bool ChecksumResultSpecified
        {
            get
            {
                return this.checksumResultFieldSpecified;
            }
            set
            {
                this.checksumResultFieldSpecified = value;
            }
        }

        public string ChecksumValue
        {
            get
            {
                return this.checksumValueField;
            }
            set
            {
                this.checksumValueField = value;
            }
        }

        public MACPACResult PACResult
        {
            get
            {
                return this.pACResultField;
            }
            set
            {
                this.pACResultField = value;
            }
        }

        [XmlIgnore]
        public bool PACResultSpecified
        {
            get
            {
                return this.pACResultFieldSpecified;
            }
            set
            {
                this.pACResultFieldSpecified = value;
            }
        }

        public string PACValue
        {
            get
            {
                return this.pACValueField;
            }
            set
            {
                this.pACValueField = value;
            }
        }

        public MACPACResult MACResult
        {
            get
            {
                return this.mACResultField;
            }
            set
            {
                this.mACResultField = value;
            }
        }

        [XmlIgnore]
        public bool MACResultSpecified
        {
            get
            {
                return this.mACResultFieldSpecified;
            }
            set
            {
                this.mACResultFieldSpecified = value;
            }
        }

        public string MACValue
        {
            get
            {
                return this.mACValueField;
            }
            set
            {
                this.mACValueField = value;
            }
        }

        public object MACSignatureValue
        {
            get
            {
                return this.mACSignatureValueField;
            }
            set
            {
                this.mACSignatureValueField = value;
            }
        }

        public object PAC2SignatureValue
        {
            get
            {
                return this.pAC2SignatureValueField;
            }
            set
            {
                this.pAC2SignatureValueField = value;
            }
        }
    }

    /// <summary>
    /// Holds two parallel sets of NR and signature fields, one plain and one prefixed Response,
    /// plus file digest data. Each Response member has its own flag, so setting NRTypeSpecified
    /// does not write ResponseNRType.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class SWIFTNetSecurityInfo
    {
        private bool isNRRequestedField;
        private bool isNRRequestedFieldSpecified;
        /// <summary>
        /// SignerDN and ThirdPartySignerDN are plain strings, written as given and omitted when
        /// null.
        /// </summary>
        private string signerDNField;
        private NRType nRTypeField;
        private bool nRTypeFieldSpecified;
        private string nRWarningField;
        private SignatureResult signatureResultField;
        private bool signatureResultFieldSpecified;
        /// <summary>
        /// Typed object with no element mapping, like ResponseSignatureValue below, so the caller
        /// inspects the runtime type after reading.
        /// </summary>
        private object signatureValueField;
        private NRType responseNRTypeField;
        private bool responseNRTypeFieldSpecified;
        private string responseNRWarningField;
        private SignatureResult responseSignatureResultField;
        private bool responseSignatureResultFieldSpecified;
        private object responseSignatureValueField;
        /// <summary>
        /// FileDigestValue below is written whenever it is non-null, whether or not
        /// FileDigestAlgorithmSpecified is set, so only the caller keeps the two consistent.
        /// </summary>
        private FileDigestAlgorithm fileDigestAlgorithmField;
        private bool fileDigestAlgorithmFieldSpecified;
        private string fileDigestValueField;
        /// <summary>
        /// Written as a DigestList wrapper with one Digest element per non-null entry. A null array
        /// omits the wrapper.
        /// </summary>
        private Digest[] digestListField;
        private string thirdPartySignerDNField;

        public bool IsNRRequested
        {
            get
            {
                return this.isNRRequestedField;
            }
            set
            {
                this.isNRRequestedField = value;
            }
        }

        [XmlIgnore]
        public bool IsNRRequestedSpecified
        {
            get
            {
                return this.isNRRequestedFieldSpecified;
            }
            set
            {
                this.isNRRequestedFieldSpecified = value;
            }
        }

        public string SignerDN
        {
            get
            {
                return this.signerDNField;
            }
            set
            {
                this.signerDNField = value;
            }
        }

        public NRType NRType
        {
            get
            {
                return this.nRTypeField;
            }
            set
            {
                this.nRTypeField = value;
            }
        }

        [XmlIgnore]
        public bool NRTypeSpecified
        {
            get
            {
                return this.nRTypeFieldSpecified;
            }
            set
            {
                this.nRTypeFieldSpecified = value;
            }
        }

        public string NRWarning
        {
            get
            {
                return this.nRWarningField;
            }
            set
            {
                this.nRWarningField = value;
            }
        }

        public SignatureResult SignatureResult
        {
            get
            {
                return this.signatureResultField;
            }
            set
            {
                this.signatureResultField = value;
            }
        }

        [XmlIgnore]
        public bool SignatureResultSpecified
        {
            get
            {
                return this.signatureResultFieldSpecified;
            }
            set
            {
                this.signatureResultFieldSpecified = value;
            }
        }

        public object SignatureValue
        {
            get
            {
                return this.signatureValueField;
            }
            set
            {
                this.signatureValueField = value;
            }
        }

        public NRType ResponseNRType
        {
            get
            {
                return this.responseNRTypeField;
            }
            set
            {
                this.responseNRTypeField = value;
            }
        }

        [XmlIgnore]
        public bool ResponseNRTypeSpecified
        {
            get
            {
                return this.responseNRTypeFieldSpecified;
            }
            set
            {
                this.responseNRTypeFieldSpecified = value;
            }
        }

        public string ResponseNRWarning
        {
            get
            {
                return this.responseNRWarningField;
            }
            set
            {
                this.responseNRWarningField = value;
            }
        }

        public SignatureResult ResponseSignatureResult
        {
            get
            {
                return this.responseSignatureResultField;
            }
            set
            {
                this.responseSignatureResultField = value;
            }
        }

        [XmlIgnore]
        public bool ResponseSignatureResultSpecified
        {
            get
            {
                return this.responseSignatureResultFieldSpecified;
            }
            set
            {
                this.responseSignatureResultFieldSpecified = value;
            }
        }

        public object ResponseSignatureValue
        {
            get
            {
                return this.responseSignatureValueField;
            }
            set
            {
                this.responseSignatureValueField = value;
            }
        }

        public FileDigestAlgorithm FileDigestAlgorithm
        {
            get
            {
                return this.fileDigestAlgorithmField;
            }
            set
            {
                this.fileDigestAlgorithmField = value;
            }
        }

        [XmlIgnore]
        public bool FileDigestAlgorithmSpecified
        {
            get
            {
                return this.fileDigestAlgorithmFieldSpecified;
            }
            set
            {
                this.fileDigestAlgorithmFieldSpecified = value;
            }
        }

        public string FileDigestValue
        {
            get
            {
                return this.fileDigestValueField;
            }
            set
            {
                this.fileDigestValueField = value;
            }
        }

        [XmlArrayItem(IsNullable=false)]
        public Digest[] DigestList
        {
            get
            {
                return this.digestListField;
            }
            set
            {
                this.digestListField = value;
            }
        }

        public string ThirdPartySignerDN
        {
            get
            {
                return this.thirdPartySignerDNField;
            }
            set
            {
                this.thirdPartySignerDNField = value;
            }
        }
    }

    /// <summary>
    /// One entry of SWIFTNetSecurityInfo.DigestList, pairing a reference string with a value
    /// string. Both are stored and written exactly as given, with no encoding or check.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class Digest
    {
        private string digestRefField;
        private string digestValueField;

        public string DigestRef
        {
            get
            {
                return this.digestRefField;
            }
            set
            {
                this.digestRefField = value;
            }
        }

        public string DigestValue
        {
            get
            {
                return this.digestValueField;
            }
            set
            {
                this.digestValueField = value;
            }
        }
    }

    /// <summary>
    /// Report on one message transmission, one of the element choices of Header.Item. Unlike
    /// HistoryReport it also carries ReconciliationInfo, NetworkDeliveryStatus and NetworkInfo.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class TransmissionReport
    {
        private string senderReferenceField;
        private string reconciliationInfoField;
        private NetworkDeliveryStatus networkDeliveryStatusField;
        private AddressFullName originalInstanceAddresseeField;
        private ReportingApplication reportingApplicationField;
        private NetworkInfo networkInfoField;
        private SAAInfo sAAInfoField;
        /// <summary>
        /// Items are written under the Intervention type's own element name inside an Interventions
        /// wrapper. Null entries are skipped, and a null array omits the wrapper.
        /// </summary>
        private Intervention[] interventionsField;
        /// <summary>
        /// The two bool members have no Specified flag, so XmlSerializer writes them on every
        /// serialization, as false when never set.
        /// </summary>
        private bool isRelatedInstanceOriginalField;
        private AddressFullName relatedInstanceAddresseeField;
        /// <summary>
        /// Unlike InterfaceInfo.MessageCreator, this member has no Specified flag to keep it out of
        /// the output.
        /// </summary>
        private MessageCreator messageCreatorField;
        private bool isMessageModifiedField;
        /// <summary>
        /// MessageFields and Message are classes and are left out when null, so a report can be
        /// written with or without the message itself.
        /// </summary>
        private MessageFields messageFieldsField;
        private Message messageField;

        public string SenderReference
        {
            get
            {
                return this.senderReferenceField;
            }
            set
            {
                this.senderReferenceField = value;
            }
        }

        public string ReconciliationInfo
        {
            get
            {
                return this.reconciliationInfoField;
            }
            set
            {
                this.reconciliationInfoField = value;
            }
        }

        public NetworkDeliveryStatus NetworkDeliveryStatus
        {
            get
            {
                return this.networkDeliveryStatusField;
            }
            set
            {
                this.networkDeliveryStatusField = value;
            }
        }

        public AddressFullName OriginalInstanceAddressee
        {
            get
            {
                return this.originalInstanceAddresseeField;
            }
            set
            {
                this.originalInstanceAddresseeField = value;
            }
        }

        public ReportingApplication ReportingApplication
        {
            get
            {
                return this.reportingApplicationField;
            }
            set
            {
                this.reportingApplicationField = value;
            }
        }

        public NetworkInfo NetworkInfo
        {
            get
            {
                return this.networkInfoField;
            }
            set
            {
                this.networkInfoField = value;
            }
        }

        public SAAInfo SAAInfo
        {
            get
            {
                return this.sAAInfoField;
            }
            set
            {
                this.sAAInfoField = value;
            }
        }

        [XmlArrayItem(IsNullable=false)]
        public Intervention[] Interventions
        {
            get
            {
                return this.interventionsField;
            }
            set
            {
                this.interventionsField = value;
            }
        }

        public bool IsRelatedInstanceOriginal
        {
            get
            {
                return this.isRelatedInstanceOriginalField;
            }
            set
            {
                this.isRelatedInstanceOriginalField = value;
            }
        }

        public AddressFullName RelatedInstanceAddressee
        {
            get
            {
                return this.relatedInstanceAddresseeField;
            }
            set
            {
                this.relatedInstanceAddresseeField = value;
            }
        }

        public MessageCreator MessageCreator
        {
            get
            {
                return this.messageCreatorField;
            }
            set
            {
                this.messageCreatorField = value;
            }
        }

        public bool IsMessageModified
        {
            get
            {
                return this.isMessageModifiedField;
            }
            set
            {
                this.isMessageModifiedField = value;
            }
        }

        public MessageFields MessageFields
        {
            get
            {
                return this.messageFieldsField;
            }
            set
            {
                this.messageFieldsField = value;
            }
        }

        public Message Message
        {
            get
            {
                return this.messageField;
            }
            set
            {
                this.messageField = value;
            }
        }
    }

    /// <summary>
    /// History of one message, another element choice of Header.Item. It shares most members with
    /// TransmissionReport, but has no reconciliation, network delivery status or network info, and
    /// its interventions use HistoryIntervention.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class HistoryReport
    {
        private string senderReferenceField;
        private AddressFullName originalInstanceAddresseeField;
        private ReportingApplication reportingApplicationField;
        private SAAInfo sAAInfoField;
        private HistoryIntervention[] interventionsField;
        /// <summary>
        /// No Specified flag here either, so this bool and IsMessageModified are written on every
        /// serialization, as false when never set.
        /// </summary>
        private bool isRelatedInstanceOriginalField;
        private AddressFullName relatedInstanceAddresseeField;
        /// <summary>
        /// No presence flag here, as in TransmissionReport.
        /// </summary>
        private MessageCreator messageCreatorField;
        private bool isMessageModifiedField;
        private MessageFields messageFieldsField;
        private Message messageField;

        public string SenderReference
        {
            get
            {
                return this.senderReferenceField;
            }
            set
            {
                this.senderReferenceField = value;
            }
        }

        public AddressFullName OriginalInstanceAddressee
        {
            get
            {
                return this.originalInstanceAddresseeField;
            }
            set
            {
                this.originalInstanceAddresseeField = value;
            }
        }

        public ReportingApplication ReportingApplication
        {
            get
            {
                return this.reportingApplicationField;
            }
            set
            {
                this.reportingApplicationField = value;
            }
        }

        public SAAInfo SAAInfo
        {
            get
            {
                return this.sAAInfoField;
            }
            set
            {
                this.sAAInfoField = value;
            }
        }

        /// <summary>
        /// Each entry is serialized as an "Intervention" element, not under the type's name.
        /// </summary>
        [XmlArrayItem("Intervention", IsNullable=false)]
        public HistoryIntervention[] Interventions
        {
            get
            {
                return this.interventionsField;
            }
            set
            {
                this.interventionsField = value;
            }
        }

        public bool IsRelatedInstanceOriginal
        {
            get
            {
                return this.isRelatedInstanceOriginalField;
            }
            set
            {
                this.isRelatedInstanceOriginalField = value;
            }
        }

        public AddressFullName RelatedInstanceAddressee
        {
            get
            {
                return this.relatedInstanceAddresseeField;
            }
            set
            {
                this.relatedInstanceAddresseeField = value;
            }
        }

        public MessageCreator MessageCreator
        {
            get
            {
                return this.messageCreatorField;
            }
            set
            {
                this.messageCreatorField = value;
            }
        }

        public bool IsMessageModified
        {
            get
            {
                return this.isMessageModifiedField;
            }
            set
            {
                this.isMessageModifiedField = value;
            }
        }

        public MessageFields MessageFields
        {
            get
            {
                return this.messageFieldsField;
            }
            set
            {
                this.messageFieldsField = value;
            }
        }

        public Message Message
        {
            get
            {
                return this.messageField;
            }
            set
            {
                this.messageField = value;
            }
        }
    }

    /// <summary>
    /// One Intervention element of HistoryReport.Interventions. All members but IntvCategory are
    /// strings and are omitted when null.
    /// </summary>
    [Serializable, GeneratedCode("xsd", "4.0.30319.17929"), XmlType(Namespace="urn:swift:saa:xsd:saa.2.0"), ComVisible(false), DebuggerStepThrough, DesignerCategory("code")]
    public class HistoryIntervention
    {
        private HistoryIntvCategory intvCategoryField;
        /// <summary>
        /// A plain string, so it is written and read exactly as given, with no date parsing or
        /// format check.
        /// </summary>
        private string creationTimeField;
        private string operatorOriginField;
        private string textField;

        public HistoryIntvCategory IntvCategory
        {
            get
            {
                return this.intvCategoryField;
            }
            set
            {
                this.intvCategoryField = value;
            }
        }

        public string CreationTime
        {
            get
            {
                return this.creationTimeField;
            }
            set
            {
                this.creationTimeField = value;
            }
        }

        public string OperatorOrigin
        {
            get
            {
                return this.operatorOriginField;
            }
            set
            {
                this.operatorOriginField = value;
            }
        }

        public string Text
        {
            get
            {
                return this.textField;
            }
            set
            {
                this.textField = value;
            }
        }
    }

    /// <summary>
    /// Header placed in front of a payload file, carrying its length and an optional truncated
    /// HMAC-SHA256.
    /// </summary>
    public class PreDataPDU
    {
        /// <summary>
        /// Either the caller's array, kept by reference, or a new 31-byte array. GetBytes hands out
        /// this same array.
        /// </summary>
        private byte[] preDataPDU;

        /// <summary>
        /// Wraps a header read from a file. Only the marker byte is checked here. An empty array
        /// throws on the index, and the other members assume at least 31 bytes.
        /// </summary>
        public PreDataPDU(byte[] _preDataPDU)
        {
            // Stores the reference, not a copy, so later changes the caller makes to the array
            // show through every member.
            this.preDataPDU = _preDataPDU;
            // A null array throws a NullReferenceException here, before the marker is compared.
            if (this.preDataPDU[0] != 0x1f)
            {
                throw new Exception("Fichier non valide: entete invalide (0x1f)");
            }
        }

        /// <summary>
        /// Builds the 31-byte header written before the payload. Byte 0 is the marker 0x1f. Bytes 1
        /// to 6 hold the length as six ASCII digits. Bytes 7 to 30 hold 24 Base64 characters of a
        /// signature, or stay zero when there is none.
        /// </summary>
        public PreDataPDU(long _dataPDULength, byte[] _hmacsha256 = null)
        {
            // A new byte array is all zeros, which leaves the signature area zero until it is
            // filled.
            this.preDataPDU = new byte[0x1f];
            this.preDataPDU[0] = 0x1f;
            // The stored length is the payload length plus 24. For example, a 1000-byte payload is
            // written as "001024". Six digits hold the sum only while the payload is at most
            // 999975 bytes.
            long storedLength = _dataPDULength + 24L;
            // For example, a payload of 999976 bytes gives 1000000, which needs seven digits, so
            // it is rejected before anything is written.
            if (storedLength > 999999L)
            {
                throw new ArgumentOutOfRangeException("_dataPDULength");
            }
            // The "000000" format pads with leading zeros to exactly six digits, and CopyTo puts
            // them at bytes 1 to 6. For example, 1024 becomes the bytes of "001024".
            System.Text.Encoding.ASCII.GetBytes(storedLength.ToString("000000")).CopyTo(this.preDataPDU, 1);
            // Only a full 32-byte HMAC-SHA256 is written. Any other length, including the 24-byte
            // placeholder from Compute, leaves bytes 7 to 30 zero, and isSignatureEmpty then
            // reports true.
            if ((_hmacsha256 != null) && (_hmacsha256.Length == 0x20))
            {
                // Keeps the first 16 bytes of the hash. Their Base64 form is always exactly 24
                // characters, 22 plus "==" padding, which fills the signature area exactly.
                byte[] dst = new byte[0x10];
                // Only the first 16 of the 32 hash bytes are kept. HashMatches later compares this
                // prefix against a freshly computed full hash.
                Array.Copy(_hmacsha256, dst, dst.Length);
                string s = Convert.ToBase64String(dst);
                // Copies exactly 24 bytes starting at offset 7, so the last byte written is byte
                // 30, the final byte of the header.
                Buffer.BlockCopy(System.Text.Encoding.ASCII.GetBytes(s), 0, this.preDataPDU, 7, 0x18);
            }
        }

        /// <summary>
        /// Parses the six length digits, which is payload length plus 24. Non-digit bytes make
        /// Convert.ToInt32 throw a FormatException.
        /// </summary>
        public int FileLength
        {
            get
            {
                // For example, the digits "001024" parse to 1024, which is the payload length 1000
                // plus 24. Six digits never exceed int range.
                return Convert.ToInt32(System.Text.Encoding.ASCII.GetString(this.preDataPDU, 1, 6));
            }
        }

        /// <summary>
        /// A zero at byte 7 means no signature was written, because a written signature starts with
        /// a Base64 character, which is never zero.
        /// </summary>
        public bool isSignatureEmpty
        {
            get
            {
                // Reads only byte 7. Any nonzero value there is taken as a signature, and the rest
                // of the area is decoded by Signature.
                return this.preDataPDU[7] == 0;
            }
        }

        /// <summary>
        /// Decodes the 24 signature characters back to the 16-byte hash prefix. Zero bytes in this
        /// area make the Base64 decode throw, so check isSignatureEmpty first.
        /// </summary>
        public byte[] Signature
        {
            get
            {
                // Base64 characters are single bytes in both ASCII and UTF-8, so decoding with
                // UTF8 reads the same text that was written with ASCII.
                return Convert.FromBase64String(System.Text.Encoding.UTF8.GetString(this.preDataPDU, 7, 0x18));
            }
        }

        public byte[] GetBytes()
        {
            // Returns the internal array without copying, so writing to the result changes this
            // header.
            return this.preDataPDU;
        }

        public int Length
        {
            get
            {
                // 31 for a header built from a length. For a wrapped array it is that array's
                // length, which may be larger.
                return this.preDataPDU.Length;
            }
        }
    }

    /// <summary>
    /// HMAC-SHA256 signing and checking for files that carry a PreDataPDU header.
    /// </summary>
    public class Signature
    {
        /// <summary>
        /// Writes destFile as the 31-byte header followed by an unchanged copy of sourceFile. The
        /// key is chosen as follows: both halves present gives the padded 32-character key, only
        /// the left half gives its ASCII bytes, and neither gives an unsigned header. Verify and
        /// VerifyXmlV2Lau must choose their key the same way for a signature to match.
        /// </summary>
        public static void Compute(string LAULeft, string LAURight, string sourceFile, string destFile)
        {
            // Opens the source read-only and lets other readers open it at the same time. A
            // missing file throws before destFile is created.
            using (System.IO.FileStream stream = new System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            {
                // FileMode.Create replaces any existing destFile. It is created only once the
                // source has opened.
                using (System.IO.FileStream destStream = new System.IO.FileStream(destFile, System.IO.FileMode.Create))
                {
                    byte[] hash;
                    // This branch must match the way Verify chooses its key: both halves non-empty
                    // means the padded key from GetKeyBytes.
                    if (!string.IsNullOrEmpty(LAULeft) && !string.IsNullOrEmpty(LAURight))
                    {
                        byte[] keyBytes = GetKeyBytes(LAULeft, LAURight);
                        using (System.Security.Cryptography.HMACSHA256 hmac = new System.Security.Cryptography.HMACSHA256(keyBytes))
                        {
                            // ComputeHash reads the source stream to its end, so the hash covers
                            // only the payload and never the header.
                            hash = hmac.ComputeHash(stream);
                            // Clear releases the HMAC instance, and the using block disposes it
                            // again when it closes.
                            hmac.Clear();
                        }
                    }
                    else if (!string.IsNullOrEmpty(LAULeft))
                    {
                        // The left half alone is used as raw ASCII with no padding, so "ABC" gives
                        // a 3-byte key, not the 16-character field GetKeyBytes would build.
                        byte[] bytes = System.Text.Encoding.ASCII.GetBytes(LAULeft);
                        using (System.Security.Cryptography.HMACSHA256 hmac = new System.Security.Cryptography.HMACSHA256(bytes))
                        {
                            hash = hmac.ComputeHash(stream);
                            hmac.Clear();
                        }
                    }
                    else
                    {
                        // A placeholder whose length is not 32, so PreDataPDU writes no signature.
                        hash = new byte[0x18];
                    }
                    // Rewinds the stream after hashing. Without this the copy loop below would
                    // read nothing and the output would hold only the header.
                    stream.Position = 0L;
                    // stream.Length is the payload length. PreDataPDU adds 24 to it, so a
                    // 5000-byte source gives the digits "005024" and a 5031-byte output file.
                    PreDataPDU pdu = new PreDataPDU(stream.Length, hash);
                    // The header is written first, so the payload copied below starts at byte 31
                    // of destFile.
                    destStream.Write(pdu.GetBytes(), 0, pdu.Length);
                    int count = 0;
                    // 16384-byte buffer. Files of any size are copied without loading them whole
                    // into memory.
                    byte[] buffer = new byte[0x4000];
                    // Copies in 16 KB blocks until Read returns 0. The last Write is called with a
                    // count of 0 and writes nothing.
                    do
                    {
                        count = stream.Read(buffer, 0, buffer.Length);
                        destStream.Write(buffer, 0, count);
                    }
                    while (count > 0);
                    // Explicit closes flush and release both files before the using blocks dispose
                    // them again, which has no further effect.
                    destStream.Close();
                    stream.Close();
                }
            }
        }

        /// <summary>
        /// With neither key half given, no hash is computed and the method returns true. storedHash
        /// is compared as a prefix by HashMatches.
        /// </summary>
        public static bool Verify(string LAULeft, string LAURight, byte[] storedHash, string sourceFile)
        {
            // Stays null when LAULeft is null or empty, whatever LAURight holds, and a null key
            // skips hashing altogether.
            byte[] keyBytes = null;
            if (!string.IsNullOrEmpty(LAULeft) && !string.IsNullOrEmpty(LAURight))
            {
                // The key is built the same way as in Compute, so a file signed there with both
                // halves needs the same two halves here.
                keyBytes = GetKeyBytes(LAULeft, LAURight);
            }
            else if (!string.IsNullOrEmpty(LAULeft))
            {
                keyBytes = System.Text.Encoding.ASCII.GetBytes(LAULeft);
            }
            if (keyBytes != null)
            {
                using (System.Security.Cryptography.HMACSHA256 hmac = new System.Security.Cryptography.HMACSHA256(keyBytes))
                {
                    // Hashes the whole file from its first byte. If sourceFile carries a
                    // PreDataPDU header, the header bytes are included in the hash, unlike in
                    // VerifyXmlV2Lau.
                    using (System.IO.FileStream stream = new System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
                    {
                        byte[] hash = hmac.ComputeHash(stream);
                        // storedHash may be the 16-byte prefix from PreDataPDU.Signature or a full
                        // 32-byte hash, and both are compared as a prefix of the computed hash.
                        if (!HashMatches(hash, storedHash))
                        {
                            return false;
                        }
                    }
                }
            }
            // Also reached when only LAURight is given, since no key is chosen in that case.
            return true;
        }

        /// <summary>
        /// Returns true whenever LAUKey is null or empty. A mismatch throws rather than returning
        /// false. A null or malformed b64Hash makes FromBase64String throw.
        /// </summary>
        public static bool VerifyFinLau(string LAUKey, string b64Hash, string sourceFile)
        {
            if (!string.IsNullOrEmpty(LAUKey))
            {
                // The key is the plain ASCII bytes of LAUKey, with no padding to 16 characters.
                byte[] keyBytes = System.Text.Encoding.ASCII.GetBytes(LAUKey);
                // Decoded before the file is opened, so malformed Base64 throws without touching
                // sourceFile.
                byte[] storedHash = Convert.FromBase64String(b64Hash);
                using (System.Security.Cryptography.HMACSHA256 hmac = new System.Security.Cryptography.HMACSHA256(keyBytes))
                {
                    using (System.IO.FileStream stream = new System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
                    {
                        // Hashes the entire file from its first byte, with no header skipped.
                        byte[] hash = hmac.ComputeHash(stream);
                        if (!HashMatches(hash, storedHash))
                        {
                            // A mismatch throws, so callers never see a false result from this
                            // method.
                            throw new Exception("signature not correct");
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Reading the header leaves the stream positioned just after it, so the HMAC covers only
        /// the payload. These are the same bytes Compute hashed.
        /// </summary>
        public static bool VerifyXmlV2Lau(string LAUKey, string sourceFile)
        {
            // Read-only, shared for reading, and disposed along with the reader when the using
            // blocks close.
            using (System.IO.FileStream stream = new System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            {
                using (System.IO.BinaryReader reader = new System.IO.BinaryReader(stream))
                {
                    byte[] header = new byte[0x1f];
                    // A file shorter than 31 bytes cannot hold a header.
                    if (reader.Read(header, 0, 0x1f) != 0x1f)
                    {
                        throw new Exception("header length too small");
                    }
                    // A wrong marker byte throws here, before any hash is computed.
                    PreDataPDU pdu = new PreDataPDU(header);
                    // A signed header is checked whether or not LAUKey is empty. The else branch
                    // runs only for an unsigned header.
                    if (!pdu.isSignatureEmpty)
                    {
                        // 16 bytes decoded from the header, the truncated hash that Compute
                        // stored.
                        byte[] storedHash = pdu.Signature;
                        // A null LAUKey with a signed header makes GetBytes throw before any hash
                        // is computed.
                        using (System.Security.Cryptography.HMACSHA256 hmac = new System.Security.Cryptography.HMACSHA256(System.Text.Encoding.ASCII.GetBytes(LAUKey)))
                        {
                            // The length digits in the header are not compared with the number of
                            // bytes actually hashed.
                            byte[] hash = hmac.ComputeHash(stream);
                            if (!HashMatches(hash, storedHash))
                            {
                                throw new Exception("signature not correct");
                            }
                        }
                    }
                    else if (!string.IsNullOrEmpty(LAUKey))
                    {
                        throw new Exception("signature not correct");
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Compares only the first storedHash.Length bytes of the computed hash, so the 16-byte
        /// prefix kept in the header can be checked against a full 32-byte HMAC-SHA256. A stored
        /// value under 16 bytes, longer than the hash, or null never matches. Differences are OR-ed
        /// over every byte with no early exit, so the loop runs the same number of steps wherever
        /// the first mismatch falls.
        /// </summary>
        private static bool HashMatches(byte[] hash, byte[] storedHash)
        {
            // The length check also keeps hash[index] in range in the loop. For example, a 16-byte
            // header signature against a 32-byte hash compares bytes 0 to 15, while a 33-byte
            // value fails here.
            if (storedHash == null || storedHash.Length < 0x10 || storedHash.Length > hash.Length)
            {
                return false;
            }
            int diff = 0;
            for (int index = 0; index < storedHash.Length; index++)
            {
                // A differing byte leaves at least one bit set in diff, and no step clears bits,
                // so a single mismatch anywhere makes the result false.
                diff |= hash[index] ^ storedHash[index];
            }
            return diff == 0;
        }

        /// <summary>
        /// Left-aligns each half in a 16-character field, so two short halves give a 32-byte key.
        /// For example, "ABC" and "DEF" give "ABC" plus 13 spaces, then "DEF" plus 13 spaces.
        /// Halves longer than 16 characters are not cut, so the key grows with them.
        /// </summary>
        public static byte[] GetKeyBytes(string LAULeft, string LAURight)
        {
            System.Text.StringBuilder builder = new System.Text.StringBuilder();
            // The minus sign in the format pads on the right. A null half formats as empty text,
            // giving 16 spaces for that field.
            builder.AppendFormat("{0,-16}{1,-16}", LAULeft, LAURight);
            // ASCII encoding turns each non-ASCII character into '?', so two halves that differ
            // only in such characters give the same key bytes.
            return System.Text.Encoding.ASCII.GetBytes(builder.ToString());
        }
    }
}
