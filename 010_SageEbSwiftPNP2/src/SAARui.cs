namespace Sage.Eb.SwiftPNP2 {
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class SessionStatus {
        
        private string messagePartnerField;
        
        private string creationTimeField;
        
        private int sessionNrField;
        
        private string inputFileField;
        
        private bool isSuccessField;
        
        private string errorCodeField;
        
        private string errorTextField;
        
        private SessionDirection sessionDirectionField;
        
        private bool sessionDirectionFieldSpecified;
        
        private int acceptedField;
        
        private bool acceptedFieldSpecified;
        
        private int rejectedField;
        
        private bool rejectedFieldSpecified;
        
        private int acceptedFromMessagePartnerField;
        
        private bool acceptedFromMessagePartnerFieldSpecified;
        
        private int rejectedFromMessagePartnerField;
        
        private bool rejectedFromMessagePartnerFieldSpecified;
        
        private int acceptedToMessagePartnerField;
        
        private bool acceptedToMessagePartnerFieldSpecified;
        
        private int rejectedToMessagePartnerField;
        
        private bool rejectedToMessagePartnerFieldSpecified;
        
        /// <remarks/>
        public string MessagePartner {
            get {
                return this.messagePartnerField;
            }
            set {
                this.messagePartnerField = value;
            }
        }
        
        /// <remarks/>
        public string CreationTime {
            get {
                return this.creationTimeField;
            }
            set {
                this.creationTimeField = value;
            }
        }
        
        /// <remarks/>
        public int SessionNr {
            get {
                return this.sessionNrField;
            }
            set {
                this.sessionNrField = value;
            }
        }
        
        /// <remarks/>
        public string InputFile {
            get {
                return this.inputFileField;
            }
            set {
                this.inputFileField = value;
            }
        }
        
        /// <remarks/>
        public bool IsSuccess {
            get {
                return this.isSuccessField;
            }
            set {
                this.isSuccessField = value;
            }
        }
        
        /// <remarks/>
        public string ErrorCode {
            get {
                return this.errorCodeField;
            }
            set {
                this.errorCodeField = value;
            }
        }
        
        /// <remarks/>
        public string ErrorText {
            get {
                return this.errorTextField;
            }
            set {
                this.errorTextField = value;
            }
        }
        
        /// <remarks/>
        public SessionDirection SessionDirection {
            get {
                return this.sessionDirectionField;
            }
            set {
                this.sessionDirectionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SessionDirectionSpecified {
            get {
                return this.sessionDirectionFieldSpecified;
            }
            set {
                this.sessionDirectionFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int Accepted {
            get {
                return this.acceptedField;
            }
            set {
                this.acceptedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AcceptedSpecified {
            get {
                return this.acceptedFieldSpecified;
            }
            set {
                this.acceptedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int Rejected {
            get {
                return this.rejectedField;
            }
            set {
                this.rejectedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool RejectedSpecified {
            get {
                return this.rejectedFieldSpecified;
            }
            set {
                this.rejectedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int AcceptedFromMessagePartner {
            get {
                return this.acceptedFromMessagePartnerField;
            }
            set {
                this.acceptedFromMessagePartnerField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AcceptedFromMessagePartnerSpecified {
            get {
                return this.acceptedFromMessagePartnerFieldSpecified;
            }
            set {
                this.acceptedFromMessagePartnerFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int RejectedFromMessagePartner {
            get {
                return this.rejectedFromMessagePartnerField;
            }
            set {
                this.rejectedFromMessagePartnerField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool RejectedFromMessagePartnerSpecified {
            get {
                return this.rejectedFromMessagePartnerFieldSpecified;
            }
            set {
                this.rejectedFromMessagePartnerFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int AcceptedToMessagePartner {
            get {
                return this.acceptedToMessagePartnerField;
            }
            set {
                this.acceptedToMessagePartnerField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool AcceptedToMessagePartnerSpecified {
            get {
                return this.acceptedToMessagePartnerFieldSpecified;
            }
            set {
                this.acceptedToMessagePartnerFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int RejectedToMessagePartner {
            get {
                return this.rejectedToMessagePartnerField;
            }
            set {
                this.rejectedToMessagePartnerField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool RejectedToMessagePartnerSpecified {
            get {
                return this.rejectedToMessagePartnerFieldSpecified;
            }
            set {
                this.rejectedToMessagePartnerFieldSpecified = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class MessageStatus {
        
        private string senderReferenceField;
        
        private int seqNrField;
        
        private bool seqNrFieldSpecified;
        
        private bool isSuccessField;
        
        private string errorCodeField;
        
        private string errorTextField;
        
        private SAAInfo sAAInfoField;
        
        /// <remarks/>
        public string SenderReference {
            get {
                return this.senderReferenceField;
            }
            set {
                this.senderReferenceField = value;
            }
        }
        
        /// <remarks/>
        public int SeqNr {
            get {
                return this.seqNrField;
            }
            set {
                this.seqNrField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SeqNrSpecified {
            get {
                return this.seqNrFieldSpecified;
            }
            set {
                this.seqNrFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public bool IsSuccess {
            get {
                return this.isSuccessField;
            }
            set {
                this.isSuccessField = value;
            }
        }
        
        /// <remarks/>
        public string ErrorCode {
            get {
                return this.errorCodeField;
            }
            set {
                this.errorCodeField = value;
            }
        }
        
        /// <remarks/>
        public string ErrorText {
            get {
                return this.errorTextField;
            }
            set {
                this.errorTextField = value;
            }
        }
        
        /// <remarks/>
        public SAAInfo SAAInfo {
            get {
                return this.sAAInfoField;
            }
            set {
                this.sAAInfoField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class SAAInfo {

        private string instanceNameField;

        private string userNameField;

        private string unitField;

        /// <remarks/>
        public string InstanceName {
            get {
                return this.instanceNameField;
            }
            set {
                this.instanceNameField = value;
            }
        }

        /// <remarks/>
        public string UserName {
            get {
                return this.userNameField;
            }
            set {
                this.userNameField = value;
            }
        }

        /// <remarks/>
        public string Unit {
            get {
                return this.unitField;
            }
            set {
                this.unitField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class DeliveryReport {
        
        private string senderReferenceField;
        
        private ReceiverDeliveryStatus receiverDeliveryStatusField;
        
        private AddressFullName originalInstanceAddresseeField;
        
        private ReportingApplication reportingApplicationField;
        
        private NetworkInfo networkInfoField;
        
        private SAAInfo sAAInfoField;
        
        private Intervention[] interventionsField;
        
        private bool isRelatedInstanceOriginalField;
        
        private AddressFullName relatedInstanceAddresseeField;
        
        private MessageCreator messageCreatorField;
        
        private bool isMessageModifiedField;
        
        private MessageFields messageFieldsField;
        
        private Message messageField;
        
        /// <remarks/>
        public string SenderReference {
            get {
                return this.senderReferenceField;
            }
            set {
                this.senderReferenceField = value;
            }
        }
        
        /// <remarks/>
        public ReceiverDeliveryStatus ReceiverDeliveryStatus {
            get {
                return this.receiverDeliveryStatusField;
            }
            set {
                this.receiverDeliveryStatusField = value;
            }
        }
        
        /// <remarks/>
        public AddressFullName OriginalInstanceAddressee {
            get {
                return this.originalInstanceAddresseeField;
            }
            set {
                this.originalInstanceAddresseeField = value;
            }
        }
        
        /// <remarks/>
        public ReportingApplication ReportingApplication {
            get {
                return this.reportingApplicationField;
            }
            set {
                this.reportingApplicationField = value;
            }
        }
        
        /// <remarks/>
        public NetworkInfo NetworkInfo {
            get {
                return this.networkInfoField;
            }
            set {
                this.networkInfoField = value;
            }
        }
        
        /// <remarks/>
        public SAAInfo SAAInfo {
            get {
                return this.sAAInfoField;
            }
            set {
                this.sAAInfoField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public Intervention[] Interventions {
            get {
                return this.interventionsField;
            }
            set {
                this.interventionsField = value;
            }
        }
        
        /// <remarks/>
        public bool IsRelatedInstanceOriginal {
            get {
                return this.isRelatedInstanceOriginalField;
            }
            set {
                this.isRelatedInstanceOriginalField = value;
            }
        }
        
        /// <remarks/>
        public AddressFullName RelatedInstanceAddressee {
            get {
                return this.relatedInstanceAddresseeField;
            }
            set {
                this.relatedInstanceAddresseeField = value;
            }
        }
        
        /// <remarks/>
        public MessageCreator MessageCreator {
            get {
                return this.messageCreatorField;
            }
            set {
                this.messageCreatorField = value;
            }
        }
        
        /// <remarks/>
        public bool IsMessageModified {
            get {
                return this.isMessageModifiedField;
            }
            set {
                this.isMessageModifiedField = value;
            }
        }
        
        /// <remarks/>
        public MessageFields MessageFields {
            get {
                return this.messageFieldsField;
            }
            set {
                this.messageFieldsField = value;
            }
        }
        
        /// <remarks/>
        public Message Message {
            get {
                return this.messageField;
            }
            set {
                this.messageField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class NetworkInfo {
        
        private Priority priorityField;
        
        private bool priorityFieldSpecified;
        
        private bool isPossibleDuplicateField;
        
        private bool isPossibleDuplicateFieldSpecified;
        
        private PDEPDM duplicateHistoryField;
        
        private bool isNotificationRequestedField;
        
        private bool isNotificationRequestedFieldSpecified;
        
        private string serviceField;
        
        private Network networkField;
        
        private bool networkFieldSpecified;
        
        private int sessionNrField;
        
        private bool sessionNrFieldSpecified;
        
        private int seqNrField;
        
        private bool seqNrFieldSpecified;
        
        private object itemField;
        
        /// <remarks/>
        public Priority Priority {
            get {
                return this.priorityField;
            }
            set {
                this.priorityField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool PrioritySpecified {
            get {
                return this.priorityFieldSpecified;
            }
            set {
                this.priorityFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public bool IsPossibleDuplicate {
            get {
                return this.isPossibleDuplicateField;
            }
            set {
                this.isPossibleDuplicateField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsPossibleDuplicateSpecified {
            get {
                return this.isPossibleDuplicateFieldSpecified;
            }
            set {
                this.isPossibleDuplicateFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public PDEPDM DuplicateHistory {
            get {
                return this.duplicateHistoryField;
            }
            set {
                this.duplicateHistoryField = value;
            }
        }
        
        /// <remarks/>
        public bool IsNotificationRequested {
            get {
                return this.isNotificationRequestedField;
            }
            set {
                this.isNotificationRequestedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsNotificationRequestedSpecified {
            get {
                return this.isNotificationRequestedFieldSpecified;
            }
            set {
                this.isNotificationRequestedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public string Service {
            get {
                return this.serviceField;
            }
            set {
                this.serviceField = value;
            }
        }
        
        /// <remarks/>
        public Network Network {
            get {
                return this.networkField;
            }
            set {
                this.networkField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool NetworkSpecified {
            get {
                return this.networkFieldSpecified;
            }
            set {
                this.networkFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int SessionNr {
            get {
                return this.sessionNrField;
            }
            set {
                this.sessionNrField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SessionNrSpecified {
            get {
                return this.sessionNrFieldSpecified;
            }
            set {
                this.sessionNrFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public int SeqNr {
            get {
                return this.seqNrField;
            }
            set {
                this.seqNrField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SeqNrSpecified {
            get {
                return this.seqNrFieldSpecified;
            }
            set {
                this.seqNrFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("FINNetworkInfo", typeof(FINNetworkInfo))]
        [System.Xml.Serialization.XmlElementAttribute("SWIFTNetNetworkInfo", typeof(SWIFTNetNetworkInfo))]
        public object Item {
            get {
                return this.itemField;
            }
            set {
                this.itemField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class PDEPDM {
        
        private string[] itemsField;
        
        private ItemsChoiceType[] itemsElementNameField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("PDE", typeof(string))]
        [System.Xml.Serialization.XmlElementAttribute("PDM", typeof(string))]
        [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemsElementName")]
        public string[] Items {
            get {
                return this.itemsField;
            }
            set {
                this.itemsField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("ItemsElementName")]
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public ItemsChoiceType[] ItemsElementName {
            get {
                return this.itemsElementNameField;
            }
            set {
                this.itemsElementNameField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class FINNetworkInfo {
        
        private string userPriorityField;
        
        private string copyServiceField;
        
        private string messageSyntaxVersionField;
        
        private bool isRetrievedField;
        
        private bool isRetrievedFieldSpecified;
        
        private string releaseInfoField;
        
        private string validationIdentifierField;
        
        private string correspondentInputReferenceField;
        
        private string correspondentInputTimeField;
        
        private string localOutputTimeField;
        
        private string systemOriginatedField;
        
        private string delayedMessageField;
        
        private string fINUserHeaderField;
        
        /// <remarks/>
        public string UserPriority {
            get {
                return this.userPriorityField;
            }
            set {
                this.userPriorityField = value;
            }
        }
        
        /// <remarks/>
        public string CopyService {
            get {
                return this.copyServiceField;
            }
            set {
                this.copyServiceField = value;
            }
        }
        
        /// <remarks/>
        public string MessageSyntaxVersion {
            get {
                return this.messageSyntaxVersionField;
            }
            set {
                this.messageSyntaxVersionField = value;
            }
        }
        
        /// <remarks/>
        public bool IsRetrieved {
            get {
                return this.isRetrievedField;
            }
            set {
                this.isRetrievedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsRetrievedSpecified {
            get {
                return this.isRetrievedFieldSpecified;
            }
            set {
                this.isRetrievedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public string ReleaseInfo {
            get {
                return this.releaseInfoField;
            }
            set {
                this.releaseInfoField = value;
            }
        }
        
        /// <remarks/>
        public string ValidationIdentifier {
            get {
                return this.validationIdentifierField;
            }
            set {
                this.validationIdentifierField = value;
            }
        }
        
        /// <remarks/>
        public string CorrespondentInputReference {
            get {
                return this.correspondentInputReferenceField;
            }
            set {
                this.correspondentInputReferenceField = value;
            }
        }
        
        /// <remarks/>
        public string CorrespondentInputTime {
            get {
                return this.correspondentInputTimeField;
            }
            set {
                this.correspondentInputTimeField = value;
            }
        }
        
        /// <remarks/>
        public string LocalOutputTime {
            get {
                return this.localOutputTimeField;
            }
            set {
                this.localOutputTimeField = value;
            }
        }
        
        /// <remarks/>
        public string SystemOriginated {
            get {
                return this.systemOriginatedField;
            }
            set {
                this.systemOriginatedField = value;
            }
        }
        
        /// <remarks/>
        public string DelayedMessage {
            get {
                return this.delayedMessageField;
            }
            set {
                this.delayedMessageField = value;
            }
        }
        
        /// <remarks/>
        public string FINUserHeader {
            get {
                return this.fINUserHeaderField;
            }
            set {
                this.fINUserHeaderField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class SWIFTNetNetworkInfo {
        
        private string requestTypeField;
        
        private string sWIFTRefField;
        
        private string sNLRefField;
        
        private string referenceField;
        
        private string sNLEndPointField;
        
        private string snFQueueNameField;
        
        private string snFInputTimeField;
        
        private string snFDeliveryTimeField;
        
        private string creationTimeField;
        
        private object validationDescriptorField;
        
        private string responseResponderDNField;
        
        private string responseSWIFTRefField;
        
        private string responseSNLRefField;
        
        private string responseReferenceField;
        
        private bool isPossibleDuplicateResponseField;
        
        private bool isPossibleDuplicateResponseFieldSpecified;
        
        private object responseValidationDescriptorField;
        
        private PayloadAttribute[] payloadAttributesField;
        
        private PayloadAttribute[] responsePayloadAttributesField;
        
        private bool isCopyRequestedField;
        
        private bool isCopyRequestedFieldSpecified;
        
        private bool isAuthNotificationRequestedField;
        
        private bool isAuthNotificationRequestedFieldSpecified;
        
        private object copyInfoField;
        
        private string transferRefField;
        
        private string storedTransferRefField;
        
        private string origSnfRefField;
        
        private string transferDescriptionField;
        
        private string transferInfoField;
        
        private string fileDescriptionField;
        
        private string fileInfoField;

        private object headerInfoField;

        private string notificationResponderDNField;

        private string notificationRequestTypeField;

        private string fileStartTimeField;

        private string fileEndTimeField;

        private string overdueWarningTimeField;

        private int overdueWarningDelayField;

        private bool overdueWarningDelayFieldSpecified;

        private string[] recipientListField;

        private string[] thirdPartyListField;

        private bool isRecipientListPublicField;

        private bool isRecipientListPublicFieldSpecified;

        private DistributionInfo distributionInfoField;
        
        /// <remarks/>
        public string RequestType {
            get {
                return this.requestTypeField;
            }
            set {
                this.requestTypeField = value;
            }
        }
        
        /// <remarks/>
        public string SWIFTRef {
            get {
                return this.sWIFTRefField;
            }
            set {
                this.sWIFTRefField = value;
            }
        }
        
        /// <remarks/>
        public string SNLRef {
            get {
                return this.sNLRefField;
            }
            set {
                this.sNLRefField = value;
            }
        }
        
        /// <remarks/>
        public string Reference {
            get {
                return this.referenceField;
            }
            set {
                this.referenceField = value;
            }
        }
        
        /// <remarks/>
        public string SNLEndPoint {
            get {
                return this.sNLEndPointField;
            }
            set {
                this.sNLEndPointField = value;
            }
        }
        
        /// <remarks/>
        public string SnFQueueName {
            get {
                return this.snFQueueNameField;
            }
            set {
                this.snFQueueNameField = value;
            }
        }
        
        /// <remarks/>
        public string SnFInputTime {
            get {
                return this.snFInputTimeField;
            }
            set {
                this.snFInputTimeField = value;
            }
        }
        
        /// <remarks/>
        public string SnFDeliveryTime {
            get {
                return this.snFDeliveryTimeField;
            }
            set {
                this.snFDeliveryTimeField = value;
            }
        }
        
        /// <remarks/>
        public string CreationTime {
            get {
                return this.creationTimeField;
            }
            set {
                this.creationTimeField = value;
            }
        }
        
        /// <remarks/>
        public object ValidationDescriptor {
            get {
                return this.validationDescriptorField;
            }
            set {
                this.validationDescriptorField = value;
            }
        }
        
        /// <remarks/>
        public string ResponseResponderDN {
            get {
                return this.responseResponderDNField;
            }
            set {
                this.responseResponderDNField = value;
            }
        }
        
        /// <remarks/>
        public string ResponseSWIFTRef {
            get {
                return this.responseSWIFTRefField;
            }
            set {
                this.responseSWIFTRefField = value;
            }
        }
        
        /// <remarks/>
        public string ResponseSNLRef {
            get {
                return this.responseSNLRefField;
            }
            set {
                this.responseSNLRefField = value;
            }
        }
        
        /// <remarks/>
        public string ResponseReference {
            get {
                return this.responseReferenceField;
            }
            set {
                this.responseReferenceField = value;
            }
        }
        
        /// <remarks/>
        public bool IsPossibleDuplicateResponse {
            get {
                return this.isPossibleDuplicateResponseField;
            }
            set {
                this.isPossibleDuplicateResponseField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsPossibleDuplicateResponseSpecified {
            get {
                return this.isPossibleDuplicateResponseFieldSpecified;
            }
            set {
                this.isPossibleDuplicateResponseFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public object ResponseValidationDescriptor {
            get {
                return this.responseValidationDescriptorField;
            }
            set {
                this.responseValidationDescriptorField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public PayloadAttribute[] PayloadAttributes {
            get {
                return this.payloadAttributesField;
            }
            set {
                this.payloadAttributesField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public PayloadAttribute[] ResponsePayloadAttributes {
            get {
                return this.responsePayloadAttributesField;
            }
            set {
                this.responsePayloadAttributesField = value;
            }
        }
        
        /// <remarks/>
        public bool IsCopyRequested {
            get {
                return this.isCopyRequestedField;
            }
            set {
                this.isCopyRequestedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsCopyRequestedSpecified {
            get {
                return this.isCopyRequestedFieldSpecified;
            }
            set {
                this.isCopyRequestedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public bool IsAuthNotificationRequested {
            get {
                return this.isAuthNotificationRequestedField;
            }
            set {
                this.isAuthNotificationRequestedField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsAuthNotificationRequestedSpecified {
            get {
                return this.isAuthNotificationRequestedFieldSpecified;
            }
            set {
                this.isAuthNotificationRequestedFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public object CopyInfo {
            get {
                return this.copyInfoField;
            }
            set {
                this.copyInfoField = value;
            }
        }
        
        /// <remarks/>
        public string TransferRef {
            get {
                return this.transferRefField;
            }
            set {
                this.transferRefField = value;
            }
        }
        
        /// <remarks/>
        public string StoredTransferRef {
            get {
                return this.storedTransferRefField;
            }
            set {
                this.storedTransferRefField = value;
            }
        }
        
        /// <remarks/>
        public string OrigSnfRef {
            get {
                return this.origSnfRefField;
            }
            set {
                this.origSnfRefField = value;
            }
        }
        
        /// <remarks/>
        public string TransferDescription {
            get {
                return this.transferDescriptionField;
            }
            set {
                this.transferDescriptionField = value;
            }
        }
        
        /// <remarks/>
        public string TransferInfo {
            get {
                return this.transferInfoField;
            }
            set {
                this.transferInfoField = value;
            }
        }
        
        /// <remarks/>
        public string FileDescription {
            get {
                return this.fileDescriptionField;
            }
            set {
                this.fileDescriptionField = value;
            }
        }
        
        /// <remarks/>
        public string FileInfo {
            get {
                return this.fileInfoField;
            }
            set {
                this.fileInfoField = value;
            }
        }
        
        /// <remarks/>
        public object HeaderInfo {
            get {
                return this.headerInfoField;
            }
            set {
                this.headerInfoField = value;
            }
        }
        
        /// <remarks/>
        public string NotificationResponderDN {
            get {
                return this.notificationResponderDNField;
            }
            set {
                this.notificationResponderDNField = value;
            }
        }
        
        /// <remarks/>
        public string NotificationRequestType {
            get {
                return this.notificationRequestTypeField;
            }
            set {
                this.notificationRequestTypeField = value;
            }
        }
        
        /// <remarks/>
        public string FileStartTime {
            get {
                return this.fileStartTimeField;
            }
            set {
                this.fileStartTimeField = value;
            }
        }
        
        /// <remarks/>
        public string FileEndTime {
            get {
                return this.fileEndTimeField;
            }
            set {
                this.fileEndTimeField = value;
            }
        }
        
        /// <remarks/>
        public string OverdueWarningTime {
            get {
                return this.overdueWarningTimeField;
            }
            set {
                this.overdueWarningTimeField = value;
            }
        }
        
        /// <remarks/>
        public int OverdueWarningDelay {
            get {
                return this.overdueWarningDelayField;
            }
            set {
                this.overdueWarningDelayField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool OverdueWarningDelaySpecified {
            get {
                return this.overdueWarningDelayFieldSpecified;
            }
            set {
                this.overdueWarningDelayFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute("RecipientDN", IsNullable=false)]
        public string[] RecipientList {
            get {
                return this.recipientListField;
            }
            set {
                this.recipientListField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute("ThirdPartyDN", IsNullable=false)]
        public string[] ThirdPartyList {
            get {
                return this.thirdPartyListField;
            }
            set {
                this.thirdPartyListField = value;
            }
        }
        
        /// <remarks/>
        public bool IsRecipientListPublic {
            get {
                return this.isRecipientListPublicField;
            }
            set {
                this.isRecipientListPublicField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool IsRecipientListPublicSpecified {
            get {
                return this.isRecipientListPublicFieldSpecified;
            }
            set {
                this.isRecipientListPublicFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public DistributionInfo DistributionInfo {
            get {
                return this.distributionInfoField;
            }
            set {
                this.distributionInfoField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class PayloadAttribute {
        
        private string nameField;
        
        private string valueField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(DataType="NCName")]
        public string Name {
            get {
                return this.nameField;
            }
            set {
                this.nameField = value;
            }
        }
        
        /// <remarks/>
        public string Value {
            get {
                return this.valueField;
            }
            set {
                this.valueField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class DistributionInfo {
        
        private string[] recipientDNListField;
        
        private string origSnFRefField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute("RecipientDN", IsNullable=false)]
        public string[] RecipientDNList {
            get {
                return this.recipientDNListField;
            }
            set {
                this.recipientDNListField = value;
            }
        }
        
        /// <remarks/>
        public string OrigSnFRef {
            get {
                return this.origSnFRefField;
            }
            set {
                this.origSnFRefField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class Intervention {
        
        private IntvCategory intvCategoryField;
        
        private string creationTimeField;
        
        private string operatorOriginField;
        
        private object contentsField;
        
        /// <remarks/>
        public IntvCategory IntvCategory {
            get {
                return this.intvCategoryField;
            }
            set {
                this.intvCategoryField = value;
            }
        }
        
        /// <remarks/>
        public string CreationTime {
            get {
                return this.creationTimeField;
            }
            set {
                this.creationTimeField = value;
            }
        }
        
        /// <remarks/>
        public string OperatorOrigin {
            get {
                return this.operatorOriginField;
            }
            set {
                this.operatorOriginField = value;
            }
        }
        
        /// <remarks/>
        public object Contents {
            get {
                return this.contentsField;
            }
            set {
                this.contentsField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    public class Message {
        
        private string senderReferenceField;
        
        private string messageIdentifierField;
        
        private string formatField;
        
        private SubFormat subFormatField;
        
        private bool subFormatFieldSpecified;
        
        private AddressInfo senderField;
        
        private AddressInfo receiverField;
        
        private InterfaceInfo interfaceInfoField;
        
        private NetworkInfo networkInfoField;
        
        private SecurityInfo securityInfoField;
        
        private SAAInfo sAAInfoField;
        
        private string fileLogicalNameField;
        
        /// <remarks/>
        public string SenderReference {
            get {
                return this.senderReferenceField;
            }
            set {
                this.senderReferenceField = value;
            }
        }
        
        /// <remarks/>
        public string MessageIdentifier {
            get {
                return this.messageIdentifierField;
            }
            set {
                this.messageIdentifierField = value;
            }
        }
        
        /// <remarks/>
        public string Format {
            get {
                return this.formatField;
            }
            set {
                this.formatField = value;
            }
        }
        
        /// <remarks/>
        public SubFormat SubFormat {
            get {
                return this.subFormatField;
            }
            set {
                this.subFormatField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool SubFormatSpecified {
            get {
                return this.subFormatFieldSpecified;
            }
            set {
                this.subFormatFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        public AddressInfo Sender {
            get {
                return this.senderField;
            }
            set {
                this.senderField = value;
            }
        }
        
        /// <remarks/>
        public AddressInfo Receiver {
            get {
                return this.receiverField;
            }
            set {
                this.receiverField = value;
            }
        }
        
        /// <remarks/>
        public InterfaceInfo InterfaceInfo {
            get {
                return this.interfaceInfoField;
            }
            set {
                this.interfaceInfoField = value;
            }
        }
        
        /// <remarks/>
        public NetworkInfo NetworkInfo {
            get {
                return this.networkInfoField;
            }
            set {
                this.networkInfoField = value;
            }
        }
        
        /// <remarks/>
        public SecurityInfo SecurityInfo {
            get {
                return this.securityInfoField;
            }
            set {
                this.securityInfoField = value;
            }
        }
        
        /// <remarks/>
        public SAAInfo SAAInfo {
            get {
                return this.sAAInfoField;
            }
            set {
                this.sAAInfoField = value;
            }
        }
        
        /// <remarks/>
        public string FileLogicalName {
            get {
                return this.fileLogicalNameField;
            }
            set {
                this.fileLogicalNameField = value;
            }
        }
    }
}
