using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Description;
using SERVERCOMLib;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Xml;
using Swashbuckle.Swagger.Annotations;
using File = System.IO.File;

namespace CalneZo
{
	/// <summary>
	/// Simple production
	/// </summary>
	[RoutePrefix("v1/commsa")]
	[GroupName("Simple Production Api")]
	[UmapiRole(UmapiRoleLevel.SimpleApi)]
	public class CommsaController : ApiController
	{
		#region Queries and responses class
		/// <summary>
		/// Add mode of a prepared file
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum AddModePrep
		{
			/// <summary>
			/// REPLACE
			/// </summary>
			[EnumMember(Value = "Replace")]
			Replace = 0,
			/// <summary>
			/// ADD
			/// </summary>
			[EnumMember(Value = "Append")]
			Append = 1,
			/// <summary>
			/// ADD_ID
			/// </summary>
			[EnumMember(Value = "CreateNew")]
			CreateNew = 2,
			/// <summary>
			/// Error si deja existant
			/// </summary>
			[EnumMember(Value = "Error")]
			Error = 3,
		}
		/// <summary>
		/// jobstatus XSD
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum JobCommstatus
		{
			/// <summary>
			/// recorded
			/// </summary>
			[EnumMember(Value = "Recorded")]
			Recorded = 0,
			/// <summary>
			/// scheduled
			/// </summary>
			[EnumMember(Value = "Scheduled")]
			Scheduled = 1,
			/// <summary>
			/// terminated
			/// </summary>
			[EnumMember(Value = "Terminated")]
			Terminated = 2,
			/// <summary>
			/// misterminated
			/// </summary>
			[EnumMember(Value = "MisTerminated")]
			MisTerminated = 3,
			/// <summary>
			/// routed
			/// </summary>
			[EnumMember(Value = "Routed")]
			Routed = 4,
			/// <summary>
			/// undetermined
			/// </summary>
			[EnumMember(Value = "UnDeterminated")]
			UnDeterminated = 255

		}
		#region send
		/// <summary>
		/// Params for send of data
		/// </summary>
		public class SendCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// Name of service
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			/// <summary>
			/// Client code, NULL if not applicable
			/// </summary>
			[Required]
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			/// <summary>
			/// protocol of transfert
			/// </summary>
			[Required]
			[EnumDataType(typeof(Protocol))]
			public Protocol protocol { get; set; }
			/// <summary>
			/// Custom reference, transmitted to the client
			/// </summary>
			[MaxLength(255)]
			public string reference { get; set; }
			/// <summary>
			/// file name, only in standard usage for reference you have optionnal , number of carcters dépend of the protocol
			/// </summary>
			[MaxLength(256)]
			public string filename { get; set; }
			/// <summary>
			/// Is compressed
			/// </summary>
			/// <remarks>node, GZip, BZip2, ZLib and raw data type: base64Binary</remarks>
			[EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			/// <summary>
			/// file
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
			public string filedata { get; set; }

			/// <summary>
			/// Transfert chart cic file is already exist if true.
			/// </summary>
			public bool authdupfile { get; set; }

			/// <summary>
			/// Force trace mode
			/// </summary>
			[EnumDataType(typeof(ForceTraceType))]
			public ForceTraceType forcetrace { get; set; }

			/// <summary>
			/// Signature envelop
			/// </summary>
			[EnumDataType(typeof(SignatureEnvelop))]
			public SignatureEnvelop envelop { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}
		/// <summary>
		/// Params for send of data
		/// </summary>
		public class SendByBicCommsaStandardQuery
		{
			/// <summary>
			/// biccode
			/// </summary>
			[Required]
			[RegularExpression(@"[a-zA-Z0-9]{8}([a-zA-Z0-9]{3})?")]
			public string biccode { get; set; }
			/// <summary>
			/// Name of service
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			/// <summary>
			/// Client code, NULL if not applicable
			/// </summary>
			[Required]
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			/// <summary>
			/// protocol of transfert
			/// </summary>
			[Required]
			[EnumDataType(typeof(Protocol))]
			public Protocol protocol { get; set; }
			/// <summary>
			/// Custom reference, transmitted to the client
			/// </summary>
			[MaxLength(255)]
			public string reference { get; set; }
			/// <summary>
			/// file name, only in standard usage for reference you have optionnal , number of carcters dépend of the protocol
			/// </summary>
			[MaxLength(256)]
			public string filename { get; set; }
			/// <summary>
			/// Is compressed
			/// </summary>
			/// <remarks>node, GZip, BZip2, ZLib and raw data type: base64Binary</remarks>
			[EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			/// <summary>
			/// file
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
			public string filedata { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}

		/// <summary>
		/// Params for recv of data
		/// </summary>
		public class RecvCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// Name of service
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			/// <summary>
			/// Client code, NULL if not applicable
			/// </summary>
			[Required]
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			/// <summary>
			/// protocol of transfert
			/// </summary>
			[Required]
			[EnumDataType(typeof(Protocol))]
			public Protocol protocol { get; set; }
			/// <summary>
			/// Custom reference, transmitted to the client
			/// </summary>
			[MaxLength(255)]
			public string reference { get; set; }
			/// <summary>
			/// Force trace mode
			/// </summary>
			[EnumDataType(typeof(ForceTraceType))]
			public ForceTraceType forcetrace { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}
		/// <summary>
		/// Params for prepare for of files
		/// </summary>
		public class PrepCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// Name of service
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }
			/// <summary>
			/// Client code, NULL if not applicable
			/// </summary>
			[RegularExpression(@"^.{1,8}$")]
			public string clientcode { get; set; }
			/// <summary>
			/// file name, only in standard usage for reference you have optionnal , number of carcters dépend of the protocol
			/// </summary>
			[Required]
			[MaxLength(256)]
			public string filename { get; set; }
			/// <summary>
			/// Add mode
			/// </summary>
			[EnumDataType(typeof(AddModePrep))]
			public AddModePrep mode { get; set; }
			/// <summary>
			/// Is compressed
			/// </summary>
			 [EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }
			/// <summary>
			/// file
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9+/=]*$")]
			public string filedata { get; set; }
			/// <summary>
			/// Transfert chart cic file is already exist if true.
			/// </summary>
			public bool authdupfile { get; set; }

			/// <summary>
			/// Alias of file
			/// </summary>
			[MaxLength(128)]
			public string alias { get; set; }

			/// <summary>
			/// Signature envelop
			/// </summary>
			[EnumDataType(typeof(SignatureEnvelop))]
			public SignatureEnvelop envelop { get; set; }
		}

		/// <summary>
		/// Params for geting status of file
		/// </summary>
		public class JobIDCommsa
		{
			/// <summary>
			/// Job id
			/// </summary>
			[Required]
			public string id { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}

		/// <summary>
		/// Job response
		/// </summary>
		public class JobCommResponse : JobIDCommsa
		{
		}

		/// <summary>
		/// Params for list of file
		/// </summary>
		public class FileListCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// Name of service
			/// </summary>
			[Required]
			[RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
			public string servicecode { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}

		/// <summary>
		/// Params for get data
		/// </summary>
		public class FileCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// fileid
			/// </summary>
			[Required]
			[RegularExpression(@"^[0-9]*$")]
			public string fileid { get; set; }
			/// <summary>
			/// hash
			/// </summary>
			/// because general hash are not alphanum ... ^[a-zA-Z0-9+/=]*$
			[Required]
			public string hash { get; set; }
			/// <summary>
			/// format
			/// </summary>
			[EnumDataType(typeof(exportformat))]
			public exportformat format { get; set; }
			/// <summary>
			/// code
			/// </summary>
			[EnumDataType(typeof(lcode))]
			public lcode code { get; set; }
			/// <summary>
			/// Is compressed
			/// </summary>
			[EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}
		/// <summary>
		/// Params for delete of a file
		/// </summary>
		public class DelCommsaStandardQuery
		{
			/// <summary>
			/// Entité
			/// </summary>
			[Required]
			[RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
			public string entitycode { get; set; }
			/// <summary>
			/// fileid
			/// </summary>
			[Required]
			[RegularExpression(@"^[0-9]*$")]
			public string fileid { get; set; }
			/// <summary>
			/// hash
			/// </summary>
			/// because general hash are not alphanum ... ^[a-zA-Z0-9+/=]*$
			[Required]
			public string hash { get; set; }
			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{
			}
		}

		/// <summary>
		/// File entry
		/// </summary>
		public class FileListCommsa
		{
			/// <summary>
			/// fileid
			/// </summary>
			public string fileid { get; set; }
			/// <summary>
			/// hash
			/// </summary>
			public string hash { get; set; }
			/// <summary>
			/// the file's reference – provided via ComSend  methods
			/// </summary>
			public string reference { get; set; }
			/// <summary>
			/// the file's associated virtual channel code
			/// </summary>
			public string clientcode { get; set; }
			/// <summary>
			/// the file's reception or send date, YYYY-mm-dd HH:MM:ss.
			/// </summary>
			public string credate { get; set; }
			/// <summary>
			/// the date of the last access to the file.
			/// </summary>
			public string lastaccdate { get; set; }
			/// <summary>
			/// the file's name
			/// </summary>
			public string filename { get; set; }

		}

		/// <summary>
		/// List of files response
		/// </summary>
		public class FileListCommsaResponse
		{
			/// <summary>
			/// list of files
			/// </summary>
			public List<FileListCommsa> filelist = new List<FileListCommsa>();

		}

		/// <summary>
		/// Broadcast job status
		/// </summary>
		/// <remarks>This is a code based response</remarks>
		public class JobStatusCommsaResponse
		{
			/// <summary>
			/// status de la job
			/// </summary>
			public JobCommstatus state { get; set; }
			/// <summary>
			/// pourcentage d’avancement de la transmission
			/// </summary>
			public int percent { get; set; }
			/// <summary>
			/// 	Technical reception code –the reception status of the file.
			/// </summary>
			public int ptcrc { get; set; }

			/// <summary>
			/// Full reception code, more specific version of ptcrc. – the reception status of the file.
			/// </summary>
			public string fullptcrc { get; set; }

			/// <summary>
			/// Full transmission error code – tells you what is wrong with the transmission.
			/// </summary>
			public string fulltechrc { get; set; }


		}
		/// <summary>
		/// File data response
		/// </summary>
		public class FileDataCommsaResponse
		{

			/// <summary>
			/// Compression applied to filedata, and none when filedata is plain base64.
			/// </summary>
			public MyCompression.CompressionType filedatacompression { get; set; }
			/// <summary>
			/// File contents as base64, compressed first if filedatacompression is not none.
			/// </summary>
			public string filedata { get; set; }


		}

		/// <summary>
		/// Get remittance slip type
		/// </summary>
		public class RemittanceslipCommsaQuery
		{

			/// <summary>
			/// Job
			/// </summary>
			[Required]
			public JobIDCommsa job { get; set; }

			/// <summary>
			/// format
			/// </summary>
			[EnumDataType(typeof(exportformat))]
			public exportformat format { get; set; }
			/// <summary>
			/// code
			/// </summary>
			[EnumDataType(typeof(lcode))]
			public lcode code { get; set; }
			/// <summary>
			/// Is compressed
			/// </summary>
			[EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; }

			/// <summary>
			/// Validation hook
			/// </summary>
			public void validate()
			{

			}
		}
		/// <summary>
		/// Remittance Slip Type
		/// </summary>
		public class RemittanceslipResponse : FileDataCommsaResponse
		{
		}
		#endregion
		#endregion
		#region send
		/// <summary>
		/// Send file
		/// </summary>
		[Route("sendfile")]
		[HttpPost]
		[ResponseType(typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult Sendfile(SendCommsaStandardQuery oQuery)
		{
			// ForbiddenException and UnauthorizedAccessException must stay ahead of the general
			// catch, or they would be reported as 400 instead of 403 and 401.
			try
			{
				// ModelState applies the Required, RegularExpression, MaxLength and EnumDataType
				// attributes of the query class. Required rejects empty strings, so an empty
				// filedata never reaches the transfer code.
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				var srv = new Requests.Common.FileTransfer();

				var res = srv.Send(ActionContext, oQuery);

				return Ok(res);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception e)
			{
				// Every other failure, including decoding, parsing and COM errors, returns 400
				// with the exception message.
				return BadRequest(e.Message);
			}
		}


		/// <summary>
		/// Send file by bic
		/// </summary>
		[Route("sendfilebybic")]
		[HttpPost]
		[ResponseType(typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult Sendfilebybic(SendByBicCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);
				}
				// The model is already validated at this point, so Sendfilebybic2 relies on
				// biccode, servicecode, clientcode and filedata being present.
				var res = Sendfilebybic2(oQuery);
				return Ok(res);

			}
			catch (ForbiddenException)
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
		/// Sends a base64 payload to the bank identified by BIC. The payload is written to a temp
		/// file, decompressed if needed, and handed to the COM File object. Returns the server's
		/// job id.
		/// </summary>
		private JobCommResponse Sendfilebybic2(SendByBicCommsaStandardQuery oQuery)
		{
			var response = new JobCommResponse();
			var fileName = Path.GetTempFileName();
			// GetTempFileName has already created an empty file, so this overwrites it. Invalid
			// base64 throws FormatException here, and Sendfilebybic returns that as a 400.
			File.WriteAllBytes(fileName, Convert.FromBase64String(oQuery.filedata));


			// Only a compressed payload takes this branch. The decompressed output goes to a
			// second temp file, and fileName is switched to it so the finally after Send deletes
			// that file instead.
			if (oQuery.filedatacompression != MyCompression.CompressionType.None)
			{
				string decompresssFileName = null;
				var compressedFileName = fileName;
				try
				{
					decompresssFileName = Path.GetTempFileName();
					MyCompression.Decompress(oQuery.filedatacompression, File.ReadAllBytes(fileName), decompresssFileName);
					fileName = decompresssFileName;
				}
				finally
				{
					// The compressed temp copy is removed whether or not decompression succeeds. A
					// failed delete is swallowed so it cannot hide the decompression result.
					try
					{ File.Delete(compressedFileName); }
					catch { }
				}
			}
			var comObj = new SERVERCOMLib.File();
			// Connection settings come from the action arguments, not from the request body. The
			// indexer throws if a key is absent, and the "as string" cast yields null if the value
			// is not a string.
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			comObj.BicCode = oQuery.biccode;
			comObj.ServiceName = oQuery.servicecode;
			comObj.ClientName = oQuery.clientcode;
			// The Protocol enum is passed as its underlying integer, so the enum values must match
			// the numbers the COM server expects.
			comObj.Protocol = (int)oQuery.protocol;
			comObj.Reference = oQuery.reference;
			comObj.LogicalFileName = oQuery.filename;
			comObj.FileName = fileName;
			comObj.OriginEntityName = "";
			comObj.NoChkDoublon = 0;
			comObj.CorrFileID = 0;
			comObj.Options = 0;
			try
			{
				comObj.Send();
				// The server's full request id is the job id the caller later passes to getstatus
				// and getremittanceslip.
				response.id = comObj.FullRequestID;

			}
			catch (Exception ex)
			{
				throw;
			}
			finally
			{
				// The file handed to the COM object, decompressed or not, is deleted after Send
				// whether Send succeeds or throws.
				try
				{ File.Delete(fileName); }
				catch { }
			}
			return response;

		}


		#endregion
		#region recv
		/// <summary>
		/// Recv files
		/// </summary>
		[Route("recvfile")]
		[HttpPost]
		[ResponseType(typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobCommResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult recvfile(RecvCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}

				var srv = new Requests.Common.FileTransfer();

				var res = srv.Receive(ActionContext, oQuery);

				return Ok(res);
			}
			catch (ForbiddenException)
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
		#endregion
		#region prepfile
		/// <summary>
		/// Prepare file
		/// </summary>
		[Route("prepfile")]
		[HttpPost]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult Prepfile(PrepCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}

				var srv = new Requests.Common.FileTransfer();
				srv.Prep(ActionContext, oQuery);


				// Prep returns nothing to the caller, so success is a bare 200.
				return Ok();
			}
			catch (ForbiddenException)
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
		#endregion
		#region getstatus
		/// <summary>
		/// get status of a file
		/// </summary>
		[Route("getstatus")]
		[HttpPost]
		[ResponseType(typeof(JobStatusCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(JobStatusCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getstatus(JobIDCommsa oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				var res = getstatus2(oQuery);
				return Ok(res);
			}
			catch (ForbiddenException)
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
		/// Asks the server for a job's status XML and maps the single jobstatus node onto the
		/// response.
		/// </summary>
		private JobStatusCommsaResponse getstatus2(JobIDCommsa oQuery)
		{
			var response = new JobStatusCommsaResponse();

			var comObj = new SERVERCOMLib.File();
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			try
			{
				var sOut = comObj.GetJobStatus((oQuery.id));

				// With XmlResolver set to null, no external entities or DTDs referenced by the
				// server XML are fetched.
				XmlDocument doc = new XmlDocument { XmlResolver = null };
				doc.LoadXml(sOut);

				var nodes = doc.SelectNodes("//jobstatus");
				// Unless exactly one jobstatus node is present, the response keeps its defaults:
				// state Recorded (0), percent 0 and ptcrc 0.
				if (nodes.Count == 1)
				{
					// Enum.Parse matches member names, not the EnumMember values, and is
					// case-sensitive. A state the enum does not name throws ArgumentException,
					// which getstatus turns into a 400.
					response.state = (JobCommstatus)Enum.Parse(typeof(JobCommstatus), nodes[0]["state"].InnerText);
					// The state, percent and ptcrc elements must exist. A missing one gives a
					// NullReferenceException, and a non-numeric value gives a FormatException.
					response.percent = Int32.Parse(nodes[0]["percent"].InnerText);
					response.ptcrc = Int32.Parse(nodes[0]["ptcrc"].InnerText);
					// fullptcrc and fulltechrc are optional and stay null when the element is
					// absent.
					if (nodes[0]["fullptcrc"] != null) {
						response.fullptcrc = nodes[0]["fullptcrc"].InnerText;
					}
					if (nodes[0]["fulltechrc"] != null)
					{
						response.fulltechrc = nodes[0]["fulltechrc"].InnerText;
					}
				}

			}
			catch (Exception ex)
			{
				throw;
			}
			return response;
		}
		#endregion
		#region getfilelist
		/// <summary>
		/// List of file to pickup
		/// </summary>
		[Route("getfilelist")]
		[HttpPost]
		[ResponseType(typeof(FileListCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(FileListCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getfilelist(FileListCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				var res = getfilelist2(oQuery);
				return Ok(res);
			}
			catch (ForbiddenException)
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
		/// Lists the received files for an entity and service from the server's filelist XML.
		/// </summary>
		private FileListCommsaResponse getfilelist2(FileListCommsaStandardQuery oQuery)
		{
			var response = new FileListCommsaResponse();

			var comObj = new SERVERCOMLib.File();
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			comObj.EntityName = oQuery.entitycode;
			comObj.ServiceName = oQuery.servicecode;

			try
			{
				var sOut = comObj.GetFilesList();

				XmlDocument doc = new XmlDocument { XmlResolver = null };
				doc.LoadXml(sOut);
				// An empty filelist, or XML without items, returns an empty list rather than null.
				foreach (XmlNode node in doc.SelectNodes("//filelist/item"))
				{
					var fl = new FileListCommsa();
					// id, hash, credate and accdate are read unconditionally and must exist in
					// every item. ref, vcname and filename may be missing and then stay null.
					fl.fileid = node["id"].InnerText;
					fl.hash = node["hash"].InnerText;
					if (node["ref"] != null) { fl.reference = node["ref"].InnerText; }
					if (node["vcname"] != null) { fl.clientcode = node["vcname"].InnerText; }
					fl.credate = node["credate"].InnerText;
					fl.lastaccdate= node["accdate"].InnerText;
					if (node["filename"] != null) { fl.filename = node["filename"].InnerText; }
					response.filelist.Add(fl);
				}
			}
			catch (Exception ex)
			{
				throw;
			}
			return response;
		}
		#endregion
		#region getfiledata
		/// <summary>
		/// Get data of a file
		/// </summary>
		[Route("getfiledata")]
		[HttpPost]
		[ResponseType(typeof(FileDataCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(FileDataCommsaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getfiledata(FileCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				var res = getfiledata2(oQuery);
				return Ok(res);
			}
			catch (ForbiddenException)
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
		/// Returns a received file as base64, either as stored or rendered to PDF, optionally
		/// compressed.
		/// </summary>
		private FileDataCommsaResponse getfiledata2(FileCommsaStandardQuery oQuery)
		{
			var response = new FileDataCommsaResponse();
			string transformFileOut = null;
			var comObj = new SERVERCOMLib.File();
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			comObj.EntityName = oQuery.entitycode;

			// The fileid pattern allows any run of digits, so a value beyond Int32 range throws
			// OverflowException and becomes a 400. For example, "3000000000" fails, while
			// "2147483647" is accepted.
			comObj.FileID = Int32.Parse(oQuery.fileid);
			// The caller's hash is passed to the server as the Alias, which together with FileID
			// identifies the file.
			comObj.Alias = oQuery.hash;
			try
			{
				var sOut = comObj.GetFileinfo();

				XmlDocument doc = new XmlDocument { XmlResolver = null };
				doc.LoadXml(sOut);

				var nodes = doc.SelectNodes("//fileinfo");
				// If the server returns no single fileinfo node, the response goes out with null
				// filedata and compression none.
				if (nodes.Count == 1)
				{
					// A fileinfo without physfilename is reported as "FileID not found" through
					// the 400 path.
					if (nodes[0]["physfilename"] == null) {
						throw new Exception("FileID not found");
					}
					// A PDF request renders into a new temp file. Any other format reads the
					// server's physical file directly.
					if (oQuery.format == exportformat.Pdf)
					{
						transformFileOut = Path.GetTempFileName();
						((IFile)comObj).TransformToFile(transformFileOut, 1, (uint)oQuery.code);
					}
					else { 
						transformFileOut = nodes[0]["physfilename"].InnerText;
					}
					byte[] dataBin = File.ReadAllBytes(transformFileOut);
					// The payload is compressed, not decompressed, on the way out. The compressor
					// writes to a temp file, which is read back and always deleted.
					if (oQuery.filedatacompression != MyCompression.CompressionType.None)
					{
						string decompresssFileName = null;
						try
						{
							decompresssFileName = Path.GetTempFileName();
							MyCompression.Compress(oQuery.filedatacompression, dataBin, decompresssFileName);
							dataBin = File.ReadAllBytes(decompresssFileName);
						}
						finally
						{
							try
							{ File.Delete(decompresssFileName); }
							catch { }
						}
					}
					// The compression type is echoed back so the caller knows how to decode
					// filedata.
					response.filedatacompression = oQuery.filedatacompression;
					response.filedata = Convert.ToBase64String(dataBin);
				}
			}
			catch (Exception ex)
			{
				throw;
			}
			finally {
				try
				{
					// Only the PDF temp file is deleted. In the other case transformFileOut points
					// to the server's own stored file, which must be left in place.
					if (oQuery.format == exportformat.Pdf) { File.Delete(transformFileOut); }
				}
				catch { }
			}
			return response;
		}
		#endregion
		#region deletefile
		/// <summary>
		/// delete a file
		/// </summary>
		[Route("delfile")]
		[HttpPost]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult delfile(DelCommsaStandardQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				// Success is a bare 200, and any failure from DelFile comes back through the catch
				// blocks.
				delfile2(oQuery);
				return Ok();
			}
			catch (ForbiddenException)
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
		/// Deletes a received file identified by entity, numeric id and hash.
		/// </summary>
		private void delfile2(DelCommsaStandardQuery oQuery)
		{
			var comObj = new SERVERCOMLib.File();
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			comObj.EntityName = oQuery.entitycode;
			// The same Int32 parsing rule as getfiledata applies, so oversized ids fail before
			// DelFile is called.
			comObj.FileID = Int32.Parse(oQuery.fileid);
			comObj.Alias = oQuery.hash;
			try
			{
				comObj.DelFile();
			}
			catch (Exception ex)
			{
				throw;
			}
		}
		#endregion
		#region getremittanceslip
		/// <summary>
		/// Get remittance slip of a job
		/// </summary>
		[Route("getremittanceslip")]
		[HttpPost]
		[ResponseType(typeof(RemittanceslipResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(RemittanceslipResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getremittanceslip(RemittanceslipCommsaQuery oQuery) 
		{
			try
			{
				if (!ModelState.IsValid)
				{
					return BadRequest(ModelState);

				}
				var res = getremittanceslip2(oQuery);
				return Ok(res);
			}
			catch (ForbiddenException)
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
		/// Renders a job's remittance slip to a temp PDF and returns it as base64, optionally
		/// compressed.
		/// </summary>
		private RemittanceslipResponse getremittanceslip2(RemittanceslipCommsaQuery oQuery)
		{
			var response = new RemittanceslipResponse();

			var comObj = new SERVERCOMLib.File();
			comObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			comObj.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
			comObj.ServerName = ActionContext.ActionArguments["Tenant"] as string;
			// The temp file is created before the call and deleted in finally whether or not a
			// slip was produced.
			string transformFileOut = Path.GetTempFileName();
			try
			{
				// A false result leaves filedata null, and the caller still gets 200 with an empty
				// slip.
				if ((bool)((IFile)comObj).GetPDFRemittanceSlip(oQuery.job.id, transformFileOut, (uint)oQuery.code))
				{
					byte[] dataBin = File.ReadAllBytes(transformFileOut);
					if (oQuery.filedatacompression != MyCompression.CompressionType.None)
					{
						string decompresssFileName = null;
						try
						{
							decompresssFileName = Path.GetTempFileName();
							// As in getfiledata, the slip is compressed into a temp file that is
							// read back and then removed.
							MyCompression.Compress(oQuery.filedatacompression, dataBin, decompresssFileName);
							dataBin = File.ReadAllBytes(decompresssFileName);
						}
						finally
						{
							try
							{ File.Delete(decompresssFileName); }
							catch { }
						}
					}
					response.filedatacompression = oQuery.filedatacompression;
					response.filedata = Convert.ToBase64String(dataBin);
				}


			}
			catch (Exception ex)
			{
				throw;
			}
			finally
			{
				try
				{
					File.Delete(transformFileOut);
				}
				catch { }
			}
			return response;
		}
		#endregion


	}
}
