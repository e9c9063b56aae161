/*
 * Exposes six POST endpoints under v1/pdssa. They hand uploaded files to SERVERCOMLib.File and
 * read back job state, status lists, ticket files and a work-page URL. Each public action checks
 * model validation and calls a private method of the same name ending in 2. It maps
 * ForbiddenException to 403, UnauthorizedAccessException to 401, and any other exception to 400
 * with the exception message. Methods that build a SERVERCOMLib.File read the "ConnectionString"
 * and "Tenant" entries of ActionContext.ActionArguments, so these must be placed there before the
 * action runs. Uploads return the server's job id, which the status and ticket endpoints take back
 * as JobIDPdssa.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json;
using System.Xml;

using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
	/// <summary>
	/// The route prefix and the role and group attributes sit on the class, so they apply alike to
	/// all six actions below.
	/// </summary>
	[RoutePrefix("v1/pdssa")]
	[GroupName("Simple Production Api")]
	[UmapiRole(UmapiRoleLevel.SimpleApi)]
	public class PdssaController : ApiController
	{
		//===========================================================================================
		#region Methods API
		//===========================================================================================
		#region AddFile
		// --------------------------------------------------------------------------
		public class AddPdssaStandardQuery
		{
			/// <summary>
			/// RegularExpressionAttribute passes only when the match spans the whole value, so the
			/// unanchored first alternative still means exactly the literal $AA$. Otherwise the
			/// value must be 1 to 8 letters, digits or underscores: "ENT_01" passes, while "X$AA$"
			/// fails because its match starts at index 1.
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			/// <summary>
			/// Unlike servicecode, any character except a newline is allowed here, from 1 to 8 of
			/// them.
			/// </summary>
			[Required]
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			/// <summary>
			/// Cast to int when assigned to SERVERCOMLib.File.Protocol, so the enum's numeric value
			/// is what the server receives. EnumDataType rejects numbers that are not defined
			/// members.
			/// </summary>
			[Required]
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(Protocol))]
			public Protocol protocol { get; set; }
			/// <summary>
			/// Optional; a null value skips the pattern check, and a present value may hold 0 to 8
			/// characters.
			/// </summary>
			[RegularExpression(@"^.{0,8}$")]
			public string application { get; set; }
			/// <summary>
			/// reference and the ten extreference fields are copied unchanged to Reference and
			/// Reference0 to Reference9 of the server file object. Each is capped at 128
			/// characters.
			/// </summary>
			[MaxLength(128)]
			public string reference { get; set; }
			[MaxLength(128)]
			public string extreference0 { get; set; }
			[MaxLength(128)]
			public string extreference1 { get; set; }
			[MaxLength(128)]
			public string extreference2 { get; set; }
			[MaxLength(128)]
			public string extreference3 { get; set; }
			[MaxLength(128)]
			public string extreference4 { get; set; }
			[MaxLength(128)]
			public string extreference5 { get; set; }
			[MaxLength(128)]
			public string extreference6 { get; set; }
			[MaxLength(128)]
			public string extreference7 { get; set; }
			[MaxLength(128)]
			public string extreference8 { get; set; }
			[MaxLength(128)]
			public string extreference9 { get; set; }
			[MaxLength(50)]
			public string description { get; set; }
			public bool useinternalworkflow { get; set; }
			public bool useprepauto { get; set; }
			/// <summary>
			/// Defaults to true, so a body that omits the field still passes true as the
			/// globalreject argument to AddToPDS or ResetAndAddToPDS. The other three flags default
			/// to false.
			/// </summary>
			public bool globalreject { get; set; } = true;
			/// <summary>
			/// Sent to the server as NoChkDoublon: 1 when true, 0 when false.
			/// </summary>
			public bool authdupfile { get; set; }
			[MaxLength(256)]
			public string filename { get; set; }
			/// <summary>
			/// When this is not CompressionType.None, filedata holds compressed bytes, which the
			/// upload methods decompress before submitting. An omitted value leaves the enum's zero
			/// value.
			/// </summary>
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			/// <summary>
			/// Only the standard base64 alphabet is allowed here. Required rejects an empty string,
			/// so at least one character must be sent. Bad padding or length still passes this
			/// check, then fails in Convert.FromBase64String and comes back as 400.
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
			public string filedata { get; set; }


			//----------------------------------------------
			public void validate()
			{

			}
		}
		/// <summary>
		/// Adds nothing to JobIDPdssa. Its id is the server's FullRequestID, the value later sent
		/// to getstatus, getstatuslist and getticket.
		/// </summary>
		public class JobPdsResponse : JobIDPdssa
		{
		}
		// --------------------------------------------------------------------------
		[Route("addfile")]
		[HttpPost]
		[ResponseType(typeof(JobPdsResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobPdsResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult AddFile([FromBody] AddPdssaStandardQuery oQuery)
		{
			try
			{
				// A 400 from here lists each failing field from the data-annotation attributes;
				// later failures return only an exception message.
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				JobPdsResponse oResult = AddFile2(oQuery);
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				// Must stay last, since it turns every other exception into 400 carrying
				// ex.Message. This covers server errors, bad base64 and a missing ActionArguments
				// key.
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// SERVERCOMLib.File takes a path, not bytes, so the upload is staged on disk. The data is
		/// decoded to a temp file, optionally swapped for a decompressed temp file, and the server
		/// object is filled from the query and request context. It is then submitted and
		/// FullRequestID is returned.
		/// </summary>
		private JobPdsResponse AddFile2(AddPdssaStandardQuery oQuery)
		{
			JobPdsResponse oResult = new JobPdsResponse();

			//---
			string sFileName = Path.GetTempFileName();
			// Path.GetTempFileName has already created an empty file, so WriteAllBytes overwrites
			// it with the decoded bytes.
			File.WriteAllBytes(sFileName, Convert.FromBase64String(oQuery.filedata));
			if ((oQuery.filedatacompression) != MyCompression.CompressionType.None)
			{
				// Decompress writes to its own output path. The compressed file is deleted at once
				// and sFileName is repointed, so the finally block below removes the decompressed
				// file instead.
				string sFileName2 = Path.GetTempFileName();
				MyCompression.Decompress(oQuery.filedatacompression, File.ReadAllBytes(sFileName), sFileName2);
				File.Delete(sFileName);
				sFileName = sFileName2;
			}
			// CREATE File sync	
			SERVERCOMLib.File f = new SERVERCOMLib.File();
			// These come from ActionArguments, not the body. A missing key makes the dictionary
			// indexer throw KeyNotFoundException, answered with 400, and a value that is not a
			// string becomes null through the as cast.
			f.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			f.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			// This endpoint names the target by EntityName; AddFilebybic2 sets BicCode instead and
			// leaves EntityName unset.
			f.EntityName = oQuery.entitycode;
			f.ServiceName = oQuery.servicecode;
			f.ClientName = oQuery.clientcode;
			f.Protocol = (int)oQuery.protocol;
			f.ApplicationName = oQuery.application;
			f.Reference = oQuery.reference;
			f.Description = oQuery.description;
			f.LogicalFileName = oQuery.filename;
			f.FileName = sFileName;
			f.NoChkDoublon = oQuery.authdupfile ? 1 : 0;
			f.Reference0 = oQuery.extreference0;
			f.Reference1 = oQuery.extreference1;
			f.Reference2 = oQuery.extreference2;
			f.Reference3 = oQuery.extreference3;
			f.Reference4 = oQuery.extreference4;
			f.Reference5 = oQuery.extreference5;
			f.Reference6 = oQuery.extreference6;
			f.Reference7 = oQuery.extreference7;
			f.Reference8 = oQuery.extreference8;
			f.Reference9 = oQuery.extreference9;
			// No correlated file is linked on this path, so CorrFileID is fixed at 0.
			f.CorrFileID = 0;
			try
			{
				// Read inside the try, so a missing UserName entry still reaches the finally block
				// and the staged file is deleted.
				string sUserName = ActionContext.ActionArguments["UserName"] as string;
				// The multi-tenant flag picks ResetAndAddToPDS over AddToPDS. Both receive the
				// same arguments, with the trailing 0 and false fixed for this endpoint.
				if (JsonRestDevice.bUseMultiTenant)
				{
					f.ResetAndAddToPDS(sUserName, oQuery.useinternalworkflow, oQuery.useprepauto, oQuery.globalreject, 0, false);
				}
				else
				{
					f.AddToPDS(sUserName, oQuery.useinternalworkflow, oQuery.useprepauto, oQuery.globalreject, 0, false);
				}
				// Read only after a submit that did not throw; on failure no id is set and the
				// exception travels up to AddFile.
				oResult.id = f.FullRequestID;
			}
			catch (Exception)
			{
				// Rethrows with the original stack, so AddFile's catch clauses choose the status
				// code after the finally block has run.
				throw;
			}
			finally
			{
				// Deletion errors are swallowed so that cleanup cannot replace the real result or
				// exception.
				try { File.Delete(sFileName); }
				catch { }
			}

			return oResult;
		}
		#endregion
		#region AddFileByBic
		// --------------------------------------------------------------------------
		public class AddPdsbyBicsaStandardQuery
		{
			/// <summary>
			/// As with entitycode, the whole value must match: exactly 8 or 11 letters or digits.
			/// For a 10-character value the engine matches the first 8 and skips the 3-character
			/// group. The match is then shorter than the input, so validation fails.
			/// </summary>
			[Required]
			[RegularExpression(@"[a-zA-Z0-9]{8}([a-zA-Z0-9]{3})?")]
			public string biccode { get; set; }
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			[Required]
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			[Required]
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(Protocol))]
			public Protocol protocol { get; set; }
			[RegularExpression(@"^.{0,8}$")]
			public string application { get; set; }
			[MaxLength(128)]
			public string reference { get; set; }
			[MaxLength(128)]
			public string extreference0 { get; set; }
			[MaxLength(128)]
			public string extreference1 { get; set; }
			[MaxLength(128)]
			public string extreference2 { get; set; }
			[MaxLength(128)]
			public string extreference3 { get; set; }
			[MaxLength(128)]
			public string extreference4 { get; set; }
			[MaxLength(128)]
			public string extreference5 { get; set; }
			[MaxLength(128)]
			public string extreference6 { get; set; }
			[MaxLength(128)]
			public string extreference7 { get; set; }
			[MaxLength(128)]
			public string extreference8 { get; set; }
			[MaxLength(128)]
			public string extreference9 { get; set; }
			[MaxLength(50)]
			public string description { get; set; }
			public bool useinternalworkflow { get; set; }
			public bool useprepauto { get; set; }
			public bool globalreject { get; set; } = true;
			public bool authdupfile { get; set; }
			[MaxLength(256)]
			public string filename { get; set; }
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
			public string filedata { get; set; }


			//----------------------------------------------
			public void validate()
			{

			}
		}
		// --------------------------------------------------------------------------
		[Route("addfilebybic")]
		[HttpPost]
		[ResponseType(typeof(JobPdsResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobPdsResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult AddFilebybic([FromBody] AddPdsbyBicsaStandardQuery oQuery)
		{
			// Same flow and error mapping as AddFile; only the query type and the private method
			// differ.
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				JobPdsResponse oResult = AddFilebybic2(oQuery);
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Matches AddFile2 step for step except that the target goes in BicCode, not EntityName.
		/// Changes to staging, cleanup or the submit call must therefore be made in both methods.
		/// </summary>
		private JobPdsResponse AddFilebybic2(AddPdsbyBicsaStandardQuery oQuery)
		{
			JobPdsResponse oResult = new JobPdsResponse();

			//---
			string sFileName = Path.GetTempFileName();
			File.WriteAllBytes(sFileName, Convert.FromBase64String(oQuery.filedata));
			if ((oQuery.filedatacompression) != MyCompression.CompressionType.None)
			{
				string sFileName2 = Path.GetTempFileName();
				MyCompression.Decompress(oQuery.filedatacompression, File.ReadAllBytes(sFileName), sFileName2);
				File.Delete(sFileName);
				sFileName = sFileName2;
			}
			// CREATE File sync
			SERVERCOMLib.File f = new SERVERCOMLib.File();
			f.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			f.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			// ajout biccode
			f.BicCode = oQuery.biccode;

			f.ServiceName = oQuery.servicecode;
			f.ClientName = oQuery.clientcode;
			f.Protocol = (int)oQuery.protocol;
			f.ApplicationName = oQuery.application;
			f.Reference = oQuery.reference;
			f.Description = oQuery.description;
			f.LogicalFileName = oQuery.filename;
			f.FileName = sFileName;
			f.NoChkDoublon = oQuery.authdupfile ? 1 : 0;
			f.Reference0 = oQuery.extreference0;
			f.Reference1 = oQuery.extreference1;
			f.Reference2 = oQuery.extreference2;
			f.Reference3 = oQuery.extreference3;
			f.Reference4 = oQuery.extreference4;
			f.Reference5 = oQuery.extreference5;
			f.Reference6 = oQuery.extreference6;
			f.Reference7 = oQuery.extreference7;
			f.Reference8 = oQuery.extreference8;
			f.Reference9 = oQuery.extreference9;
			f.CorrFileID = 0;
			try
			{
				string sUserName = ActionContext.ActionArguments["UserName"] as string;
				if (JsonRestDevice.bUseMultiTenant)
				{
					f.ResetAndAddToPDS(sUserName, oQuery.useinternalworkflow, oQuery.useprepauto, oQuery.globalreject, 0, false);
				}
				else
				{
					f.AddToPDS(sUserName, oQuery.useinternalworkflow, oQuery.useprepauto, oQuery.globalreject, 0, false);
				}
				oResult.id = f.FullRequestID;
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				try { File.Delete(sFileName); }
				catch { }
			}

			return oResult;
		}
		#endregion
		//===========================================================================================
		#region GetStatus
		// --------------------------------------------------------------------------
		public class JobIDPdssa
		{
			/// <summary>
			/// Required turns an absent or empty id into a 400 before any server call; no format is
			/// checked beyond that.
			/// </summary>
			[Required]
			public string id { get; set; }
			//----------------------------------------------
			public void validate()
			{

			}
		}
		/// <summary>
		/// getstatus2 fills this only when the reply holds exactly one jobstatus element. jobcomm
		/// stays null unless that element has an idcomm child.
		/// </summary>
		public class JobStatusPdssaResponse
		{
			public JobPdsstatus state { get; set; }
			public string timestate { get; set; }
			public CommsaController.JobIDCommsa jobcomm { get; set; }
		}
		// --------------------------------------------------------------------------
		[Route("getstatus")]
		[HttpPost]
		[ResponseType(typeof(JobStatusPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobStatusPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult getstatus([FromBody] JobIDPdssa oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				JobStatusPdssaResponse oResult = getstatus2(oQuery);
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Asks the server for the job's status as an XML string and copies the children of the
		/// single jobstatus element into the response.
		/// </summary>
		private JobStatusPdssaResponse getstatus2(JobIDPdssa oQuery)
		{
			JobStatusPdssaResponse oResult = new JobStatusPdssaResponse();

			// A new server object is built per request; a status query needs only Dsn and
			// ServerName.
			SERVERCOMLib.File f = new SERVERCOMLib.File();
			f.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			f.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			try
			{
				// LoadXml throws XmlException on malformed text, which AddFile-style mapping in
				// getstatus turns into 400.
				string sJobStatus = f.GetJobStatus(oQuery.id);
				// XmlResolver is null, so the parser does not fetch external resources named in
				// the reply.
				XmlDocument oXmlDoc = new XmlDocument() { XmlResolver = null };
				oXmlDoc.LoadXml(sJobStatus);
				// The // path finds jobstatus elements at any depth, not just at the root.
				XmlNodeList oItemNodeList = oXmlDoc.SelectNodes("//jobstatus");
				// With zero or several matches nothing is copied and the client still gets 200.
				// state is then the enum's zero value, which names no JobPdsstatus member, and
				// timestate and jobcomm are null.
				if (oItemNodeList.Count == 1)
				{
					// Enum.Parse accepts a member name or a numeric string, case-sensitively:
					// "11005" and "PrepareForRealSignature" both give PrepareForRealSignature.
					// Non-numeric text naming no member throws ArgumentException, and a missing
					// state child throws NullReferenceException. Either one becomes 400.
					oResult.state = (JobPdsstatus)Enum.Parse(typeof(JobPdsstatus), oItemNodeList[0]["state"].InnerText);
					oResult.timestate = oItemNodeList[0]["timestate"].InnerText;
					// idcomm is optional, unlike state and timestate, so it is tested before use.
					if (oItemNodeList[0]["idcomm"] != null)
					{
						oResult.jobcomm = new CommsaController.JobIDCommsa();
						oResult.jobcomm.id = oItemNodeList[0]["idcomm"].InnerText;
					}
				}
			}
			catch (Exception)
			{
				throw;
			}
			return oResult;
		}
		// --------------------------------------------------------------------------
		[Route("getstatuslist")]
		[HttpPost]
		[ResponseType(typeof(JobStatusListPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobStatusListPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult getstatuslist([FromBody] JobIDPdssa oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				JobStatusListPdssaResponse oResult = getstatuslist2(oQuery);
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		
		/// <summary>
		/// One entry per item element of the list reply; each item must carry all three children.
		/// </summary>
		public class JobStatusListPdssa
		{
			public JobPdsstatus state { get; set; }
			public string timestate { get; set; }
			public string holdername { get; set; }
		}

		public class JobStatusListPdssaResponse
		{
			/// <summary>
			/// Initialised at construction, so a reply with no items yields an empty list, not
			/// null.
			/// </summary>
			public List<JobStatusListPdssa> jobstatus = new List<JobStatusListPdssa>();
		}
		/// <summary>
		/// Works like getstatus2 but calls GetPDSListStatus and keeps each jobliststatus/item
		/// element in document order.
		/// </summary>
		private JobStatusListPdssaResponse getstatuslist2(JobIDPdssa oQuery)
		{
			JobStatusListPdssaResponse oResult = new JobStatusListPdssaResponse();
			SERVERCOMLib.File f = new SERVERCOMLib.File();
			f.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			f.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			try
			{
				string sJobStatus = f.GetPDSListStatus(oQuery.id);
				XmlDocument oXmlDoc = new XmlDocument() { XmlResolver = null };
				oXmlDoc.LoadXml(sJobStatus);
				foreach (XmlNode oXmlNodeItem in oXmlDoc.SelectNodes("//jobliststatus/item"))
				{
					JobStatusListPdssa i = new JobStatusListPdssa();
					// One item with a missing or unparsable state aborts the whole list with 400,
					// even when earlier items parsed.
					i.state = (JobPdsstatus)Enum.Parse(typeof(JobPdsstatus), oXmlNodeItem["state"].InnerText);
					i.timestate = oXmlNodeItem["timestate"].InnerText;
					i.holdername = oXmlNodeItem["holdername"].InnerText;
					oResult.jobstatus.Add(i);
				}
			}
			catch (Exception)
			{
				throw;
			}
			return oResult;
		}
		#endregion
		#region GetTicket
		/// <summary>
		/// job is required and nests the same id object returned by addfile; the other fields tune
		/// the ticket and the encoding of its bytes.
		/// </summary>
		public class TicketPdssaQuery
		{
			[Required]
			public JobIDPdssa job { get; set; }
			/// <summary>
			/// detailed and code go straight to GetPDFTicket, code after casting the lcode value to
			/// uint.
			/// </summary>
			public bool detailed { get; set; }
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(exportformat))]
			public exportformat format { get; set; }
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(lcode))]
			public lcode code { get; set; }
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			//----------------------------------------------
			public void validate()
			{

			}
		}
		/// <summary>
		/// Inherits filedata and filedatacompression, which getticket2 fills with base64 text and
		/// the compression that was applied.
		/// </summary>
		public class TicketPdssaResponse : CommsaController.FileDataCommsaResponse
		{
		}
		// --------------------------------------------------------------------------
		[Route("getticket")]
		[HttpPost]
		[ResponseType(typeof(TicketPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(TicketPdssaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult getticket([FromBody] TicketPdssaQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				TicketPdssaResponse oResult = getticket2(oQuery);
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Has the server write the ticket into a temp file, reads it back, optionally compresses
		/// it, and returns it as base64. The temp file is removed in the finally block.
		/// </summary>
		private TicketPdssaResponse getticket2(TicketPdssaQuery oQuery)
		{
			TicketPdssaResponse oResult = new TicketPdssaResponse();

			SERVERCOMLib.File f = new SERVERCOMLib.File();
			f.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			f.ServerName = ActionContext.ActionArguments["Tenant"] as string;

			// get generated file if OK
			string sFileName = null;
			try
			{

				// get generated file
				sFileName = Path.GetTempFileName();
				// The server's return value is cast to bool. When it is false, the response goes
				// back with filedata and filedatacompression unset rather than as an error.
				if ((bool)f.GetPDFTicket(oQuery.job.id, sFileName, oQuery.detailed, (uint)oQuery.code))
				{
					byte[] data = File.ReadAllBytes(sFileName);
					// Compress writes to a path, so a second temp file receives the compressed
					// bytes. They are read back into data and that file is deleted at once.
					if ((oQuery.filedatacompression) != MyCompression.CompressionType.None)
					{
						string sFileName2 = null;
						try
						{
							// Assigned inside the try so the inner finally can delete it. If
							// GetTempFileName throws, File.Delete(null) throws too, and that is
							// swallowed.
							sFileName2 = Path.GetTempFileName();
							MyCompression.Compress(oQuery.filedatacompression, data, sFileName2);
							data = File.ReadAllBytes(sFileName2);
						}
						finally { try { File.Delete(sFileName2); } catch { } }
					}
					// Echoes the requested compression so the client knows how to decode filedata.
					// With None, the bytes are the file exactly as the server wrote it.
					oResult.filedatacompression = oQuery.filedatacompression;
					oResult.filedata = Convert.ToBase64String(data);
				}
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				try { File.Delete(sFileName); }
				catch { }
			}
			return oResult;
		}
		#endregion

		#region GetUrlWkPage

		/// <summary>
		/// StringEnumConverter writes and reads these members by their EnumMember texts: send
		/// appears in JSON as "send", rejects as "rejt".
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum wkpagepdstype
		{
			[EnumMember(Value = "prepa")]
			preparation = 0,
			[EnumMember(Value = "sign")]
			signature = 1,
			[EnumMember(Value = "send")]
			send = 2,
			[EnumMember(Value = "rejt")]
			rejects = 3,
			[EnumMember(Value = "afbk")]
			antifraude = 4,
			[EnumMember(Value = "refs")]
			refus = 5,
			[EnumMember(Value = "arch")]
			archive = 6,
			[EnumMember(Value = "lock")]
			verrou = 7,
		}
		public class UrlWkPagePdssaQuery
		{
			[Required]
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(wkpagepdstype))]
			public wkpagepdstype type { get; set; }
			/// <summary>
			/// Only urlcallbackmode.redirectresult changes the reply: the action then redirects
			/// instead of returning the URL as JSON.
			/// </summary>
			[System.ComponentModel.DataAnnotations.EnumDataType(typeof(urlcallbackmode))]
			public urlcallbackmode mode { get; set; }
			/// <summary>
			/// When false, geturlwkpage2 appends &amp;FRAMEMODE=NONE to the built URL.
			/// </summary>
			public bool frame { get; set; }
			//----------------------------------------------
			public void validate()
			{

			}
		}
		/// <summary>
		/// Holds the full work-page address built by geturlwkpage2.
		/// </summary>
		public class UrlWkPagePdssaResponse
		{
			public string url;
		}
		// --------------------------------------------------------------------------
		[Route("geturlwkpage")]
		[HttpPost]
		[ResponseType(typeof(UrlWkPagePdssaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(UrlWkPagePdssaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

		public IHttpActionResult geturlwkpage([FromBody] UrlWkPagePdssaQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				UrlWkPagePdssaResponse oResult = geturlwkpage2(oQuery);
				// Redirect answers 302 Found with the URL in the Location header. A value that is
				// not an absolute URI makes the Uri constructor throw, and the catch below turns
				// that into 400.
				if (oQuery.mode == urlcallbackmode.redirectresult)
				{
					return Redirect(oResult.url);
				}
				return Ok(oResult);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Builds the address from the tenant's OlbUrl setting, a fixed path and a service token
		/// chosen by type. Example: with OlbUrl BASE, type send and frame false, the result is
		/// BASE/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=SENDFRQ&amp;FRAMEMODE=NONE.
		/// </summary>
		private UrlWkPagePdssaResponse geturlwkpage2(UrlWkPagePdssaQuery oQuery)
		{
			UrlWkPagePdssaResponse oResult = new UrlWkPagePdssaResponse();

			try
			{
				// No server object or connection string is used here; the tenant only selects
				// which OlbUrl setting is read.
				oResult.url = MyConfig.AppSettings(ActionContext.ActionArguments["Tenant"] as string, "OlbUrl") + "/cgi/isapi.dll/FrameMain?REDIRECT_SERVICE=";
				// EnumDataType rejects undefined numbers during validation, so each accepted value
				// lands in one of these eight cases.
				switch (oQuery.type)
				{
					case wkpagepdstype.preparation: oResult.url += "PREPAREFRQ"; break;
					case wkpagepdstype.signature: oResult.url += "SIGNFRQ"; break;
					case wkpagepdstype.send: oResult.url += "SENDFRQ"; break;
					case wkpagepdstype.rejects: oResult.url += "REJECTSFRQ"; break;
					case wkpagepdstype.antifraude: oResult.url += "AFBLOCKSFRQ"; break;
					case wkpagepdstype.refus: oResult.url += "REFUSALSFRQ"; break;
					case wkpagepdstype.archive: oResult.url += "ARCHIVESFRQ"; break;
					case wkpagepdstype.verrou: oResult.url += "LOCKSFRQ"; break;
				}
				if (!oQuery.frame)
				{
					oResult.url += "&FRAMEMODE=NONE";
				}
			}
			catch (Exception)
			{
				throw;
			}
			return oResult;
		}
		#endregion
		/// <summary>
		/// Job states parsed from the server's XML. Codes run contiguously from 11000 to 11049,
		/// plus UnDeterminated at 255, and the EnumMember texts equal the member names, so JSON
		/// shows the names.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum JobPdsstatus
		{
			[EnumMember(Value = "AddforInternalSignature")]
			AddforInternalSignature = 11000,
			[EnumMember(Value = "AddforRealSignature")]
			AddforRealSignature = 11001,
			[EnumMember(Value = "PrepareForInternalSignature")]
			PrepareForInternalSignature = 11002,
			[EnumMember(Value = "TotalRejectDuringInternalSignature")]
			TotalRejectDuringInternalSignature = 11003,
			[EnumMember(Value = "PartiallyPrepareForInternalSignature")]
			PartiallyPrepareForInternalSignature = 11004,
			[EnumMember(Value = "PrepareForRealSignature")]
			PrepareForRealSignature = 11005,
			[EnumMember(Value = "TotalRejectDuringRealSignature")]
			TotalRejectDuringRealSignature = 11006,
			[EnumMember(Value = "PartiallyPrepareForRealSignature")]
			PartiallyPrepareForRealSignature = 11007,
			[EnumMember(Value = "TotalRefusalHolderRank1ForInternalSignature")]
			TotalRefusalHolderRank1ForInternalSignature = 11008,
			[EnumMember(Value = "TotalRefusalHolderRank2ForInternalSignature")]
			TotalRefusalHolderRank2ForInternalSignature = 11009,
			[EnumMember(Value = "TotalRefusalHolderForInternalSignature")]
			TotalRefusalHolderForInternalSignature = 11010,
			[EnumMember(Value = "ParaphRecordedWithRefusalDuringInternalSignature")]
			ParaphRecordedWithRefusalDuringInternalSignature = 11011,
			[EnumMember(Value = "ParaphRecordedWithHoldOnDuringInternalSignature")]
			ParaphRecordedWithHoldOnDuringInternalSignature = 11012,
			[EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnDuringInternalSignature")]
			ParaphRecordedWithRefusalAndHoldOnDuringInternalSignature = 11013,
			[EnumMember(Value = "ParaphRecordedWithRefusalHolderRank1DuringInternalSignature")]
			ParaphRecordedWithRefusalHolderRank1DuringInternalSignature = 11014,
			[EnumMember(Value = "ParaphRecordedWithHoldOnHolderRank1DuringInternalSignature")]
			ParaphRecordedWithHoldOnHolderRank1DuringInternalSignature = 11015,
			[EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringInternalSignature")]
			ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringInternalSignature = 11016,
			[EnumMember(Value = "ParaphRecordedWithRefusalHolderRank2DuringInternalSignature")]
			ParaphRecordedWithRefusalHolderRank2DuringInternalSignature = 11017,
			[EnumMember(Value = "SignedWithPartialRefusalHolderRank1DuringInternalSignature")]
			SignedWithPartialRefusalHolderRank1DuringInternalSignature = 11018,
			[EnumMember(Value = "SignedHolderRank1DuringInternalSignature")]
			SignedHolderRank1DuringInternalSignature = 11019,
			[EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringInternalSignatureAndArchived")]
			SignedWithPartialRefusalHolderRank2DuringInternalSignatureAndArchived = 11020,
			[EnumMember(Value = "SignedWithPartialRefusalDuringInternalSignatureAndArchived")]
			SignedWithPartialRefusalDuringInternalSignatureAndArchived = 11021,
			[EnumMember(Value = "SignedHolderRank2DuringInternalSignatureAndArchived")]
			SignedHolderRank2DuringInternalSignatureAndArchived = 11022,
			[EnumMember(Value = "SignedDuringInternalSignatureAndArchived")]
			SignedDuringInternalSignatureAndArchived = 11023,
			[EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringInternalSignature")]
			SignedWithPartialRefusalHolderRank2DuringInternalSignature = 11024,
			[EnumMember(Value = "SignedWithPartialRefusalDuringInternalSignature")]
			SignedWithPartialRefusalDuringInternalSignature = 11025,
			[EnumMember(Value = "SignedHolderRank2DuringInternalSignature")]
			SignedHolderRank2DuringInternalSignature = 11026,
			[EnumMember(Value = "SignedDuringInternalSignature")]
			SignedDuringInternalSignature = 11027,
			[EnumMember(Value = "TotalRefusalHolderRank1ForRealSignature")]
			TotalRefusalHolderRank1ForRealSignature = 11028,
			[EnumMember(Value = "TotalRefusalHolderRank2ForRealSignature")]
			TotalRefusalHolderRank2ForRealSignature = 11029,
			[EnumMember(Value = "TotalRefusalHolderForRealSignature")]
			TotalRefusalHolderForRealSignature = 11030,
			[EnumMember(Value = "SignedWithPartialRefusalHolderRank1DuringRealSignature")]
			SignedWithPartialRefusalHolderRank1DuringRealSignature = 11031,
			[EnumMember(Value = "SignedWithPartialRefusalHolderRank2DuringRealSignature")]
			SignedWithPartialRefusalHolderRank2DuringRealSignature = 11032,
			[EnumMember(Value = "SignedWithPartialRefusalDuringRealSignature")]
			SignedWithPartialRefusalDuringRealSignature = 11033,
			[EnumMember(Value = "SignedHolderRank1DuringRealSignature")]
			SignedHolderRank1DuringRealSignature = 11034,
			[EnumMember(Value = "SignedHolderRank2DuringRealSignature")]
			SignedHolderRank2DuringRealSignature = 11035,
			[EnumMember(Value = "SignedDuringRealSignature")]
			SignedDuringRealSignature = 11036,
			[EnumMember(Value = "ParaphRecordedWithRefusalDuringRealSignature")]
			ParaphRecordedWithRefusalDuringRealSignature = 11037,
			[EnumMember(Value = "ParaphRecordedWithHoldOnDuringRealSignature")]
			ParaphRecordedWithHoldOnDuringRealSignature = 11038,
			[EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnDuringRealSignature")]
			ParaphRecordedWithRefusalAndHoldOnDuringRealSignature = 11039,
			[EnumMember(Value = "ParaphRecordedWithRefusalHolderRank1DuringRealSignature")]
			ParaphRecordedWithRefusalHolderRank1DuringRealSignature = 11040,
			[EnumMember(Value = "ParaphRecordedWithHoldOnHolderRank1DuringRealSignature")]
			ParaphRecordedWithHoldOnHolderRank1DuringRealSignature = 11041,
			[EnumMember(Value = "ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringRealSignature")]
			ParaphRecordedWithRefusalAndHoldOnHolderRank1DuringRealSignature = 11042,
			[EnumMember(Value = "ParaphRecordedWithRefusalHolderRank2DuringRealSignature")]
			ParaphRecordedWithRefusalHolderRank2DuringRealSignature = 11043,
			[EnumMember(Value = "CancelledDuringInternalSignature")]
			CancelledDuringInternalSignature = 11044,
			[EnumMember(Value = "CancelledDuringRealSignature")]
			CancelledDuringRealSignature = 11045,
			[EnumMember(Value = "WaitingTransmissionAfterInternalSignature")]
			WaitingTransmissionAfterInternalSignature = 11046,
			[EnumMember(Value = "WaitingTransmissionAfterRealSignature")]
			WaitingTransmissionAfterRealSignature = 11047,
			[EnumMember(Value = "BlockedPreparationForInternalSignature")]
			BlockedPreparationForInternalSignature = 11048,
			[EnumMember(Value = "BlockedPreparationForRealSignature")]
			BlockedPreparationForRealSignature = 11049,
			/// <summary>
			/// Sits apart from the 11000 range; a numeric state of "255" in the reply parses to
			/// this member.
			/// </summary>
			[EnumMember(Value = "UnDeterminated")]
			UnDeterminated = 255,
		}

		//===========================================================================================
		#endregion
	}
}
