namespace Sage.Eb.SwiftPNP2 {
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:swift:saa:xsd:saa.2.0")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="urn:swift:saa:xsd:saa.2.0", IsNullable=false)]
    public class DataPDU {
        
        private string revisionField;
        
        private Header headerField;
        
        private string bodyField;
        
        /// <remarks/>
        public string Revision {
            get {
                return this.revisionField;
            }
            set {
                this.revisionField = value;
            }
        }
        
        /// <remarks/>
        public Header Header {
            get {
                return this.headerField;
            }
            set {
                this.headerField = value;
            }
        }
        
        /// <remarks/>
        public string Body {
            get {
                return this.bodyField;
            }
            set {
                this.bodyField = value;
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
    public class Header {
        
        private object itemField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("DeliveryNotification", typeof(DeliveryNotification))]
        [System.Xml.Serialization.XmlElementAttribute("DeliveryReport", typeof(DeliveryReport))]
        [System.Xml.Serialization.XmlElementAttribute("HistoryReport", typeof(HistoryReport))]
        [System.Xml.Serialization.XmlElementAttribute("Message", typeof(Message))]
        [System.Xml.Serialization.XmlElementAttribute("MessageStatus", typeof(MessageStatus))]
        [System.Xml.Serialization.XmlElementAttribute("TransmissionReport", typeof(TransmissionReport))]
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
    public class DeliveryNotification {
        
        private string senderReferenceField;
        
        private string messageIdentifierField;
        
        private AddressInfo receiverField;
        
        private ReceiverDeliveryStatus receiverDeliveryStatusField;
        
        private InterfaceInfo interfaceInfoField;
        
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
        public AddressInfo Receiver {
            get {
                return this.receiverField;
            }
            set {
                this.receiverField = value;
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
        public InterfaceInfo InterfaceInfo {
            get {
                return this.interfaceInfoField;
            }
            set {
                this.interfaceInfoField = value;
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
    public class AddressInfo {
        
        private string itemField;
        
        private ItemChoiceType itemElementNameField;
        
        private AddressFullName fullNameField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("BIC12", typeof(string))]
        [System.Xml.Serialization.XmlElementAttribute("DN", typeof(string))]
        [System.Xml.Serialization.XmlElementAttribute("Nickname", typeof(string))]
        [System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")]
        public string Item {
            get {
                return this.itemField;
            }
            set {
                this.itemField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public ItemChoiceType ItemElementName {
            get {
                return this.itemElementNameField;
            }
            set {
                this.itemElementNameField = value;
            }
        }
        
        /// <remarks/>
        public AddressFullName FullName {
            get {
                return this.fullNameField;
            }
            set {
                this.fullNameField = value;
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
    public class AddressFullName {
        
        private string x1Field;
        
        private string x2Field;
        
        private string x3Field;
        
        private string x4Field;
        
        private string financialInstitutionField;
        
        private string branchInformationField;
        
        private string cityNameField;
        
        private string locationField;
        
        private string countryCodeField;
        
        /// <remarks/>
        public string X1 {
            get {
                return this.x1Field;
            }
            set {
                this.x1Field = value;
            }
        }
        
        /// <remarks/>
        public string X2 {
            get {
                return this.x2Field;
            }
            set {
                this.x2Field = value;
            }
        }
        
        /// <remarks/>
        public string X3 {
            get {
                return this.x3Field;
            }
            set {
                this.x3Field = value;
            }
        }
        
        /// <remarks/>
        public string X4 {
            get {
                return this.x4Field;
            }
            set {
                this.x4Field = value;
            }
        }
        
        /// <remarks/>
        public string FinancialInstitution {
            get {
                return this.financialInstitutionField;
            }
            set {
                this.financialInstitutionField = value;
            }
        }
        
        /// <remarks/>
        public string BranchInformation {
            get {
                return this.branchInformationField;
            }
            set {
                this.branchInformationField = value;
            }
        }
        
        /// <remarks/>
        public string CityName {
            get {
                return this.cityNameField;
            }
            set {
                this.cityNameField = value;
            }
        }
        
        /// <remarks/>
        public string Location {
            get {
                return this.locationField;
            }
            set {
                this.locationField = value;
            }
        }
        
        /// <remarks/>
        public string CountryCode {
            get {
                return this.countryCodeField;
            }
            set {
                this.countryCodeField = value;
            }
        }
    }
}
