// SignatureProtocol is another version's name of Protocol: its callers use Protocol.
global using SignatureProtocol = CalneZo.Protocol;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CalneZo
{
    /// <summary>
    /// No member has an explicit value, so they number 0 to 6 in declaration order and inserting
    /// one shifts every later number; with no EnumMember attributes the JSON text is the member
    /// name itself, lowercase as written.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum StatusOrderState
    {
        added,      //accepted for processing by transaction manager
        prepared,   //signature(s) prepared/finalized
        archived,   //order archived, use GoMan for further exploitation
        signed,     //order is signed
        antifraud,  //returned by antifraud module
        allrefused, //all the transactions are refused by bank
        allrejected,//all the transactions are rejected by bank
    }

    /// <summary>
    /// Values 0, 2, 4 and 8 are fixed explicitly; nolimit is 0 and so is what an unset field of
    /// this type holds.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum RuleModifier
    {
        nolimit = 0,
        between = 2,
        less = 4,
        greater = 8
    }
    /// <summary>
    /// There is no zero member, so default(RuleType) is 0, which matches no name and is written to
    /// JSON as a number by StringEnumConverter.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum RuleType
    {
        paraph = 1,
        bank = 2
    }

    /// <summary>
    /// Each EnumMember value repeats its member name, so the JSON text equals what the names alone
    /// would give; the attributes keep that text fixed if a member is renamed.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SuperVisionType
    {
        [EnumMember(Value = "Com")]
        Com = 0,

        [EnumMember(Value = "Sign")]
        Sign = 1,

    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum urlcallbackmode
    {
        [EnumMember(Value = "indirectresult")]
        indirectresult = 0,

        [EnumMember(Value = "redirectresult")]
        redirectresult = 1,

    }

    /// <summary>
    /// No member has the number 2: SignArv jumps from 1 to 3, so stored numbers must match these
    /// explicit values rather than positions.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum paraphState
    {
        [EnumMember(Value = "SignInf")]
        SignInf = 0,

        [EnumMember(Value = "SignSup")]
        SignSup = 1,

        [EnumMember(Value = "SignArv")]
        SignArv = 3,

        [EnumMember(Value = "Sign")]
        Sign = 4

    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum exportformat
    {
        [EnumMember(Value = "Default")]
        Default = 0,

        [EnumMember(Value = "Pdf")]
        Pdf = 1
    }

    /// <summary>
    /// Default is 0 and the other members carry fixed, non-sequential numbers that any numeric
    /// store or cast depends on; JSON uses only the short names.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum lcode
    {
        [EnumMember(Value = "Default")]
        Default = 0,

        [EnumMember(Value = "Fr")]
        Fr = 1036,

        [EnumMember(Value = "Us")]
        Us = 1033,

        [EnumMember(Value = "Sp")]
        Sp = 1034

    }

    /// <summary>
    /// Each non-zero value is a separate power of two, from 128 (2^7) up to 8192 (2^13), while the
    /// JSON text uses dotted names such as "TLS1.2" that differ from the member names.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SecChannel
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "TLS1.0")]
        Tls10 = 128,

        [EnumMember(Value = "TLS1.1")]
        Tls11 = 512,

        [EnumMember(Value = "TLS1.2")]
        Tls12 = 2048,

        [EnumMember(Value = "TLS1.3")]
        Tls13 = 8192
    }

    /// <summary>
    /// None is 0, so an unset field serializes as "None".
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum TrnProtocol
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Tweb")]
        Tweb = 1,

        [EnumMember(Value = "Aweb")]
        Aweb = 2
    }

    //SIGNATURE
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureType
    {
        /// <summary>
        /// Not every value is a single bit: Password is 5 (4 | 1) and Ebics is 11 (8 | 2 | 1), so a
        /// bitwise test for Dsig or Pkcs7 is also true for those.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = 1,

        [EnumMember(Value = "Smime")]
        Smime = 2,

        [EnumMember(Value = "Dsig")]
        Dsig = 4,

        [EnumMember(Value = "Password")]
        Password = 5,

        [EnumMember(Value = "Dsms")]
        Dsms = 8,

        [EnumMember(Value = "Ebics")]
        Ebics = 11,

        [EnumMember(Value = "Gpg")]
        Gpg = 32,

        [EnumMember(Value = "GpgMime")]
        GpgMime = 128,

        /// <summary>
        /// 0x200 is 512, the next bit after GpgMime's 128 with 256 left out.
        /// </summary>
        [EnumMember(Value = "Script")]
        Script = 0x200,

        /// <summary>
        /// -1 has all 32 bits set, so All &amp; x equals x for any member.
        /// </summary>
        [EnumMember(Value = "All")]
        All = -1
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureSecurityProtocol
    {
        /// <summary>
        /// Same names as SignatureType but different numbers, for example Pkcs7 is 2 here and 1
        /// there, so converting between the two enums needs the name, not the number.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = 2,

        [EnumMember(Value = "Smime")]
        Smime = 3,

        [EnumMember(Value = "Password")]
        Password = 4,

        [EnumMember(Value = "Ebics")]
        Ebics = 6,

        [EnumMember(Value = "Cadesbes")]
        Cadesbes = 7
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureEnvelop
    {
        /// <summary>
        /// Every member here equals its SignatureType namesake numerically, Pkcs7 by literal and
        /// the rest by cast, so a SignatureType cast to this enum keeps its name; Password (5) and
        /// Ebics (11) have no counterpart and become unnamed values.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = 1,

        [EnumMember(Value = "Smime")]
        Smime = (int)SignatureType.Smime,

        [EnumMember(Value = "Dsig")]
        Dsig = (int)SignatureType.Dsig,

        [EnumMember(Value = "Dsms")]
        Dsms = (int)SignatureType.Dsms,

        [EnumMember(Value = "Gpg")]
        Gpg = (int)SignatureType.Gpg,

        [EnumMember(Value = "GpgMime")]
        GpgMime = (int)SignatureType.GpgMime,

        [EnumMember(Value = "Script")]
        Script = (int)SignatureType.Script
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureInternal
    {
        /// <summary>
        /// Pkcs7 is 3 and Smime 4 here, numbers SignatureReal copies; they differ from the
        /// SignatureType and SignatureSecurityProtocol numbers for the same names.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = 3,

        [EnumMember(Value = "Smime")]
        Smime = 4,

        [EnumMember(Value = "Password")]
        Password = 5
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureReal
    {
        /// <summary>
        /// Values come from two different enums, so this enum's Pkcs7 (3) has no name in
        /// SignatureType, its Smime (4) equals SignatureType.Dsig, and only Ebics (11) keeps its
        /// name when cast to SignatureType.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,
        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = (int)SignatureInternal.Pkcs7,

        [EnumMember(Value = "Smime")]
        Smime = (int)SignatureInternal.Smime,

        [EnumMember(Value = "Ebics")]
        Ebics = (int)SignatureType.Ebics
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum SignatureSealAgo
    {
        [EnumMember(Value = "")]
        NotApplicable = -1,

        /// <summary>
        /// None is written to JSON as "Default", so readers and writers use that text rather than
        /// the member name.
        /// </summary>
        [EnumMember(Value = "Default")]
        None = 0,

        /// <summary>
        /// The algorithms take consecutive values 1 to 7, with upper-case JSON text such as
        /// "SHA256" even where the member is Sha256.
        /// </summary>
        [EnumMember(Value = "MD2")]
        MD2 = 1,

        [EnumMember(Value = "MD4")]
        MD4 = 2,

        [EnumMember(Value = "MD5")]
        MD5 = 3,

        [EnumMember(Value = "SHA1")]
        Sha1 = 4,

        [EnumMember(Value = "SHA256")]
        Sha256 = 5,

        [EnumMember(Value = "SHA384")]
        Sha384 = 6,

        [EnumMember(Value = "SHA512")]
        Sha512 = 7,
    }

    //SECURITY
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SecretDataType
    {
        /// <summary>
        /// Values 0 to 2 are explicit; None (0) is what an unset field holds.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "ClearTxt")]
        ClearTxt = 1,

        [EnumMember(Value = "CipherTxt")]
        CipherTxt = 2
    }

    //FTP
    [JsonConverter(typeof(StringEnumConverter))]
    public enum SftpAuth
    {
        /// <summary>
        /// PasswordKeyFile is 5, the bitwise OR of Password (1) and KeyFile (4), so a bit test for
        /// either also matches it; an unnamed combination such as 3 serializes as a number.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,
        [EnumMember(Value = "Password")]
        Password = 1,
        [EnumMember(Value = "X509")]
        X509 = 2,
        [EnumMember(Value = "KeyFile")]
        KeyFile = 4,
        [EnumMember(Value = "PasswordKeyFile")]
        PasswordKeyFile = 5
    }

    //PROTOCOL
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Protocol
    {
        /// <summary>
        /// Every value except None and All is a distinct power of two, from PeSITD = 2 (2^1) to
        /// Padef = 1073741824 (2^30), so members can be OR-ed into a mask; declaration order does
        /// not follow the numbers.
        /// </summary>
        [EnumMember(Value = "None")]
        None = 0,
        [EnumMember(Value = "Ebics")]
        Ebics = 268435456,
        [EnumMember(Value = "Swift")]
        Swift = 67108864,
        [EnumMember(Value = "PeSITD")]
        PeSITD = 2,
        [EnumMember(Value = "PeSITE")]
        PeSITE = 4,
        [EnumMember(Value = "Ftp")]
        Ftp = 128,
        [EnumMember(Value = "Sftp")]
        Sftp = 536870912,
        [EnumMember(Value = "Soap")]
        Soap = 33554432,
        [EnumMember(Value = "X400")]
        X400 = 262144,
        [EnumMember(Value = "OFtp")]
        OFtp = 16777216,
        [EnumMember(Value = "Mom")]
        Mom = 524288,
        [EnumMember(Value = "As2")]
        As2 = 134217728,
        [EnumMember(Value = "Http")]
        Http = 131072,
        [EnumMember(Value = "Email")]
        Email = 256,
        [EnumMember(Value = "Padef")]
        Padef = 1073741824,
        [EnumMember(Value = "External")]
        External = 1048576,
        [EnumMember(Value = "File")]
        File = 4194304,
        [EnumMember(Value = "Etebac3")]
        Etebac3 = 32,
        /// <summary>
        /// -1 sets every bit, so it contains all of the above; with no Flags attribute, an OR of
        /// two members such as Ftp | Sftp has no name and is written to JSON as a number.
        /// </summary>
        [EnumMember(Value = "All")]
        All = -1
    }

    //SERVER
    public enum UmapiRoleLevel
    {
        /// <summary>
        /// Values are 2101 to 2103, written as 2000 plus an offset; with no JsonConverter
        /// attribute, Json.NET writes them as these numbers by default.
        /// </summary>
        AdminApi = 2000 + 101,
        SimpleApi = 2000 + 102,
        ExtendedApi = 2000 + 103
    }

    public static class Transaction
    {
        /// <summary>
        /// A const is copied into each caller at compile time, so changing 9 reaches other
        /// assemblies only after they are rebuilt.
        /// </summary>
        public const int RECORD_COL_START = 9;
    }

    public static class RemittanceC
    {
        /// <summary>
        /// One-letter codes; as consts they are copied into callers at compile time, like
        /// RECORD_COL_START.
        /// </summary>
        public const string REFUSED = "R";
        public const string PARTIAL = "M";
    }

    //VFS
    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsFormatType
    {
        /// <summary>
        /// No explicit values, so numbering follows order (Fix 0, Text 1, Variable 2) as the
        /// trailing comments record; inserting a member would shift them.
        /// </summary>
        [EnumMember(Value = "Fix")]
        Fix,    //0x00: Fixed length records
        [EnumMember(Value = "Text")]
        Text,   //0x01: Text (variable length, separated by application defined markers)
        [EnumMember(Value = "Variable")]
        Variable//0x02: Variable length records
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsEncodingType
    {
        /// <summary>
        /// Values are explicit, so Utf8 = 2 can follow Binary = 0xff (255) without changing any
        /// number.
        /// </summary>
        [EnumMember(Value = "Ascii")]
        Ascii = 0,  //0x00: Ascii (iso-8859)
        [EnumMember(Value = "Ebcdic")]
        Ebcdic = 1, //0x01: Ebcdic (ibm-037)
        [EnumMember(Value = "Binary")]
        Binary = 0xff, //0xff: Binary data

        [EnumMember(Value = "Utf8")]
        Utf8 = 2
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsActionIfExisttype
    {
        /// <summary>
        /// Implicit values 0 to 3 in declaration order; JSON uses the names, so only stored numbers
        /// depend on this order.
        /// </summary>
        [EnumMember(Value = "Rename")]
        Rename,
        [EnumMember(Value = "Append")]
        Append,
        [EnumMember(Value = "Overwrite")]
        Overwrite,
        [EnumMember(Value = "Error")]
        Error
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsOrganizationType
    {
        [EnumMember(Value = "Sequential")]
        Sequential, //0x00: Records organized in the order of writing
        [EnumMember(Value = "Indexed")]
        Indexed,     //0x01: Indexed
        [EnumMember(Value = "Relative")]
        Relative,    //0x02: Relative (a record number is destination directory indegrity)
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsVarFormatType
    {
        /// <summary>
        /// Def gets 0 implicitly, and Undef is pinned to 0xff (255).
        /// </summary>
        [EnumMember(Value = "Def")]
        Def,    //0x00: No format
        [EnumMember(Value = "Undef")]
        Undef = 0xff           //Unknown
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum vfsCategoryType {
        /// <summary>
        /// Explicit values run 0 to 18 without gaps; each EnumMember text is the exact JSON form
        /// read and written, so editing a Value string changes the wire format even if the member
        /// keeps its name.
        /// </summary>
        [EnumMember(Value = "Undefined")]
        Undefined = 0,
        [EnumMember(Value = "IntradayStatement")]
        IntradayStatement = 1,
        [EnumMember(Value = "BankStatement")]
        BankStatement = 2,
        [EnumMember(Value = "TransactionStatement")]
        TransactionStatement = 3,

        [EnumMember(Value = "DomesticTransfer")]
        DomesticTransfer = 4,
        [EnumMember(Value = "TreasoryTransfer")]
        TreasoryTransfer = 5,
        [EnumMember(Value = "CommercialTransfer")]
        CommercialTransfer = 6,
        [EnumMember(Value = "InternationalTranfer")]
        InternationalTranfer = 7,
        [EnumMember(Value = "DirectDebit")]
        DirectDebit = 8,
        [EnumMember(Value = "EarlyCredit")]
        EarlyCredit = 9,
        [EnumMember(Value = "CommercialPaper")]
        CommercialPaper = 10,
        [EnumMember(Value = "Cheque")]
        Cheque = 11,
        [EnumMember(Value = "MultiplePayment")]
        MultiplePayment = 12,
        [EnumMember(Value = "Acknowledgement")]
        Acknowledgement = 13,
        [EnumMember(Value = "ProcessAcknowledgement")]
        ProcessAcknowledgement = 14,
        [EnumMember(Value = "Report")]
        Report = 15,

        // Accreditif documentaire
        [EnumMember(Value = "OpenDocumentaryCredit")]
        OpenDocumentaryCredit = 16,
        [EnumMember(Value = "DocumentaryCreditAmendment")]
        DocumentaryCreditAmendment = 17,
        [EnumMember(Value = "CommercialDocument")]
        CommercialDocument = 18,
    };

    //KTE

    [JsonConverter(typeof(StringEnumConverter))]
    public enum cscerrortype
    {
        /// <summary>
        /// Implicit values 0 to 8; each JSON text is the lowercase underscore form in its
        /// EnumMember, identical to the member name.
        /// </summary>
        [EnumMember(Value = "invalid_request")]
        invalid_request,

        [EnumMember(Value = "unauthorized_client")]
        unauthorized_client,

        [EnumMember(Value = "acces_denied")]
        acces_denied,

        [EnumMember(Value = "unsupported_response_type")]
        unsupported_response_type,

        [EnumMember(Value = "invalid_scope")]
        invalid_scope,

        [EnumMember(Value = "server_error")]
        server_error,

        [EnumMember(Value = "temporarily_unavailable")]
        temporarily_unavailable,

        [EnumMember(Value = "expired_token")]
        expired_token,

        [EnumMember(Value = "invalid_token")]
        invalid_token
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum ReportLevel
    {
        /// <summary>
        /// Values rise Info 0, Warning 1, Error 2, so a comparison such as level &gt;= Warning
        /// selects Warning and Error.
        /// </summary>
        [EnumMember(Value = "Info")]
        Info = 0,

        [EnumMember(Value = "Warning")]
        Warning = 1,

        [EnumMember(Value = "Error")]
        Error = 2
    }
}
