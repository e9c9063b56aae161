/*
 * Exposes a Web API controller under v1/comm that submits base64 files for bank transmission,
 * reports job status, cancels jobs and resends them. Each public action checks ModelState, hands
 * the body to a private worker, and maps exceptions: ForbiddenException gives 403,
 * UnauthorizedAccessException gives 401, and any other exception gives 400 with its message. The
 * workers read tenant, caller code, user name, connection string and computer name from
 * ActionContext.ActionArguments, not from the request body. Status, cancel and resend first ask a
 * SERVERCOMLib.File for the job's status XML, then branch on its single jobstatus element. Cancel
 * and some status calls check through an OleDb query that the job reference belongs to the caller,
 * and resend looks up the latest transfer for the reference.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using CalneZo;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml;
using XSWebApiLib;

namespace Sage.Eb.SboApi
{
    /// <summary>
    /// All routes below are relative to this prefix, so "send" is reached as v1/comm/send.
    /// ActionArguments keys such as Tenant, CodeID, UserName, ConnectionString and ComComputerName
    /// are not parameters of any action. If one is absent, the dictionary indexer throws
    /// KeyNotFoundException, and the calling action turns that into 400.
    /// </summary>
    [RoutePrefix("v1/comm")]
    [GroupName("SFB Production Api")]
    [UmapiRole(UmapiRoleLevel.SimpleApi)]
    [LicenceMode(LicenceProfil.SfbOnly)]
    public class SfbcommController : ApiController
    {

        /// <summary>
        /// Request body for both send and sendex. Web API checks the data annotations during model
        /// binding and reports the result through ModelState. The validate method below applies
        /// stricter rules than the annotations.
        /// </summary>
        public class SendCommQuery
        {
            // A Bank-identifier
            [Required]
            [RegularExpression("^[a-zA-Z0-9]{1,8}$")]
            public string octaveid { get; set; }

            // Société FileBank
            [Required]
            public string socid { get; set; }
            // Service
            [Required]
            [RegularExpression("^[a-zA-Z0-9]{1,8}$")]
            public string service { get; set; }

            // BIC (start 4 alpha, end 2)
            [Required]
            [RegularExpression("^[a-zA-Z0-9]{1,11}$")]
            public string bic { get; set; }
            // Protocole
            [JsonConverter(typeof(StringEnumConverter))]
            public enum SFBProtocol
            {
                /// <summary>
                /// With StringEnumConverter the JSON text "Ebics" binds to this member. Its numeric
                /// value is the same constant that retryjob2 assigns to File.Protocol.
                /// </summary>
                [EnumMember(Value = "Ebics")]
                Ebics = 0x10000000
            }
            /// <summary>
            /// EnumDataType accepts only values defined in SFBProtocol, so a numeric 0 or any value
            /// other than Ebics makes ModelState invalid and the action answers 400.
            /// </summary>
            [Required]
            [EnumDataType(typeof(SFBProtocol))]
            public SFBProtocol protocol { get; set; }

            // A reference for the client
            [MaxLength(50)]
            public string reference { get; set; }

            // the file name
            [MaxLength(256)]
            public string filename { get; set; }

            // the file data (base 64 encoded)
            [Required]
            [RegularExpression("^[a-zA-Z0-9+/=]*$")]
            public string filedata { get; set; }
            /// <summary>
            /// Each check throws ArgumentException with the parameter name, which the action catch
            /// turns into 400. The rules are stricter than the annotations: service and bic must be
            /// upper case, and socid must parse as a Guid.
            /// </summary>
            public void validate()
            {
                // Same rule as the annotation, 1 to 8 letters or digits; an empty value fails
                // through IsNullOrEmpty.
                if (string.IsNullOrEmpty(this.octaveid) || octaveid.Length > 8 || !Regex.IsMatch(octaveid, "^[a-zA-Z0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre octaveid");
                Guid g;
                // Any format Guid.TryParse accepts passes, with or without braces or hyphens; the
                // parsed value itself is not used.
                if (string.IsNullOrEmpty(this.socid) || !Guid.TryParse(socid, out g))
                    throw new ArgumentException("Valeur incorrecte du paramètre socid");
                // "AB12" passes, but "ab12" fails here even though the annotation allows lower
                // case.
                if (string.IsNullOrEmpty(this.service) || service.Length > 8 || !Regex.IsMatch(service, "^[A-Z0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre service");
                // Length must be exactly 8 or 11 and upper case: "ABCDFRPP" (8) passes, "ABCDFRP"
                // (7) fails, and "abcdfrpp" fails the regex.
                if (string.IsNullOrEmpty(this.bic) || (bic.Length != 8 && bic.Length != 11) || !Regex.IsMatch(bic, "^[A-Z0-9]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre bic");
                // Path.GetInvalidFileNameChars includes path separators, so a reference such as
                // "a/b" is rejected.
                if (reference.Length > 50 || reference.IndexOfAny(Path.GetInvalidFileNameChars()) != -1)
                    throw new ArgumentException("Valeur incorrecte du paramètre reference");
                if (filename.Length > 256 || filename.IndexOfAny(Path.GetInvalidFileNameChars()) != -1)   // invalid seulement dans le cas des noms de fichiers (pas les dossiers)
                    throw new ArgumentException("Valeur incorrecte du paramètre filename");
                // Only the character set is checked here; wrong length or misplaced padding is
                // caught later by Convert.FromBase64String in StringToFile.
                if (string.IsNullOrEmpty(this.filedata) || !Regex.IsMatch(filedata, "^[a-zA-Z0-9+/=]*$"))
                    throw new ArgumentException("Valeur incorrecte du paramètre filedata");
            }
        }

        /// <summary>
        ///     Envoi d'un fichier à DES Sage pour dépôt.
        /// </summary>
        /// <response code="201">A job has been successfully submitted.</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("send")]
        [HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Created)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Send(SendCommQuery oQuery)
        {
            // A 201 from this action carries an empty body. Sendex is the variant that returns the
            // job id.
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                // Send2 only returns when SobCOM.SendComm completed without throwing, so reaching
                // the 201 means the submission call succeeded.
                Send2(oQuery);
                // FakeSendCommResponse has no members, so Newtonsoft serializes it as an empty
                // JSON object "{}".
                var r = new FakeSendCommResponse();
                return Content(HttpStatusCode.Created, r);
            }
            catch (CalneZo.ForbiddenException e)
            {
                // Unlike the status, cancel and resend actions, send puts the exception message
                // into the HTTP reason phrase.
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = e.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                var r = new HttpResponseMessage(HttpStatusCode.Unauthorized);
                r.ReasonPhrase = e.Message;
                return ResponseMessage(r);
            }
            catch (Exception e)
            {
                // Base64 decoding errors, temp file I/O errors, missing ActionArguments keys and
                // SobCOM failures all end here as 400 with the exception text.
                return BadRequest(e.Message);
            }
        }
        /// <summary>
        /// The base64 payload is written to a temp file first, then the SobCOM call receives the
        /// temp file path together with the query metadata.
        /// </summary>
        private void Send2(SendCommQuery oQuery)
        {
            try
            {
                // Tenant, CodeID and UserName come from ActionArguments; the "as string" casts
                // yield null for values that are not strings.
                SobCOM o = new SobCOM(Tenant: (this.ActionContext.ActionArguments["Tenant"] as string), CodeID: (this.ActionContext.ActionArguments["CodeID"] as string), LibUser: (this.ActionContext.ActionArguments["UserName"] as string));
                // Decoding happens before SendComm, so malformed base64 fails with FormatException
                // and nothing is submitted.
                string sFileData = StringToFile(oQuery.filedata);
                // Clearing filedata means the query handed to SendComm carries only metadata; the
                // content travels as the file path in FileName.
                oQuery.filedata = null;
                o.SendComm(ComputerName: (this.ActionContext.ActionArguments["ComComputerName"] as string), FileName: sFileData, oQuery: oQuery);
            }
            catch (Exception)
            {
                // Rethrows unchanged so the calling action's catch clauses choose the status code.
                throw;
            }
        }

        // Transformation des données b64 en fichiers
        private static String StringToFile(string value)
        {
            // Throws FormatException when the length or padding is invalid, for example "abc" (3
            // characters, not a multiple of 4).
            byte[] b64 = Convert.FromBase64String(value);
            // GetTempFileName creates a zero-byte file with a unique name and returns its path;
            // WriteAllBytes then overwrites it with the decoded bytes.
            var tempPath = Path.GetTempFileName();
            File.WriteAllBytes(tempPath, b64);
            return tempPath;
        }

        //***************************************************************************************************

        /// <summary>
        ///     Envoi d'un fichier à DES Sage pour dépôt.
        /// </summary>
        /// <response code="201">A job has been successfully submitted.</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("sendex")]
        [HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Created, Type = typeof(SendCommResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult Sendex(SendCommQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                // Same flow as Send, but Sendex2 returns a SendCommResponse that carries the id
                // produced by SobCOM.
                var r = Sendex2(oQuery);
                return Content(HttpStatusCode.Created, r);
            }
            catch (CalneZo.ForbiddenException e)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = e.Message });
            }
            catch (UnauthorizedAccessException e)
            {
                var r = new HttpResponseMessage(HttpStatusCode.Unauthorized);
                r.ReasonPhrase = e.Message;
                return ResponseMessage(r);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        /// <summary>
        /// Identical to Send2 except that it reads SobCOM.id after submission and returns it.
        /// </summary>
        private SendCommResponse Sendex2(SendCommQuery oQuery)
        {
            var r = new SendCommResponse();
            try
            {
                SobCOM o = new SobCOM(Tenant: (this.ActionContext.ActionArguments["Tenant"] as string), CodeID: (this.ActionContext.ActionArguments["CodeID"] as string), LibUser: (this.ActionContext.ActionArguments["UserName"] as string));
                string sFileData = StringToFile(oQuery.filedata);
                oQuery.filedata = null;
                o.SendComm(ComputerName: (this.ActionContext.ActionArguments["ComComputerName"] as string), FileName: sFileData, oQuery: oQuery);
                // The id is read only after SendComm returns; if SendComm throws, the exception
                // propagates and no response object is returned.
                r.id = o.id;
            }
            catch (Exception)
            {
                throw;
            }
            return r;
        }
        //***************************************************************************************************

        public class SendCommResponse
        {
            /// <summary>
            /// Filled from SobCOM.id in Sendex2; this is the value a client later posts as
            /// JobID.id.
            /// </summary>
            [Required]
            public string id { get; set; }
            public void validate()
            {
            }
        }

        /// <summary>
        /// Body type for the send action's 201 response; it has no properties.
        /// </summary>
        public class FakeSendCommResponse
        {
        }

        /// <summary>
        /// Body of getjobstatus and getjobstatuslist, and the base of DeleteJob and RetryJob. The
        /// id is passed as RequestID to the SERVERCOMLib status calls.
        /// </summary>
        public class JobID
        {
            [Required]
            public string id { get; set; }
            public void validate()
            {
            }
        }

        /// <summary>
        /// Serialized through StringEnumConverter, so responses show the EnumMember text rather
        /// than the number. The parsing code in this file uses Enum.Parse, which accepts either the
        /// member name or a numeric string from the status XML. An unknown name throws
        /// ArgumentException, which surfaces as 400.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum Jobstatus
        {
            /// <summary>
            /// Value 0 is also the default of a Jobstatus property, so a response whose state is
            /// never set reports Recorded.
            /// </summary>
            [EnumMember(Value = "Recorded")]
            Recorded = 0x0000,
            [EnumMember(Value = "Scheduled")]
            Scheduled = 0x0001,
            [EnumMember(Value = "Terminated")]
            Terminated = 0x0002,
            [EnumMember(Value = "MisTerminated")]
            MisTerminated = 0x0003,
            [EnumMember(Value = "Routed")]
            Routed = 0x0004,
            /// <summary>
            /// getjobstatuslist2 uses this as the starting state of its fallback entry, and it is
            /// kept when the status XML lacks a single jobstatus node.
            /// </summary>
            [EnumMember(Value = "UnDeterminated")]
            UnDeterminated = 0x00FF,
            /// <summary>
            /// From here the values run without gaps from 0x2AF8 (11000) to 0x2B29 (11049).
            /// </summary>
            [EnumMember(Value = "AddforInternalSignature")]
            AddforInternalSignature = 0x2AF8,           //aif
            [EnumMember(Value = "AddforRealSignature")]
            AddforRealSignature = 0x2AF9,               //arf
            [EnumMember(Value = "PrepareForInternalSignature")]
            PrepareForInternalSignature = 0x2AFA,       //pif
            [EnumMember(Value = "TotalRejectDuringInternalSignature")]
            TotalRejectDuringInternalSignature = 0x2AFB,     //trif
            [EnumMember(Value = "PartiallyPrepareForInternalSignature")]
            PartiallyPrepareForInternalSignature = 0x2AFC,   //pparif
            [EnumMember(Value = "PrepareForRealSignature")]
            PrepareForRealSignature = 0x2AFD,                //prf
            [EnumMember(Value = "TotalRejectDuringRealSignature")]
            TotalRejectDuringRealSignature = 0x2AFE,         //trrf
            [EnumMember(Value = "PartiallyPrepareForRealSignature")]
            PartiallyPrepareForRealSignature = 0x2AFF,       //pparrf
            [EnumMember(Value = "TotalRefusalHolderRank1ForInternalSignature")]
            TotalRefusalHolderRank1ForInternalSignature = 0x2B00,    //rhr1if
            [EnumMember(Value = "TotalRefusalHolderRank2ForInternalSignature")]
            TotalRefusalHolderRank2ForInternalSignature = 0x2B01,    //rhr2if
            [EnumMember(Value = "TotalRefusalHolderForInternalSignature")]
            TotalRefusalHolderForInternalSignature = 0x2B02,         //rhif
            [EnumMember(Value = "ParaphRecordedWithRefusalDuringInternalSignature")]
            ParaphRecordedWithRefusalDuringInternalSignature = 0x2B03,   //parap r
            [EnumMember(Value = "ParaphRecordedWithHoldOnDuringInternalSignature")]
            ParaphRecordedWithHoldOnDuringInternalSignature = 0x2B04,    //parap a
            [EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnDuringInternalSignature")]
            ParaphRecordedWithRefusalAndHoldOnDuringInternalSignature = 0x2B05,  //parap ra
            [EnumMember(Value = "ParaphRecordedWithRefusalHolderRank1DuringInternalSignature")]
            ParaphRecordedWithRefusalHolderRank1DuringInternalSignature = 0x2B06,    //parap rh1
            [EnumMember(Value = "ParaphRecordedWithHoldOnHolderRank1DuringInternalSignature")]
            ParaphRecordedWithHoldOnHolderRank1DuringInternalSignature = 0x2B07, //parap ah1
            [EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringInternalSignature")]
            ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringInternalSignature = 0x2B08, //parap rah1
            [EnumMember(Value = "ParaphRecordedWithRefusalHolderRank2DuringInternalSignature")]
            ParaphRecordedWithRefusalHolderRank2DuringInternalSignature = 0x2B09,    //parap rh2
            [EnumMember(Value = "SignedWithPartialRefusalHolderRank1DuringInternalSignature")]
            SignedWithPartialRefusalHolderRank1DuringInternalSignature = 0x2B0A, //sprh1if
            [EnumMember(Value = "SignedHolderRank1DuringInternalSignature")]
            SignedHolderRank1DuringInternalSignature = 0x2B0B,   //sh1if
            [EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringInternalSignatureAndArchived")]
            SignedWithPartialRefusalHolderRank2DuringInternalSignatureAndArchived = 0x2B0C, //sprh2ifA
            [EnumMember(Value = "SignedWithPartialRefusalDuringInternalSignatureAndArchived")]
            SignedWithPartialRefusalDuringInternalSignatureAndArchived = 0x2B0D,     //sprifA
            [EnumMember(Value = "SignedHolderRank2DuringInternalSignatureAndArchived")]
            SignedHolderRank2DuringInternalSignatureAndArchived = 0x2B0E,   //sh2ifA
            [EnumMember(Value = "SignedDuringInternalSignatureAndArchived")]
            SignedDuringInternalSignatureAndArchived = 0x2B0F,               //sifA
            [EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringInternalSignature")]
            SignedWithPartialRefusalHolderRank2DuringInternalSignature = 0x2B10, //sprh2if
            [EnumMember(Value = "SignedWithPartialRefusalDuringInternalSignature")]
            SignedWithPartialRefusalDuringInternalSignature = 0x2B11,   //sprif
            [EnumMember(Value = "SignedHolderRank2DuringInternalSignature")]
            SignedHolderRank2DuringInternalSignature = 0x2B12,          //sh2if
            [EnumMember(Value = "SignedDuringInternalSignature")]
            SignedDuringInternalSignature = 0x2B13,                     //sif
            [EnumMember(Value = "TotalRefusalHolderRank1ForRealSignature")]
            TotalRefusalHolderRank1ForRealSignature = 0x2B14,           //rhr1f
            [EnumMember(Value = "TotalRefusalHolderRank2ForRealSignature")]
            TotalRefusalHolderRank2ForRealSignature = 0x2B15,           //rhr2f
            [EnumMember(Value = "TotalRefusalHolderForRealSignature")]
            TotalRefusalHolderForRealSignature = 0x2B16,                //rhf
            [EnumMember(Value = "SignedWithPartialRefusalHolderRank1DuringRealSignature")]
            SignedWithPartialRefusalHolderRank1DuringRealSignature = 0x2B17,  //sprh1rf
            [EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringRealSignature")]
            SignedWithPartialRefusalHolderRank2DuringRealSignature = 0x2B18,  //sprh2rf
            [EnumMember(Value = "SignedWithPartialRefusalDuringRealSignature")]
            SignedWithPartialRefusalDuringRealSignature = 0x2B19,       //sprrf
            [EnumMember(Value = "SignedHolderRank1DuringRealSignature")]
            SignedHolderRank1DuringRealSignature = 0x2B1A,              //sh1rf
            [EnumMember(Value = "SignedHolderRank2DuringRealSignature")]
            SignedHolderRank2DuringRealSignature = 0x2B1B,              //sh2rf
            [EnumMember(Value = "SignedDuringRealSignature")]
            SignedDuringRealSignature = 0x2B1C,                         //srf
            [EnumMember(Value = "ParaphRecordedWithRefusalDuringRealSignature")]
            ParaphRecordedWithRefusalDuringRealSignature = 0x2B1D, //parapr
            [EnumMember(Value = "ParaphRecordedWithHoldOnDuringRealSignature")]
            ParaphRecordedWithHoldOnDuringRealSignature = 0x2B1E,   //parapa
            [EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnDuringRealSignature")]
            ParaphRecordedWithRefusalAndHoldOnDuringRealSignature = 0x2B1F, //parapra
            [EnumMember(Value = "ParaphRecordedWithRefusalHolderRank1DuringRealSignature")]
            ParaphRecordedWithRefusalHolderRank1DuringRealSignature = 0x2B20,   //parapr1
            [EnumMember(Value = "ParaphRecordedWithHoldOnHolderRank1DuringRealSignature")]
            ParaphRecordedWithHoldOnHolderRank1DuringRealSignature = 0x2B21,   //parapa1
            [EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringRealSignature")]
            ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringRealSignature = 0x2B22, //parapra1
            [EnumMember(Value = "ParaphRecordedWithRefusalHolderRank2DuringRealSignature")]
            ParaphRecordedWithRefusalHolderRank2DuringRealSignature = 0x2B23,        //parapr2
            [EnumMember(Value = "CancelledDuringInternalSignature")]
            CancelledDuringInternalSignature = 0x2B24,  //aif
            /// <summary>
            /// deljob2 refuses to delete a job in this state ("cancel already done").
            /// </summary>
            [EnumMember(Value = "CancelledDuringRealSignature")]
            CancelledDuringRealSignature = 0x2B25,    //arf
            [EnumMember(Value = "WaitingTransmissionAfterInternalSignature")]
            WaitingTransmissionAfterInternalSignature = 0x2B26,  //pmif
            /// <summary>
            /// deljob2 refuses to delete a job in this state ("bank transmission in progress").
            /// </summary>
            [EnumMember(Value = "WaitingTransmissionAfterRealSignature")]
            WaitingTransmissionAfterRealSignature = 0x2B27,      //pmrf
            [EnumMember(Value = "BlockedPreparationForInternalSignature")]
            BlockedPreparationForInternalSignature = 0x2B28, //if
            [EnumMember(Value = "BlockedPreparationForRealSignature")]
            BlockedPreparationForRealSignature = 0x2B29        //rf

        }
        /// <summary>
        /// Which fields are filled depends on the branch taken in getjobstatus2. Fields left unset
        /// serialize as null for strings and 0 for numbers.
        /// </summary>
        public class JobStatusResponse
        {
            /// <summary>
            /// Stays Recorded (0) when the status XML does not contain exactly one jobstatus
            /// element.
            /// </summary>
            public Jobstatus state { get; set; }

            public string timestate { get; set; }

            public int percent { get; set; }
            /// <summary>
            /// Parsed with int.Parse from the ptcrc element, so a non-numeric value raises
            /// FormatException and the action answers 400.
            /// </summary>
            public int ptcrc { get; set; }

            // the full ptcrc (base 64 encoded)
            public string fullptcrc { get; set; }

            // the full technical response (base 64 encoded)
            public string fulltechrc { get; set; }
        }

        /// <summary>
        ///     Retour d'état d'une commande SFB
        /// </summary>
        /// <response code="200">Job status provided</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("getjobstatus")]
        [HttpPost]
        [ResponseType(typeof(JobStatusResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobStatusResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getjobstatus(JobID oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                var r = getjobstatus2(oQuery);
                return Ok(r);
            }
            catch (CalneZo.ForbiddenException)
            {
                // Only the status code is returned here; the ForbiddenException message is not
                // passed to the client.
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
        /// Reads the job's status XML and fills the response from one of three shapes. If idcomm is
        /// present, the state comes from the linked job, and percent and the return codes come from
        /// it only if its XML has one jobstatus node. If there is no timestate, timestate is taken
        /// from comtimestate and the progress fields come from the same node. If timestate is
        /// present, timestate is taken from it and progress is reset to 0 with empty return codes.
        /// </summary>
        private JobStatusResponse getjobstatus2(JobID oQuery)
        {
            JobStatusResponse r = new JobStatusResponse();
            // A new File instance is created per call. Dsn and ServerName must be set before
            // GetJobStatus is called.
            SERVERCOMLib.File o = new SERVERCOMLib.File();
            o.Dsn = (this.ActionContext.ActionArguments["ConnectionString"] as string);
            o.ServerName = (this.ActionContext.ActionArguments["Tenant"] as string);

            try
            {
                // retour status envoi

                string t_sJobStatus = o.GetJobStatus(RequestID: oQuery.id);
                XmlDocument doc = new XmlDocument();
                // With no resolver, LoadXml does not fetch external DTDs or entities referenced by
                // the returned XML.
                doc.XmlResolver = null;
                doc.LoadXml(t_sJobStatus);
                var node = doc.SelectNodes("//jobstatus");
                // With zero or several jobstatus elements, nothing is filled and the default
                // response (state Recorded, percent 0) is returned.
                if (node.Count == 1)
                {
                    if ((node[0]["timestate"]) != null)
                    {
                        // a job of the signature workflow is shown to the users of its entity only, as deljob checks
                        string entitycode = "", holdercode = "", guid = "";
                        // The outputs are discarded. The call is made for its check:
                        // GetAliasFromRef throws ForbiddenException when the reference is not
                        // linked to the caller's CodeID, and the action answers 403. A missing ref
                        // element throws NullReferenceException instead, giving 400.
                        GetAliasFromRef(reftfi: node[0]["ref"].InnerText, entitycode: ref entitycode, holdercode: ref holdercode, guid: ref guid);
                    }
                    // This parse also runs for jobs with idcomm, so an unparseable state on the
                    // preparation job fails the call before the linked job is read.
                    r.state = (Jobstatus)Enum.Parse(typeof(Jobstatus), node[0]["state"].InnerText);

                    // Having idcomm means the first job only prepared another one, so the state,
                    // progress and return codes are taken from the job whose id idcomm holds.
                    if (node[0]["idcomm"] != null)
                    {
                        // c'est un job de preparation de jobs
                        // on trouve le status du job de transmission
                        string idjob2 = node[0]["idcomm"].InnerText;
                        // A second round trip to the same File object, asking for the status of
                        // the linked job.
                        string r2 = o.GetJobStatus(RequestID: idjob2);
                        // LoadXml replaces the whole content of doc, so only the linked job's XML
                        // is searched from here on.
                        doc.LoadXml(r2);
                        var node2 = doc.SelectNodes("//jobstatus");
                        // If the linked job's XML does not have exactly one jobstatus node, the
                        // first job's state is kept, and percent and ptcrc stay 0.
                        if (node2.Count == 1)
                        {
                            r.state = (Jobstatus)Enum.Parse(typeof(Jobstatus), node2[0]["state"].InnerText);
                            // percent and ptcrc are required here: a missing element throws
                            // NullReferenceException, and a non-numeric one throws
                            // FormatException, both giving 400.
                            r.percent = int.Parse(node2[0]["percent"].InnerText);
                            r.ptcrc = int.Parse(node2[0]["ptcrc"].InnerText);
                            if (node2[0]["fullptcrc"] != null)
                                r.fullptcrc = node2[0]["fullptcrc"].InnerText;
                            if (node2[0]["fulltechrc"] != null)
                                r.fulltechrc = node2[0]["fulltechrc"].InnerText;
                        }
                    }
                    else
                    {
                        // Without timestate, timestate is taken from comtimestate, and percent,
                        // ptcrc and the optional base64 return codes come from the same node.
                        if ((node[0]["timestate"]) == null)
                        {
                            r.timestate = node[0]["comtimestate"].InnerText;
                            r.percent = int.Parse(node[0]["percent"].InnerText);
                            r.ptcrc = int.Parse(node[0]["ptcrc"].InnerText);
                            if (node[0]["fullptcrc"] != null)
                                r.fullptcrc = node[0]["fullptcrc"].InnerText;
                            if (node[0]["fulltechrc"] != null)
                                r.fulltechrc = node[0]["fulltechrc"].InnerText;
                        }
                        else
                        {
                            // With timestate present, only the state and timestate are reported.
                            // Progress is forced to 0 and both return codes are set to empty
                            // strings, not left null.
                            r.timestate = node[0]["timestate"].InnerText;
                            r.percent = 0;
                            r.ptcrc = 0;
                            r.fullptcrc = ""; r.fulltechrc = "";
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return r;
        }

        /// <summary>
        /// One entry of the detailed status list; holdername is empty in the fallback entry built
        /// by getjobstatuslist2.
        /// </summary>
        public class JobStatusList
        {
            public Jobstatus state { get; set; }

            public string timestate { get; set; }

            public string holdername { get; set; }
        }

        public class JobStatusListResponse
        {
            /// <summary>
            /// Initialized here, so the serialized list is an empty array rather than null when no
            /// items are found.
            /// </summary>
            public List<JobStatusList> jobstatus = new List<JobStatusList>();
        }
        /// <summary>
        ///     Retour d'état d'une commande SFB (détails)
        /// </summary>
        /// <response code="200">Job status provided</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("getjobstatuslist")]
        [HttpPost]
        [ResponseType(typeof(JobStatusListResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobStatusListResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getjobstatuslist(JobID oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                var r = getjobstatuslist2(oQuery);
                return Ok(r);
            }
            catch (CalneZo.ForbiddenException)
            {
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
        /// Builds the detailed list from GetPDSListStatus, one entry per item element. If any step
        /// inside the try fails with HRESULT 0x80070057 (E_INVALIDARG), it falls back to a single
        /// entry built from GetJobStatus. Any other exception propagates to the action.
        /// </summary>
        private JobStatusListResponse getjobstatuslist2(JobID oQuery)
        {
            JobStatusListResponse r = new JobStatusListResponse();
            SERVERCOMLib.File o = new SERVERCOMLib.File();
            o.Dsn = (this.ActionContext.ActionArguments["ConnectionString"] as string);
            o.ServerName = (this.ActionContext.ActionArguments["Tenant"] as string);
            try
            {
                // The returned status is discarded. The call is made so that its reference check
                // and parsing errors abort the listing before GetPDSListStatus is called.
                getjobstatus2(oQuery);
                // retour status liste
                string t_sJobStatus = o.GetPDSListStatus(RequestID: oQuery.id);
                var xmldoc = new XmlDocument { XmlResolver = null };
                xmldoc.LoadXml(t_sJobStatus);
                // Each item must have state, timestate and holdername children; a missing one
                // throws NullReferenceException and the request answers 400. No items gives an
                // empty list.
                foreach (XmlNode node in xmldoc.SelectNodes("//jobliststatus/item"))
                {
                    JobStatusList item = new JobStatusList();
                    item.state = (Jobstatus)Enum.Parse(typeof(Jobstatus), node["state"].InnerText);
                    item.timestate = node["timestate"].InnerText;
                    item.holdername = node["holdername"].InnerText;
                    r.jobstatus.Add(item);
                }
            }
            catch (Exception e) when (e.HResult == unchecked ((int)0x80070057))
            {
                // Entries added before the failure are not removed, so the fallback entry is
                // appended after them.
                JobStatusList item = new JobStatusList();
                item.state = Jobstatus.UnDeterminated;
                // The fallback uses the File object created in this method, not the one used
                // inside getjobstatus2.
                string t_sJobStatus = o.GetJobStatus(RequestID: oQuery.id);
                XmlDocument doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(t_sJobStatus);
                var node = doc.SelectNodes("//jobstatus");
                // When the XML lacks exactly one jobstatus node, the entry keeps UnDeterminated
                // with null timestate and holdername.
                if (node.Count == 1)
                {
                    item.state = (Jobstatus)Enum.Parse(typeof(Jobstatus), node[0]["state"].InnerText);
                    // The fallback reads comtimestate even if the node also has a timestate
                    // element; if comtimestate is missing, NullReferenceException leaves the catch
                    // block and the action answers 400.
                    item.timestate = node[0]["comtimestate"].InnerText;
                    item.holdername = "";
                }
                // Exactly one entry is added by the fallback, whatever the XML contained.
                r.jobstatus.Add(item);
            }
            catch (Exception)
            {
                throw;
            }
            return r;
        }
        //***************************************************************************************************

        public class DeleteJob : JobID
        {
            /// <summary>
            /// Optional. deljob2 UTF-8 encodes it to base64 inside the NOTEANNULATION element, and
            /// treats null as an empty string.
            /// </summary>
            public string comment { get; set; }
        }


        /// <summary>
        ///     Destruction d'un job avant la séquence de transfert technique
        /// </summary>
        /// <response code="200">Job suppressed successfully submitted</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("deljob")]
        [HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult deljob(DeleteJob oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                deljob2(oQuery);
                return Ok();
            }
            catch (CalneZo.ForbiddenException)
            {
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
        /// Cancels a job only while it still has a timestate and no idcomm, its reference is set,
        /// and it is neither already cancelled nor waiting for transmission. The owner check
        /// through GetAliasFromRef must pass. The document is then locked and deleted through the
        /// XSAPI classes. Each refusal throws an Exception whose message the action returns with
        /// 400.
        /// </summary>
        private void deljob2(DeleteJob oQuery)
        {
            string cTenant = this.ActionContext.ActionArguments["Tenant"] as string;
            // The workgroup name is read from the tenant's configuration and is passed to
            // ChangeWorkgroupAndGetGUID before the document manager is used.
            string cWorkGroup = MyConfig.AppSettings(cTenant, "UmapiWorkGroup");

            SERVERCOMLib.File o = new SERVERCOMLib.File();
            o.Dsn = (this.ActionContext.ActionArguments["ConnectionString"] as string);
            o.ServerName = cTenant;

            try
            {
                // delete du batch si c'est possible
                string t_sJobStatus = o.GetJobStatus(RequestID: oQuery.id);
                XmlDocument doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(t_sJobStatus);
                var node = doc.SelectNodes("//jobstatus");
                // When the XML has zero or several jobstatus nodes, none of the checks run,
                // nothing is deleted, and the action still answers 200.
                if (node.Count == 1)
                {
                    // The idcomm check comes first, so a preparation job is refused even when it
                    // also carries a timestate.
                    if (node[0]["idcomm"] != null)
                    {
                        // c'est un job de preparation de job
                        throw new Exception("bank transmission already done");
                    }
                    // A missing timestate is the shape getjobstatus2 reports with comtimestate,
                    // and here it is treated as already transmitted.
                    if ((node[0]["timestate"]) == null)
                    {
                        // deja transmis
                        throw new Exception("bank transmission already done");
                    }

                    // pas de transmission effectuée, on peut détruire le job

                    string reference = node[0]["ref"].InnerText;                               // la reference
                    // Parsed before the reference check, so an unknown state name fails with 400
                    // even when the reference is empty.
                    Jobstatus jobstatus = (Jobstatus)Enum.Parse(typeof(Jobstatus), node[0]["state"].InnerText);

                    if (string.IsNullOrEmpty(reference))
                        throw new Exception("reference not defined");

                    // test si les signataires ont deja annulé le fichier
                    if (jobstatus == Jobstatus.CancelledDuringRealSignature)
                        throw new Exception("cancel already done");

                    // exclu les fichiers en cours d'envoi
                    if (jobstatus == Jobstatus.WaitingTransmissionAfterRealSignature)
                        throw new Exception("bank transmission in progress");

                    // decomposer la reference PDSREF
                    string entitycode = "";
                    string holdercode = "";
                    string guid = "";
                    // Throws ForbiddenException (403) when the reference does not belong to the
                    // caller. Otherwise it supplies the entity and holder used for the document
                    // manager, and the GUID placed in the delete request.
                    GetAliasFromRef(reftfi: reference, entitycode: ref entitycode, holdercode: ref holdercode, guid: ref guid);

                    XSAPIConnect oConnect = new XSAPIConnect();
                    // ConnexionGUID, used by UserLockFileList below, is read after this call.
                    oConnect.ChangeWorkgroupAndGetGUID(cWorkGroup, cTenant);
                    XSAPIDocManager oXSDocMgr = new XSAPIDocManager()
                    {
                        Entity = entitycode,
                        UserName = holdercode
                    };
                    string doccode;
                    // A result of 0 means failure, and then DeleteFile is skipped. Both lock and
                    // delete failures end at the check below with the manager's ErrorString.
                    var ok = oXSDocMgr.UserLockFileList(8, reference, oConnect.ConnexionGUID);
                    if (ok != 0)
                    {
                        doccode = "<PDSREF>" + reference + "<GUID>" + guid + "</GUID></PDSREF>";
                        // For reference "R1", guid "G1" and comment "ok" this yields
                        // "<PDSREF>R1<GUID>G1</GUID></PDSREF><NOTEANNULATION>b2s=</NOTEANNULATION>".
                        doccode = doccode+ "<NOTEANNULATION>"+Convert.ToBase64String(Encoding.UTF8.GetBytes(oQuery.comment ?? ""))+"</NOTEANNULATION>";
                        ok = oXSDocMgr.DeleteFile(doccode);
                    }

                    // Reached with 0 either from a failed lock or from a failed DeleteFile; the
                    // ErrorString text becomes the 400 message.
                    if (ok == 0)
                        throw new Exception(oXSDocMgr.ErrorString);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        // On décompose la référence P5 pour retrouver les aliases entités et titulaires
        private void GetAliasFromRef(string reftfi, ref string entitycode, ref string holdercode, ref string guid)
        {
            // Joins S_TFI, UTILS and IUT to find the holder, entity and file GUID for a reference,
            // but only through a user row whose ID_UTIL equals the caller's CodeID. No matching
            // row raises ForbiddenException, which the actions map to 403.
            bool found = false;
            string lcDbPath = (this.ActionContext.ActionArguments["ConnectionString"] as string);
            string userId = (this.ActionContext.ActionArguments["CodeID"] as string);
            using (OleDbConnection oleCnn = new OleDbConnection(lcDbPath))
            {
                // The connection is disposed when the using block ends, before the not-found check
                // throws.
                oleCnn.MyOpen();
                // verifie avec les tables Utils et Iut que bien un du meme groupe que le user de l'umapi
                OleDbCommand cmd = new OleDbCommand("SELECT DISTINCT IUT.VUNAME,UTILS.VPNAME,S_TFI.GUID_TFI FROM S_TFI,UTILS,IUT \r\nWHERE S_TFI.REF_TFI=? AND S_TFI.VC_TFI=UTILS.VPNAME AND UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=?")
                {
                    Connection = oleCnn
                };
                // OleDb binds "?" placeholders by position, so the reference must be added first
                // and the user id second, matching their order in the SQL.
                cmd.Parameters.Add("?", OleDbType.VarChar, 32).Value = reftfi;
                cmd.Parameters.Add("?", OleDbType.VarWChar, 128).Value = userId;
                var rdr = cmd.ExecuteReader();
                // Only the first row is read. Because of DISTINCT, if several rows exist, which
                // one is used depends on the database's row order.
                found = rdr.Read();
                if (found)
                {
                    holdercode = rdr["VUNAME"].ToString().Trim();
                    entitycode = rdr["VPNAME"].ToString().Trim();
                    guid = rdr["GUID_TFI"].ToString().Trim();
                }
                rdr.Close();
                cmd.Dispose();
            }
            // Raised after the connection is closed; all three outputs keep their incoming values
            // in that case.
            if (!found)
                throw new ForbiddenException("User information from reference mismatch");
        }
        //***************************************************************************************************

        public class RetryJob : JobID
        {
            /// <summary>
            /// When empty or omitted, retryjob2 sets the option value instead of passing a new
            /// reference.
            /// </summary>
            [MaxLength(50)]
            public string reference { get; set; }
        }

        /// <summary>
        ///     Réémission d'un fichier à DES Sage pour dépôt.
        /// </summary>
        /// <response code="201">A job has been successfully submitted.</response>
        /// <response code="400">Syntax errors in query parameters or invalid parameters (missing or incorrect).</response>
        /// <response code="401">UMAPI basic authentication failure (user/password).</response>
        /// <response code="403">Forbidden.</response>
        /// <response code="500">Internal Server Error.</response>
        [Route("retryjob")]
        [HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult retryjob(RetryJob oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return BadRequest(ModelState);
                retryjob2(oQuery);
                return Ok();
            }
            catch (CalneZo.ForbiddenException)
            {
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
        /// Resends the original file of a job. It reads the job's ref, looks up the latest transfer
        /// for that reference, loads entity, service, client, file id and transfer id into the File
        /// object, sets protocol and reference options, and calls ReSend. When the status XML lacks
        /// exactly one jobstatus node, nothing is sent and the action answers 200.
        /// </summary>
        private void retryjob2(RetryJob oQuery)
        {
            SERVERCOMLib.File o = new SERVERCOMLib.File();
            o.Dsn = (this.ActionContext.ActionArguments["ConnectionString"] as string);
            o.ServerName = (this.ActionContext.ActionArguments["Tenant"] as string);
            try
            {
                // solde du job
                string t_sJobStatus = o.GetJobStatus(RequestID: oQuery.id);
                XmlDocument doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(t_sJobStatus);
                var node = doc.SelectNodes("//jobstatus");
                // Unlike deljob2, no idcomm or timestate check is made here; any job with a single
                // jobstatus node and a ref element proceeds.
                if (node.Count == 1)
                {
                    // Recuperation du contrat/fichier uniquement pour verifier que celui-ci est toujours valide
                    string cNumTFI = node[0]["ref"].InnerText;   // la reference du job (pas celle du fichier !)
                    string entity = "";
                    string service = "";
                    string client = "";
                    string fileid = "";
                    string hstid = "";
                    // Throws ForbiddenException (403) when no transfer row with a file id exists
                    // for the reference.
                    GetContractFromRef(reftfi: cNumTFI, entitycode: ref entity, servicode: ref service, clientcode: ref client, fileid: ref fileid, hstid: ref hstid);
                    //***********************

                    // On reenvoi le fichier original, qui peut etre different du fichier clone.
                    o.EntityName = entity;
                    o.ServiceName = service;
                    o.ClientName = client;
                    // Both ids are parsed with int.Parse; an empty or non-numeric hstid raises
                    // FormatException and the request answers 400.
                    o.FileID = int.Parse(fileid);
                    o.HstId = int.Parse(hstid);

                    // The same constant as SFBProtocol.Ebics in the send request.
                    o.Protocol = 0x10000000;
                    // Either the option is set or the new reference is assigned, never both.
                    if (string.IsNullOrEmpty(oQuery.reference))
                    {
                        o.Options = 2048;           // pas de recalcul de reference
                    }
                    else
                    {
                        o.Reference = oQuery.reference;
                    }

                    // Called only after all properties above are set, since ReSend works from the
                    // state of this File object.
                    o.ReSend();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        // recupere informations PDS à partir de la reference TFI
        private void GetContractFromRef(string reftfi, ref string entitycode, ref string servicode, ref string clientcode, ref string fileid, ref string hstid)
        {
            // Returns the file id, transfer id, entity, service and client code of the most recent
            // transfer recorded for a reference. A missing row, or an empty IDFIC in that row,
            // raises ForbiddenException.
            bool found = false;

            using (OleDbConnection oleCnn = new OleDbConnection((this.ActionContext.ActionArguments["ConnectionString"] as string)))
            {
                oleCnn.MyOpen();
                // verifie avec les tables
                OleDbCommand cmd = new OleDbCommand("SELECT TOP 1 WMFILE.IDFIC,HST_TRF.HSTID,WMFILE.VPNAME,WMFILE.VXNAME,WMFILE.VCNAME\r\nFROM WMFILEDE WMFILE,HST_TRF WHERE REFTFI=? AND WMFILE.IDFIC=HST_TRF.IDFICVFS\r\nORDER BY HST_TRF.DATETIME DESC")
                {
                    Connection = oleCnn
                };
                // The single positional parameter is the job reference, matched against REFTFI.
                cmd.Parameters.Add("?", OleDbType.VarChar, 32).Value = reftfi;

                var rdr = cmd.ExecuteReader();
                // TOP 1 with ORDER BY HST_TRF.DATETIME DESC means only the latest transfer row is
                // read.
                found = rdr.Read();
                if (found)
                {
                    fileid = rdr["IDFIC"].ToString().Trim();
                    hstid = rdr["HSTID"].ToString().Trim();
                    entitycode = rdr["VPNAME"].ToString().Trim();
                    servicode = rdr["VXNAME"].ToString().Trim();
                    clientcode = rdr["VCNAME"].ToString().Trim();
                    // A row whose IDFIC trims to empty counts as not found, even though the other
                    // outputs were already overwritten.
                    found = !string.IsNullOrEmpty(fileid);
                }
                rdr.Close();
                cmd.Dispose();
            }
            // Thrown after the connection has been disposed by the using block.
            if (!found)
                throw new ForbiddenException("Contract information from reference mismatch");
        }

    }
}
