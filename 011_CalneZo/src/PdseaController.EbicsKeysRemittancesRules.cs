/*
 * Defines the request and response models that PdseaController exchanges as JSON: EBICS key setup,
 * revocation and change, initialisation letters, report creation and retrieval, extraction,
 * transaction and remittance listings, contract trees, file errors, and signature rules and
 * circuits. Each request class derives from PdsHolderQuery and declares its input rules as
 * DataAnnotations attributes, so a value that breaks a pattern, length or enum rule is rejected
 * before any handler uses it. Response classes are plain property bags with no validation. Several
 * pairs share a field name, so one call's output can feed the next request: hashtosign with
 * signature, authcertname and enccertname, and editiontoken.
 */
using static CalneZo.MyCompression;
using CalneZo;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;
using System.IO.IsolatedStorage;
using System.Runtime.Caching;
using Newtonsoft.Json;

namespace CalneZo
{
    public partial class PdseaController : ApiController
    {
        public partial class DeletePdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// Required only rejects a null list, so an empty list still passes it.
            /// </summary>
            [Required]
            [EnsureOneGuid]
            public List<string> guids { get; set; }

            [Required]
            [EnsureOneElement]
            public List<long> ids { get; set; }
        }

        /// <summary>
        /// Holds the identification fields that the initialisation, revocation, pre-change, change
        /// and letters requests repeat with the same patterns.
        /// </summary>
        public class EbicsPreInitialisationKeysPdseaRequest : PdsHolderQuery
        {
            /// <summary>
            /// RegularExpressionAttribute only accepts a value when the whole string matches, so
            /// this takes either the literal "$AA$" or 1 to 8 letters, digits or underscores:
            /// "BNK_01" passes, "BANKCODE9" (nine characters) and "BNK-01" fail.
            /// </summary>
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            /// <summary>
            /// This field is not Required, and RegularExpressionAttribute treats null or empty as
            /// valid, so leaving it out passes; a value that is given must be 1 to 8 word
            /// characters.
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            /// <summary>
            /// The dot matches any character except a newline, so this takes 1 to 8 characters of
            /// any other kind, spaces and punctuation included.
            /// </summary>
            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            /// <summary>
            /// Unlike bankcode, spaces and hyphens are allowed here and the limit is 35, so "Main
            /// user-01" passes.
            /// </summary>
            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            /// <summary>
            /// Any 1 to 35 characters without a line break; a trailing newline fails because the
            /// match has to cover the whole value.
            /// </summary>
            [Required, RegularExpression(@"^.{1,35}$")]
            public string hostid { get; set; }

            /// <summary>
            /// Letters, digits, commas and equals signs only, 1 to 35 of them; an underscore or
            /// space is rejected.
            /// </summary>
            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            /// <summary>
            /// The characters are limited to the Base64 alphabet and the * allows an empty match,
            /// but Required rejects empty strings, so at least one character is needed; length and
            /// padding placement are not checked, so "abc" passes.
            /// </summary>
            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signcertder { get; set; }

            /// <summary>
            /// MaxLength on a string counts characters, so a 256-character name fails.
            /// </summary>
            [Required, MaxLength(255)]
            public string signcertname { get; set; }
        }

        /// <summary>
        /// Its hashtosign, authcertname and enccertname match the signature, authcertname and
        /// enccertname fields of EbicsInitialisationKeysPdseaRequest.
        /// </summary>
        public class EbicsPreInitialisationKeysPdseaResponse
        {
            public string hashtosign { get; set; }

            public string authcertname { get; set; }

            public string enccertname { get; set; }
        }

        public class EbicsInitialisationKeysPdseaRequest : PdsHolderQuery
        {
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            [Required, RegularExpression(@"^.{1,35}$")]
            public string hostid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signcertder { get; set; }

            [Required, MaxLength(255)]
            public string signcertname { get; set; }

            /// <summary>
            /// Optional; when present it is limited to 128 characters.
            /// </summary>
            [MaxLength(128)]
            public string rssp { get; set; }

            [MaxLength(255)]
            public string authcertname { get; set; }

            [MaxLength(255)]
            public string enccertname { get; set; }

            /// <summary>
            /// Not Required here, unlike the signature of the revocation and change requests, so
            /// this request validates with or without it; a value that is sent must use only Base64
            /// characters.
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signature { get; set; }
        }

        public class EbicsInitialisationKeysPdseaResponse
        {
            /// <summary>
            /// A bare flag in the response; the rules for when it is set are not part of these
            /// models.
            /// </summary>
            public bool useletters { get; set; }
        }

        /// <summary>
        /// Has no certificate DER field, but its signature is Required, so the Base64 pattern
        /// together with Required demands at least one character.
        /// </summary>
        public class EbicsRevokationKeysPdseaRequest : PdsHolderQuery
        {
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            [Required, RegularExpression(@"^.{1,35}$")]
            public string hostid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            [Required, MaxLength(255)]
            public string signcertname { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signature { get; set; }
        }

        /// <summary>
        /// Has no members, so it serializes as an empty JSON object.
        /// </summary>
        public class EbicsRevokationKeysPdseaResponse
        {
        }

        /**
         * EBICS PreChange Keys PDS Extended API MODEL
         */
        public class EbicsPreChangeKeysPdseaRequest : PdsHolderQuery
        {
            /// <summary>
            /// Uses the same identification and certificate rules as the pre-initialisation
            /// request.
            /// </summary>
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            [Required, RegularExpression(@"^.{1,35}$")]
            public string hostid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signcertder { get; set; }

            [Required, MaxLength(255)]
            public string signcertname { get; set; }
        }

        public class EbicsPreChangeKeysPdseaResponse
        {
            /// <summary>
            /// Together with newauthcertname and newenccertname, its names line up with the
            /// signature, newauthcertname and newenccertname fields of EbicsChangeKeysPdseaRequest.
            /// </summary>
            public string hashtosign { get; set; }

            public string newauthcertname { get; set; }

            public string newenccertname { get; set; }
        }

        /**
         * EBICS Change Keys PDS Extended API MODEL
         */
        public class EbicsChangeKeysPdseaRequest : PdsHolderQuery
        {
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            [Required, RegularExpression(@"^.{1,35}$")]
            public string hostid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            /// <summary>
            /// The old and new certificates each have their own DER and name fields, and all four
            /// are Required.
            /// </summary>
            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string oldsigncertder { get; set; }

            [Required, MaxLength(255)]
            public string oldsigncertname { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string newsigncertder { get; set; }

            [Required, MaxLength(255)]
            public string newsigncertname { get; set; }

            /// <summary>
            /// Required here, while the matching names in the initialisation request are optional.
            /// </summary>
            [Required, MaxLength(255)]
            public string newauthcertname { get; set; }

            [Required, MaxLength(255)]
            public string newenccertname { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signature { get; set; }
        }

        public class EbicsChangeKeysPdseaResponse
        {
        }

        /**
         * EBICS Start Initialization Letters PDS Extended API MODEL
         */
        public class EbicsStartInitializationLettersPdseaRequest : PdsHolderQuery
        {
            /// <summary>
            /// Unlike the other key requests, this one has no hostid field.
            /// </summary>
            [Required, RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string bankcode { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string clientcode { get; set; }

            [Required, RegularExpression(@"^[ a-zA-Z0-9_-]{1,35}$")]
            public string identitycode { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid { get; set; }

            [Required, RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
            public string signcertder { get; set; }

            [Required, MaxLength(255)]
            public string signcertname { get; set; }
        }

        public class EbicsStartInitializationLettersPdseaResponse
        {
            /// <summary>
            /// Its name matches the editiontoken that EbicsGetInitializationLettersPdseaRequest
            /// accepts in the GUID pattern.
            /// </summary>
            public string editiontoken { get; set; }
        }

        /**
         * EBICS Get Initialization Letters PDS Extended API MODEL
         */
        public class EbicsGetInitializationLettersPdseaRequest : PdsHolderQuery
        {
            /// <summary>
            /// Takes 32 hex digits in groups of 8-4-4-4-12, where each hyphen and each brace is
            /// optional on its own: both "3f2504e0-4f89-11d3-9a0c-0305e82c3301" and the same digits
            /// with no hyphens match.
            /// </summary>
            [Required, RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string editiontoken { get; set; }

            /// <summary>
            /// Not Required; EnumDataType rejects a number that is not a defined CompressionType
            /// member, and when the field is omitted it keeps the enum's default value.
            /// </summary>
            [EnumDataType(typeof(CompressionType))]
            public CompressionType filedatacompression { get; set; }
        }

        public class EbicsGetInitializationLettersPdseaResponse
        {
            /// <summary>
            /// Together with the compression type and filedata below, this is the same shape as
            /// GetReportPdseaResponse.
            /// </summary>
            public bool completed { get; set; }

            public CompressionType filedatacompression { get; set; }

            /// <summary>
            /// The file content travels as a string, paired with the compression type it was
            /// produced under.
            /// </summary>
            public String filedata { get; set; }
        }

        public class CreateReportPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// EnumDataType rejects any numeric value that is not a defined FileReport member.
            /// </summary>
            [Required, EnumDataType(typeof(FileReport))]
            public FileReport output { get; set; }

            /// <summary>
            /// Uses the same GUID pattern as the edition tokens, so hyphens and braces are
            /// optional.
            /// </summary>
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string guid { get; set; }

            [Required]
            public long id { get; set; }

            [Required]
            [EnumDataType(typeof(PdsFileContainer))]
            public PdsFileContainer container { get; set; }

            [Lcid]
            public int lcid { get; set; }
        }

        public class CreateReportPdseaResponse
        {
            /// <summary>
            /// A public field, not a property; Newtonsoft.Json still reads and writes public fields
            /// by default, so it appears in the JSON as editiontoken.
            /// </summary>
            [Required]
            public string editiontoken;
        }

        public class GetReportPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            public bool check { get; set; }

            /// <summary>
            /// Its name and GUID pattern match the editiontoken that CreateReportPdseaResponse
            /// returns.
            /// </summary>
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string editiontoken { get; set; }

            [EnumDataType(typeof(CompressionType))]
            public CompressionType filedatacompression { get; set; }
        }

        public class GetReportPdseaResponse
        {
            public bool completed { get; set; }

            public CompressionType filedatacompression { get; set; }

            public String filedata { get; set; }
        }

        public class ExtractPdseaStandardQuery : PdsHolderQuery
        {
            /// <summary>
            /// A public field rather than a property, unlike ids next to it.
            /// </summary>
            [Required, EnumDataType(typeof(PdsFileContainer))]
            public PdsFileContainer cntr;

            [Required, EnsureOneElement]
            public List<long> ids { get; set; }
        }

        /// <summary>
        /// Paging input: page and remise have no attributes, while linesperpage is Required.
        /// </summary>
        public class TransactionQuery : PdsHolderQuery
        {
            [Required]
            public int id { get; set; }

            public int remise { get; set; }

            public int page { get; set; }

            /// <summary>
            /// Letters and digits only, 1 to 8 of them; unlike the service codes, an underscore is
            /// rejected.
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string ordercol { get; set; }

            [Required]
            public int linesperpage { get; set; }


        }

        /// <summary>
        /// Block-based paging state that TransactionPdseaResponse returns next to the records.
        /// </summary>
        public class Pagination
        {
            public int remid { get; set; }

            public int blocksize { get; set; }

            public int numelmt { get; set; }

            public int maxblocks { get; set; }

            public int currentblock { get; set; }

            public int prevblock { get; set; }

            public int nextblock { get; set; }
        }

        public class TransactionRecord
        {
            public int remid { get; set; }

            public int blockid { get; set; }

            /// <summary>
            /// A string in the record, while TransactionQuery takes its id as an int.
            /// </summary>
            public string id { get; set; }

            /// <summary>
            /// The amount is kept as a string, not a number, so any formatting it has stays as it
            /// was produced.
            /// </summary>
            public string amount { get; set; }

            public string currency { get; set; }

            public string notes { get; set; }

            public string transgedurl { get; set; }

            public string reftrans { get; set; }

            /// <summary>
            /// Holds per-column values; ncol in TransactionPdseaResponse gives the column count for
            /// the list.
            /// </summary>
            public List<string> coldata { get; set; }
        }

        public class TransactionPdseaResponse
        {
            public int remid { get; set; }

            public int ncol { get; set; }
            /// <summary>
            /// An int next to ncol, so it reads as a column position rather than a money value.
            /// </summary>
            public int colamount { get; set; }

            public int nrecord { get; set; }

            public string header { get; set; }

            public string gedurl { get; set; }

            /// <summary>
            /// One page of records; pagination describes where this page sits.
            /// </summary>
            public List<TransactionRecord> translist { get; set; }

            public Pagination pagination { get; set; }
        }

        /// <summary>
        /// Unlike TransactionQuery, this selects its data by a GUID and an id, and it carries
        /// isinternalsignature.
        /// </summary>
        public class RemittanceQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string guid { get; set; }

            [Required]
            public int id { get; set; }

            [Required]
            public bool isinternalsignature { get; set; }

            [Required]
            public int linesperpage { get; set; }
        }

        /// <summary>
        /// Each amount total is a string, carried together with decnb, sepmil and sepdec from the
        /// same record.
        /// </summary>
        public class RemittanceTotal
        {
            public int remid { get; set; }

            public string currency { get; set; }

            public int decnb { get; set; }

            public string sepmil { get; set; }

            public string sepdec { get; set; }

            public string exchangerate { get; set; }

            public string amountot { get; set; }

            public string signedtot { get; set; }

            public string refusedtot { get; set; }

            public string pendingtot { get; set; }

            public string othptracctot { get; set; }

            public string othptrreftot { get; set; }
        }

        /// <summary>
        /// Holds its own list of RemittanceTotal entries, plus reference lists for refused, pending
        /// and other-partner records.
        /// </summary>
        public class Remittance
        {
            public List<RemittanceTotal> remtotalist { get; set; }

            public int remid { get; set; }

            public int recordnb { get; set; }

            public string remstatus { get; set; }

            public int agreewithptr { get; set; }

            public int ncol { get; set; }

            public string header { get; set; }

            public List<string> coldata { get; set; }

            public string currency { get; set; }

            public bool issortamount { get; set; }

            public int decnb { get; set; }

            public string hp_ref { get; set; }

            public string hp_name { get; set; }

            public string hp_account { get; set; }

            public string hp_ultimate { get; set; }

            public string hp_date { get; set; }

            public List<string> hpbplist { get; set; }

            public List<string> refusalreclist { get; set; }

            public List<string> pendingreclist { get; set; }

            public List<string> optrrefreclist { get; set; }
        }

        /// <summary>
        /// Wraps the remittance list with shared separators, signature strings and a reference
        /// currency with its decimal count.
        /// </summary>
        public class RemittancePdseaResponse
        {
            public string header { get; set; }

            public int virement { get; set; }

            public int rang { get; set; }

            public int nbremise { get; set; }

            public string sepmil { get; set; }

            public string sepdec { get; set; }

            public string ptrname { get; set; }

            public string intsig1 { get; set; }

            public string intsig2 { get; set; }

            public string realsig1 { get; set; }

            public string realsig2 { get; set; }

            public string currencyref { get; set; }

            public int nbdeccurrencyref { get; set; }

            public List<Remittance> remlist { get; set; }
        }

        /// <summary>
        /// The top of a four-level tree: entity, then ptc protocols, then svc services, then cli
        /// clients, each level nesting its children in a list.
        /// </summary>
        public class ContractEntityElement
        {
            public string code { get; set; }

            public string label { get; set; }

            public List<ProtocolElement> ptc { get; set; }
        }

        public class ProtocolElement
        {
            /// <summary>
            /// Typed as SignatureProtocol, the same enum that RulesExtPdseaStandardQuery and
            /// SignCircuitPdseaStandardQuery use.
            /// </summary>
            public SignatureProtocol code { get; set; }

            public List<ServiceElement> svc { get; set; }
        }

        public class ServiceElement
        {
            public string code { get; set; }

            public string label { get; set; }

            public List<ClientElement> cli { get; set; }
        }

        public class ClientElement
        {
            public string code { get; set; }

            public string label { get; set; }

            public bool val { get; set; }

            /// <summary>
            /// The val and sig flags sit on the leaf, so they apply to a single client under a
            /// service, protocol and entity.
            /// </summary>
            public bool sig { get; set; }
        }

        public class ContractListResponse
        {
            /// <summary>
            /// Sits next to the contract tree as a separate flat list of strings.
            /// </summary>
            public List<string> applications { get; set; }

            public List<ContractEntityElement> contracts { get; set; }
        }

        public class ClintFileErrQuery : PdsHolderQuery
        {
            [Required]
            public int id { get; set; }
        }

        public class ClintFileErrPdseaResponse
        {
            public int error { get; set; }

            public String mess { get; set; }

            /// <summary>
            /// The @ lets the name record be used as an identifier; it is not part of the member
            /// name, so the JSON key is "record".
            /// </summary>
            public String @record { get; set; }

            public String pos { get; set; }
        }

        /// <summary>
        /// Every filter here is optional: the string patterns pass a null value, and the enum and
        /// bools fall back to their defaults.
        /// </summary>
        public class RulesByContractPdseaStandardQuery : PdsHolderQuery
        {
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }

            /// <summary>
            /// This query uses the Protocol enum, whereas RulesExtPdseaStandardQuery and
            /// SignCircuitPdseaStandardQuery use SignatureProtocol.
            /// </summary>
            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }

            public bool validation { get; set; }

            public bool signature { get; set; }
        }

        public class RulesByContractPdseaResponse
        {
            /// <summary>
            /// The result comes back as one string rather than a list.
            /// </summary>
            public string SealList { get; set; }
        }

        public class RulesByHolderPdseaStandardQuery : PdsHolderQuery
        {
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }

            /// <summary>
            /// Letters and digits only, so an underscore is rejected here even though entity allows
            /// one.
            /// </summary>
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string holder { get; set; }

            [EnumDataType(typeof(Protocol))]
            public Protocol protocol { get; set; }

            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }

            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }

            public int rank { get; set; }

            public bool validation { get; set; }

            public bool signature { get; set; }
        }

        /// <summary>
        /// Each of entity, service and client is returned as a code paired with its display name.
        /// </summary>
        public class RuleByHolderPdseaResponse
        {
            public string entitycode { get; set; }

            public string entityname { get; set; }

            public SignatureProtocol protocolname { get; set; }

            public string servicecode { get; set; }

            public string servicename { get; set; }

            public string clientcode { get; set; }

            public string clientname { get; set; }

            public bool validation { get; set; }

            public SignatureSecurityProtocol secprottype { get; set; }

            public int nbrsignatureneed { get; set; }

            public int aliastype { get; set; }

            public string aliascode { get; set; }

            public int rank { get; set; }

            public string ident { get; set; }

            /// <summary>
            /// Along with less, greater and alone, this holds a rule's modifier and its threshold
            /// values as strings.
            /// </summary>
            public RuleModifier mod { get; set; }

            public string less { get; set; }

            public string greater { get; set; }

            public string alone { get; set; }
        }

        /// <summary>
        /// Unlike the rules-by-contract and rules-by-holder queries, every filter here is Required.
        /// </summary>
        public class RulesExtPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }

            /// <summary>
            /// Letters and digits only, 1 to 8 of them, the same rule as holder in
            /// RulesByHolderPdseaStandardQuery.
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public string alias { get; set; }

            [Required]
            public int aliastype { get; set; }

            [Required]
            [EnumDataType(typeof(SignatureProtocol))]
            public SignatureProtocol protocol { get; set; }

            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service { get; set; }

            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string client { get; set; }

            [Required]
            public int rank { get; set; }

            [Required]
            public bool validation { get; set; }

            /// <summary>
            /// EnumDataType rejects a number that is not a defined RuleType member.
            /// </summary>
            [Required, EnumDataType(typeof(RuleType))]
            public RuleType ruletype { get; set; }
        }

        public class RuleExtPdseaResponse
        {
            /// <summary>
            /// Accounts and the amount are returned as strings, the same way as in the transaction
            /// and remittance models.
            /// </summary>
            public string creditaccount { get; set; }

            public string debitaccount { get; set; }

            public string amount { get; set; }

            public string currency { get; set; }
        }

        public class SignCircuitPdseaStandardQuery : PdsHolderQuery
        {
            [Required]
            [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entity { get; set; }

            /// <summary>
            /// This field, service and client are public fields, not properties, while entity above
            /// is a property.
            /// </summary>
            [Required]
            public SignatureProtocol protocol;

            [Required]
            [RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string service;

            [Required]
            [RegularExpression(@"^.{1,8}$")]
            public string client;

            /// <summary>
            /// The only member of this query with no attribute.
            /// </summary>
            public int id;
        }

        public class SignCircuitPdseaResponse
        {
            /// <summary>
            /// Returned as ints, while the rule queries send validation and signature as bools.
            /// </summary>
            public int validation { get; set; }

            public int signature { get; set; }

            public List<SignCircuitStep> steps { get; set; }
        }
    }
}
