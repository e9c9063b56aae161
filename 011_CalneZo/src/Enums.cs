/*
 * Declares the enumerations shared across the program and fixes how each one is written to JSON.
 * Enums marked with StringEnumConverter are written by Newtonsoft.Json as strings. Where a member
 * carries EnumMember, its Value is the JSON text; otherwise the member name itself is written.
 * Enums without the converter attribute are written as integers by default. JSON text and C# names
 * often differ in casing, punctuation or wording. A member with an EnumMember value can be renamed
 * without changing its JSON text, but editing the Value changes what clients must send and
 * receive.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalneZo
{
    #region JsonEnums
#pragma warning disable 1591

    /// <summary>
    /// There are no EnumMember values here, so the JSON text is the member name exactly as written
    /// in lower case. Numbering is implicit, from 0 (validate) to 4 (failed).
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Action
    {
        validate,
        sign,
        waitack,
        sent,
        failed
    }

    /// <summary>
    /// Numbers are explicit and skip 1, 2 and 10, so an integer such as 1 cast to this type matches
    /// no member. The JSON labels repeat the member names.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ComSecurityProtocol {

        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Pkcs7")]
        Pkcs7 = 3,

        [EnumMember(Value = "Smime")]
        Smime = 4,

        [EnumMember(Value = "Password")]
        Password = 5,

        [EnumMember(Value = "PGP")]
        PGP = 6,

        [EnumMember(Value = "GPG")]
        GPG = 7,

        [EnumMember(Value = "PGPMime")]
        PGPMime = 8,

        [EnumMember(Value = "GPGMime")]
        GPGMime = 9,

        [EnumMember(Value = "Ebics")]
        Ebics = 11,

        [EnumMember(Value = "Cadesbes")]
        Cadesbes = 12
    }

    /// <summary>
    /// States run from 0 to 4 in declaration order, so comparing the numeric values follows the
    /// listed order.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum EbicsState
    {
        [EnumMember(Value = "New")]
        New = 0,

        [EnumMember(Value = "PartiallyINI")]
        PartiallyINI = 1,

        [EnumMember(Value = "PartiallyHIA")]
        PartiallyHIA = 2,

        [EnumMember(Value = "Ready")]
        Ready = 3,

        [EnumMember(Value = "Suspended")]
        Suspended = 4
    }

    /// <summary>
    /// JSON carries the dotted version text; for example, "2.5" deserializes to v25 with value 1.
    /// The numbers are positions, not version numbers, so casting 25 to this type does not give
    /// v25.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum EbicsVersion
    {
        [EnumMember(Value = "2.4")]
        v24 = 0,

        [EnumMember(Value = "2.5")]
        v25 = 1,

        [EnumMember(Value = "3.0")]
        v30 = 2
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum Entity
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Bank")]
        Bank = 1,

        [EnumMember(Value = "Holding")]
        Holding = 2,

        [EnumMember(Value = "Subsidiary")]
        Subsidiary = 3,

        [EnumMember(Value = "Enterprise")]
        Enterprise = 4,

        [EnumMember(Value = "Saas")]
        Saas = 5
    }

    /// <summary>
    /// JSON labels are upper case (AES128) while members are mixed case (Aes128). The EnumMember
    /// value, not the name, is what appears in JSON.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
	public enum EnvelopCipherSuite
	{
		[EnumMember(Value = "None")]
		None = 0,

		[EnumMember(Value = "TripleDES")]
		TripleDES = 1,

		[EnumMember(Value = "AES128")]
		Aes128 = 2,

		[EnumMember(Value = "AES192")]
		Aes192 = 3,

		[EnumMember(Value = "AES256")]
		Aes256 = 4
	}

	/// <summary>
	/// This follows the cipher suite's pattern: upper-case labels such as SHA256 map to mixed-case
	/// members such as Sha256, with None at 0.
	/// </summary>
	[JsonConverter(typeof(StringEnumConverter))]
	public enum EnvelopHashSuite
	{
		[EnumMember(Value = "None")]
		None = 0,

		[EnumMember(Value = "SHA256")]
		Sha256 = 1,

		[EnumMember(Value = "SHA384")]
		Sha384 = 2,

		[EnumMember(Value = "SHA512")]
		Sha512 = 3
	}

    /// <summary>
    /// The lower-case JSON labels pre and post map to Pre (0) and Post (1).
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ExitType
    {
        [EnumMember(Value = "pre")]
        Pre = 0,

        [EnumMember(Value = "post")]
        Post = 1
    }

    /// <summary>
    /// Labels repeat the member names, and values run from 0 to 3 in order.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum FileMgmtFormat
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "DelCrLf")]
        DelCrLf = 1,

        [EnumMember(Value = "AddCrLf")]
        AddCrLf = 2,

        [EnumMember(Value = "AddLf")]
        AddLf = 3
    }

    /// <summary>
    /// Numbers jump from the Com group (0, 2, 3, with no 1) to the Sign group at 11000 to 11049.
    /// Each Sign member's name, label and number carry the same digits; for example, Sign11025 =
    /// 11025 is written as "Sign11025".
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum FileStatus
    {
        [EnumMember(Value = "Com0")]
        Com0 = 0,

        [EnumMember(Value = "Com2")]
        Com2 = 2,

        [EnumMember(Value = "Com3")]
        Com3 = 3,

        [EnumMember(Value = "Sign11000")]
        Sign11000 = 11000,

        [EnumMember(Value = "Sign11001")]
        Sign11001 = 11001,

        [EnumMember(Value = "Sign11002")]
        Sign11002 = 11002,

        [EnumMember(Value = "Sign11003")]
        Sign11003 = 11003,

        [EnumMember(Value = "Sign11004")]
        Sign11004 = 11004,

        [EnumMember(Value = "Sign11005")]
        Sign11005 = 11005,

        [EnumMember(Value = "Sign11006")]
        Sign11006 = 11006,

        [EnumMember(Value = "Sign11007")]
        Sign11007 = 11007,

        [EnumMember(Value = "Sign11008")]
        Sign11008 = 11008,

        [EnumMember(Value = "Sign11009")]
        Sign11009 = 11009,

        [EnumMember(Value = "Sign11010")]
        Sign11010 = 11010,

        [EnumMember(Value = "Sign11011")]
        Sign11011 = 11011,

        [EnumMember(Value = "Sign11012")]
        Sign11012 = 11012,

        [EnumMember(Value = "Sign11013")]
        Sign11013 = 11013,

        [EnumMember(Value = "Sign11014")]
        Sign11014 = 11014,

        [EnumMember(Value = "Sign11015")]
        Sign11015 = 11015,

        [EnumMember(Value = "Sign11016")]
        Sign11016 = 11016,

        [EnumMember(Value = "Sign11017")]
        Sign11017 = 11017,

        [EnumMember(Value = "Sign11018")]
        Sign11018 = 11018,

        [EnumMember(Value = "Sign11019")]
        Sign11019 = 11019,

        [EnumMember(Value = "Sign11020")]
        Sign11020 = 11020,

        [EnumMember(Value = "Sign11021")]
        Sign11021 = 11021,

        [EnumMember(Value = "Sign11022")]
        Sign11022 = 11022,

        [EnumMember(Value = "Sign11023")]
        Sign11023 = 11023,

        [EnumMember(Value = "Sign11024")]
        Sign11024 = 11024,

        [EnumMember(Value = "Sign11025")]
        Sign11025 = 11025,

        [EnumMember(Value = "Sign11026")]
        Sign11026 = 11026,

        [EnumMember(Value = "Sign11027")]
        Sign11027 = 11027,

        [EnumMember(Value = "Sign11028")]
        Sign11028 = 11028,

        [EnumMember(Value = "Sign11029")]
        Sign11029 = 11029,

        [EnumMember(Value = "Sign11030")]
        Sign11030 = 11030,

        [EnumMember(Value = "Sign11031")]
        Sign11031 = 11031,

        [EnumMember(Value = "Sign11032")]
        Sign11032 = 11032,

        [EnumMember(Value = "Sign11033")]
        Sign11033 = 11033,

        [EnumMember(Value = "Sign11034")]
        Sign11034 = 11034,

        [EnumMember(Value = "Sign11035")]
        Sign11035 = 11035,

        [EnumMember(Value = "Sign11036")]
        Sign11036 = 11036,

        [EnumMember(Value = "Sign11037")]
        Sign11037 = 11037,

        [EnumMember(Value = "Sign11038")]
        Sign11038 = 11038,

        [EnumMember(Value = "Sign11039")]
        Sign11039 = 11039,

        [EnumMember(Value = "Sign11040")]
        Sign11040 = 11040,

        [EnumMember(Value = "Sign11041")]
        Sign11041 = 11041,

        [EnumMember(Value = "Sign11042")]
        Sign11042 = 11042,

        [EnumMember(Value = "Sign11043")]
        Sign11043 = 11043,

        [EnumMember(Value = "Sign11044")]
        Sign11044 = 11044,

        [EnumMember(Value = "Sign11045")]
        Sign11045 = 11045,

        [EnumMember(Value = "Sign11046")]
        Sign11046 = 11046,

        [EnumMember(Value = "Sign11047")]
        Sign11047 = 11047,

        [EnumMember(Value = "Sign11048")]
        Sign11048 = 11048,

        [EnumMember(Value = "Sign11049")]
        Sign11049 = 11049
    }

    /// <summary>
    /// Without EnumMember, the JSON text is the lower-case member name, "no" or "full".
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ForceTraceType
    {
        no = 0,
        full = 1
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum HstDirection
    {
        [EnumMember(Value = "Send")]
        Send = 0,

        [EnumMember(Value = "Recv")]
        Recv = 1
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum HstMode
    {
        [EnumMember(Value = "Client")]
        Client = 0,

        [EnumMember(Value = "Server")]
        Server = 1
    }

    /// <summary>
    /// The last member is named Awaiting in code but travels in JSON as "Wait", so C# code must use
    /// Awaiting while clients send "Wait".
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum HstType
    {
        [EnumMember(Value = "Info")]
        Info = 0,

        [EnumMember(Value = "Warning")]
        Warning = 1,

        [EnumMember(Value = "Error")]
        Error = 2,

        [EnumMember(Value = "Wait")]
        Awaiting = 3
    }

    /// <summary>
    /// Values are single bits but are declared out of numeric order (Tcpip 2 before X25 1). No
    /// Flags attribute is declared, so they act as plain distinct codes.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Network
    {
        [EnumMember(Value = "Tcpip")]
        Tcpip = 0x00000002,

        [EnumMember(Value = "X25")]
        X25 = 0x00000001,

        [EnumMember(Value = "Isdn")]
        Isdn = 0x00000010,

        [EnumMember(Value = "Psn")]
        Psn = 0x00000080,

        /// <summary>
        /// -0x7fffffff - 1 equals int.MinValue (-2147483648). The literal 0x80000000 is a uint and
        /// does not convert to int in a constant without unchecked, so the value is spelled this
        /// way.
        /// </summary>
        [EnumMember(Value = "Null")]
        Null = -0x7fffffff - 1
    }

    /// <summary>
    /// Values 1, 2, 4 and 128 are single bits and None is 0, but no Flags attribute is declared.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum NtfProtocol
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Fax")]
        Fax = 1,

        [EnumMember(Value = "Smtp")]
        Smtp = 2,

        [EnumMember(Value = "Mapi")]
        Mapi = 4,

        [EnumMember(Value = "Rss")]
        Rss = 128
    }

    /// <summary>
    /// Op, OpBoolean, OpDt and OpInt share numbers only in part. Equal 0 and NotEqual 1 exist in
    /// all four. Values 2 to 5 are text matches in Op but ordered comparisons in OpDt and OpInt.
    /// Null 6 and NotNull 7 exist only in Op and OpDt. A numeric cast between these types therefore
    /// keeps its meaning only for the shared values.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Op
    {
        [EnumMember(Value = "Equal")]
        Equal = 0,

        [EnumMember(Value = "NotEqual")]
        NotEqual = 1,

        [EnumMember(Value = "Like")]
        Like = 2,

        [EnumMember(Value = "LikeEnd")]
        LikeEnd = 3,

        [EnumMember(Value = "Contains")]
        Contains = 4,

        [EnumMember(Value = "In")]
        In = 5,

        [EnumMember(Value = "Null")]
        Null = 6,

        [EnumMember(Value = "NotNull")]
        NotNull = 7
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum OpBoolean
    {
        [EnumMember(Value = "Equal")]
        Equal = 0,

        [EnumMember(Value = "NotEqual")]
        NotEqual = 1
    }

    /// <summary>
    /// This has the same 0 to 5 comparisons as OpInt, plus the null tests at 6 and 7 that OpInt
    /// lacks.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum OpDt
    {
        [EnumMember(Value = "Equal")]
        Equal = 0,

        [EnumMember(Value = "NotEqual")]
        NotEqual = 1,

        [EnumMember(Value = "GreaterThan")]
        GreaterThan = 2,

        [EnumMember(Value = "LessThan")]
        LessThan = 3,

        [EnumMember(Value = "GreaterOrEqualThan")]
        GreaterOrEqualThan = 4,

        [EnumMember(Value = "LessOrEqualThan")]
        LessOrEqualThan = 5,

        [EnumMember(Value = "Null")]
        Null = 6,

        [EnumMember(Value = "NotNull")]
        NotNull = 7
    }

    [JsonConverter(typeof(StringEnumConverter))]
    public enum OpInt
    {
        [EnumMember(Value = "Equal")]
        Equal = 0,

        [EnumMember(Value = "NotEqual")]
        NotEqual = 1,

        [EnumMember(Value = "GreaterThan")]
        GreaterThan = 2,

        [EnumMember(Value = "LessThan")]
        LessThan = 3,

        [EnumMember(Value = "GreaterOrEqualThan")]
        GreaterOrEqualThan = 4,

        [EnumMember(Value = "LessOrEqualThan")]
        LessOrEqualThan = 5
    }

    /// <summary>
    /// The JSON labels are lower case, asc and desc, while the members are capitalized.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum OrderByType
    {
        [EnumMember(Value = "asc")]
        Asc = 0,

        [EnumMember(Value = "desc")]
        Desc = 1
    }

    /// <summary>
    /// JSON labels here are descriptive phrases with spaces, commas and parentheses, not the member
    /// names. A client must send the exact phrase; for example, "Bank code (FR)" selects CODBKFR
    /// (23). Numbers run from 0 to 37 without gaps, in declaration order.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum OtherID
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "BE, Ministry of Finance")]
        BE = 1,

        [EnumMember(Value = "DUNS (Dun & Bradstreet)")]
        DUNS = 2,

        [EnumMember(Value = "GB, Article Number Association (UK) Limited")]
        GB = 3,
        
        [EnumMember(Value = "ISO Bank Code Identifier")]
        ISO = 4,
        
        [EnumMember(Value = "SIREN")]
        SIREN = 5,
        
        [EnumMember(Value = "ZZZ, Mutually defined")]
        ZZZ = 6,
        
        [EnumMember(Value = "NIF")]
        NIF = 7,
        
        [EnumMember(Value = "ABA")]
        ABA = 8,
        
        [EnumMember(Value = "CHIPS Participant ID")]
        CHIPS = 9,
        
        [EnumMember(Value = "CHAPS")]
        CHAPS = 10,
        
        [EnumMember(Value = "Other")]
        OTHER = 11,
        
        [EnumMember(Value = "BLZ Code (DE)")]
        BLZCODE = 12,
        
        [EnumMember(Value = "Sort Code (GB)")]
        SORTCODE = 13,
        
        [EnumMember(Value = "Bank Clearing No. (CH)")]
        NUMCLEARING = 14,
        
        [EnumMember(Value = "SIA")]
        SIA = 15,
        
        [EnumMember(Value = "ABI")]
        ABI = 16,
        
        [EnumMember(Value = "Matricola")]
        MATRICOLA = 17,
        
        [EnumMember(Value = "Codice fiscale")]
        CODFISCALE = 18,
        
        [EnumMember(Value = "Codice cliente")]
        CODCLIENTE = 19,
        
        [EnumMember(Value = "Codice fornitore")]
        CODFORNITORE = 20,
        
        [EnumMember(Value = "NIE")]
        NIE = 21,
        
        [EnumMember(Value = "Fedwire ID")]
        FEDWIRE = 22,
        
        [EnumMember(Value = "Bank code (FR)")]
        CODBKFR = 23,
        
        [EnumMember(Value = "Bank Clearing No. (SE)")]
        NUMCLEARINGSE = 24,
        
        [EnumMember(Value = "Bank code (IT)")]
        CODBKIT = 25,
        
        [EnumMember(Value = "Bank code (NO)")]
        CODBKNO = 26,
        
        [EnumMember(Value = "Bank code (FI)")]
        CODBKFI = 27,
        
        [EnumMember(Value = "Bank code (DK)")]
        CODBKDK = 28,
        
        [EnumMember(Value = "BLZ Code (AT)")]
        BLZCODEAT = 29,
        
        [EnumMember(Value = "Bank code (NL)")]
        CODBKNL = 30,
        
        [EnumMember(Value = "Bank code (PT)")]
        CODBKPT = 31,
        
        [EnumMember(Value = "Bank Clearing No. (PT)")]
        NUMCLEARINGPT = 32,
        
        [EnumMember(Value = "Bank code (ES)")]
        CODBKES = 33,
        
        [EnumMember(Value = "Bank code (CN)")]
        CODBKCN = 34,
        
        [EnumMember(Value = "CUC (Code Unique CBI)")]
        CUC = 35,

        [EnumMember(Value = "VAT Number")]
        VATNUMBER = 36,

        [EnumMember(Value = "Tax Code")]
        TAXCODE = 37
    }

    /// <summary>
    /// Numbers skip 3 and 4. The member at 5 has a JSON label that differs from its member name.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum Pki
    {
        [EnumMember(Value = "None")]
        None = 0,

        [EnumMember(Value = "Identrust")]
        Identrust = 1,

        [EnumMember(Value = "X509")]
        X509 = 2,

        [EnumMember(Value = "3Skey")]
        Swift3Skey = 5,

        [EnumMember(Value = "Ocsp")]
        Ocsp = 6
    }

    /// <summary>
    /// This shares the numbers 0, 1, 5 and 6 with Pki, but 2 is X509 in Pki and CRL here, so a
    /// numeric cast between the two changes meaning at 2. The labels at 5 and 6 also differ from
    /// Pki's.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum PkiType
    {
        [EnumMember(Value = "")]
        None = 0,

        [EnumMember(Value = "Identrust")]
        Identrust = 1,

        [EnumMember(Value = "CRL")]
        CRL = 2,

        [EnumMember(Value = "SwiftPDI")]
        SwiftPDI = 5,

        [EnumMember(Value = "OCSP")]
        OCSP = 6
    }
    #endregion JsonEnums

    #region non Json Enums

    /// <summary>
    /// There is no converter attribute, so Newtonsoft writes this as 0 (AddOrUpdate) or 1 (Delete)
    /// by default.
    /// </summary>
    public enum HttpServerApiConfigurationAction { AddOrUpdate, Delete }

    /// <summary>
    /// Each operation has an ADDING member at an odd number and a WORKING member at the next even
    /// number, from ASSIGN at 1 and 2 up to SIGN at 15 and 16. ERROR at 0 and UNLOCK at 17 bracket
    /// the range.
    /// </summary>
    public enum LockType
    {
        ERROR = 0,
        ASSIGN_ADDING = 1,
        ASSIGN_WORKING = 2,
        DELETE_ADDING = 3,
        DELETE_WORKING = 4,
        EDITION_ADDING = 5,
        EDITION_WORKING = 6,
        EXTRACT_ADDING = 7,
        EXTRACT_WORKING = 8,
        PREP_ADDING = 9,
        PREP_WORKING = 10,
        SEND_COMM_ADDING = 11,
        SEND_COMM_WORKING = 12,
        SEND_MAIL_ADDING = 13,
        SEND_MAIL_WORKING = 14,
        SIGN_ADDING = 15,
        SIGN_WORKING = 16,
        UNLOCK = 17
    }

    /// <summary>
    /// This mirrors LockType member for member and number for number, so an integer cast between
    /// the two lands on the same-named member. Keeping that match needs any change made to both.
    /// </summary>
    public enum DBLockType
    {
        ERROR = 0,
        ASSIGN_ADDING = 1,
        ASSIGN_WORKING = 2,
        DELETE_ADDING = 3,
        DELETE_WORKING = 4,
        EDITION_ADDING = 5,
        EDITION_WORKING = 6,
        EXTRACT_ADDING = 7,
        EXTRACT_WORKING = 8,
        PREP_ADDING = 9,
        PREP_WORKING = 10,
        SEND_COMM_ADDING = 11,
        SEND_COMM_WORKING = 12,
        SEND_MAIL_ADDING = 13,
        SEND_MAIL_WORKING = 14,
        SIGN_ADDING = 15,
        SIGN_WORKING = 16,
        UNLOCK = 17
    }

    /// <summary>
    /// Digest, Negotiate, Ntlm, Basic and Anonymous are single bits (1, 2, 4, 8, 0x8000).
    /// IntegratedWindowsAuthentication is Ntlm | Negotiate = 4 | 2 = 6. The members from 1000 to
    /// 1004 are sequential numbers rather than single bits, and no Flags attribute is declared.
    /// </summary>
    public enum MyAuthenticationSchemes : int
    {
        None                            = 0,
        Digest                          = 0x0001,
        Negotiate                       = 0x0002,
        Ntlm                            = 0x0004,
        IntegratedWindowsAuthentication = Ntlm | Negotiate,
        Basic                           = 0x0008,
        Anonymous                       = 0x8000,
        SageID                          = 1000,
        OAuth                           = 1001,
        Saml                            = 1002,
        Jwt                             = 1003,
        SageXRT                         = 1004
    }

    /// <summary>
    /// Numbering starts at 1, so default(DsnType), which is the value of an unset field, is 0 and
    /// matches no member.
    /// </summary>
    public enum DsnType
    {
        SqlServer = 1,
        Oracle = 2
    }
    #endregion non Json Enums

    /// <summary>
    /// This has the string converter but no EnumMember values, so the JSON text is the member name
    /// as written (Arcv, Disc and so on). Members are numbered 0 to 7 implicitly.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum PdsFileContainer
    {
        Arcv,
        Disc,
        File,
        Prep,
        Rjct,
        Send,
        Lock,
        Add
    }

    /// <summary>
    /// There is no converter attribute, so this serializes as 0, 1 or 2.
    /// </summary>
    public enum LicenceProfil
    {
        SbeOnly = 0,
        SfbOnly = 1,
        All = 2
    }

#pragma warning restore 1591
}
