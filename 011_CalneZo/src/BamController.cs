/*
 * Serves HTTP POST endpoints under v1/bam that list models and plans and run a model, an analytic
 * or a plan, returning the exported file as Base64 text, optionally compressed. Each public action
 * checks the model state, maps exceptions to status codes and hands the work to a private helper
 * whose name ends in 2. Synchronous runs call the SERVEROBRLib.Bam object, which writes the export
 * into a temporary file that the same request reads back and deletes. Asynchronous runs start an
 * external command-line program instead, keep its task, temp file path and requested compression
 * in MemoryCache.Default under a new GUID, and return that GUID. The caller then polls
 * getasyncresult with the GUID until the output is ready, and at that point the file and the cache
 * entry are removed.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Net;
using System.Runtime.Caching;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Web.Http;
using System.Web.Http.Description;
using System.Xml;

namespace CalneZo
{
    /// <summary>
    /// Bam api
    /// </summary>
    [RoutePrefix("v1/bam")]
    [GroupName("Business Activity Monitoring Api")]
    [UmapiRole(UmapiRoleLevel.AdminApi)]
    public class BamController : ApiController
    {
        /// <summary>
        /// StringEnumConverter with the EnumMember values makes JSON carry names rather than
        /// numbers, so the JSON string "Text" binds to Txt and Txt is written back as "Text". The
        /// synchronous helpers cast this enum straight to SERVEROBRLib.Exportation_Format, which
        /// keeps only the numeric value, so each number here has to match the member with the same
        /// meaning in that library enum.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum AnalyticExportationFormat
        {
            [EnumMember(Value = "Text")]
            Txt = 1,
            [EnumMember(Value = "Csv")]
            Csv = 2,
            [EnumMember(Value = "Html")]
            Html = 3,
            [EnumMember(Value = "IHtml")]
            IHtml = 4,
            [EnumMember(Value = "Xml")]
            Xml = 5,
            [EnumMember(Value = "Json")]
            Json = 6
        }

        /// <summary>
        /// Cache entry that links a start*async call to later getasyncresult polls. The three
        /// values are set before the entry is stored and are only read afterwards.
        /// </summary>
        public class BamProcessResult
        {
            /// <summary>
            /// Task for the external process. getasyncresult2 reads its IsCompleted,
            /// Result.Completed, ExitCode and Output, and disposes it once a final answer has been
            /// produced.
            /// </summary>
            public System.Threading.Tasks.Task<ProcessAsyncHelper.ProcessResult> BamProcess;
            /// <summary>
            /// The compression asked for when the run was started. It is applied only at poll time,
            /// when the file is read.
            /// </summary>
            public MyCompression.CompressionType filedatacompression;
            /// <summary>
            /// Temp file path that the external process writes the export into. getasyncresult2
            /// reads it and deletes it.
            /// </summary>
            public string filename;
        }

        /// <summary>
        /// Request body for startmodel and startmodelasync. EnumDataType fails validation for a
        /// number that is not a defined member, so a format of 7 becomes a 400 response through the
        /// ModelState check.
        /// </summary>
        public class StartModelBamStandardQuery
        {
            [Required]
            public string modelname { get; set; }

            [Required]
            [EnumDataType(typeof(AnalyticExportationFormat))]
            public AnalyticExportationFormat format { get; set; }

            [EnumDataType(typeof(MyCompression.CompressionType))]
            public MyCompression.CompressionType filedatacompression { get; set; }

            public void validate() { }
        }

        /// <summary>
        /// filedata is the Base64 of the exported file, or of its compressed form when
        /// filedatacompression is not None. filedatacompression echoes the request so the client
        /// knows how to decode.
        /// </summary>
        public class StartModelBamResponse
        {
            public MyCompression.CompressionType filedatacompression { get; set; }
            public string filedata { get; set; }
        }

        public class StartModelAsyncBamResponse
        {
            /// <summary>
            /// A new GUID string that serves as the key for getasyncresult.
            /// </summary>
            public string id { get; set; }
        }

        /// <summary>
        /// Request body for startanalytic and startanalyticasync. widgetname is optional. The async
        /// path leaves the widget part out of the command line when it is null or empty, and the
        /// synchronous path hands it to the library unchanged.
        /// </summary>
        public class StartAnalyticBamStandardQuery
        {
            [Required]
            public string analyticname { get; set; }

            public string widgetname { get; set; }

            [Required]
            [EnumDataType(typeof(AnalyticExportationFormat))]
            public AnalyticExportationFormat format { get; set; }

            [EnumDataType(typeof(MyCompression.CompressionType))]
            public MyCompression.CompressionType filedatacompression { get; set; }

            public void validate() { }
        }

        public class StartAnalyticBamResponse
		{
            public MyCompression.CompressionType filedatacompression { get; set; }
            public string filedata { get; set; }
        }

        public class StartAnalyticAsyncBamResponse
        {
            public string id { get; set; }
        }

        /// <summary>
        /// id must be a GUID that a start*async call returned within the last 60 minutes. Otherwise
        /// no cache entry is found and the poll fails.
        /// </summary>
        public class GetAsyncResultBamStandardQuery
        {
            [Required]
            public string id { get; set; }

            public void validate() { }
        }

        public class GetAsyncResultBamResponse
        {
            /// <summary>
            /// Stays false while the process runs, with filedata null. It becomes true only on the
            /// call that returns the data.
            /// </summary>
            public bool terminatedstate { get; set; }
            public MyCompression.CompressionType filedatacompression { get; set; }
            public string filedata { get; set; }
        }

        /// <summary>
        /// Keeps a user-supplied name inside the pair of double quotes that wraps its command-line
        /// argument. Inner quotes are removed, and trailing backslashes are trimmed because a
        /// backslash directly before the closing quote would escape it under Windows command-line
        /// parsing. Null is returned as null, and string.Format then renders it as empty.
        /// </summary>
        private static string SafeArgument(string value)
        {
            if (value == null)
            {
                return value;
            }
            // Example: the input my "model"\\ becomes my model. Backslashes that are not at the
            // end, such as a\b, are kept.
            return value.Replace("\"", "").TrimEnd('\\');
        }

        #region ModelList

        /// <summary>
        /// Has no fields. The endpoint needs no input beyond what is in the action arguments.
        /// </summary>
        public class ModelListBamStandardQuery
        {
        }

        public class WidGet
        {
            public string name { get; set; }
        }

        public class Analytic
        {
            public string name { get; set; }
           /// <summary>
           /// Public field initialised to an empty list, so Json.NET writes [] rather than null for
           /// an analytic with no widgets.
           /// </summary>
           public List<WidGet> widget = new List<WidGet>();
        }

        public class ModelListResponse
        {
            public string name { get; set; }
            /// <summary>
            /// Same pattern as the widget list: a model without analytics serialises with an empty
            /// analytic array.
            /// </summary>
            public List<Analytic> analytic = new List<Analytic>();
        }

        /// <summary>
        /// Get Bam Model List
        /// </summary>
        [Route("getmodellist")]
        [HttpPost]
        [ResponseType(typeof(List<ModelListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ModelListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getmodellist(ModelListBamStandardQuery oQuery)
        {
            // This catch chain is repeated in every action. ForbiddenException gives 403 and
            // UnauthorizedAccessException gives 401. Any other exception, including parse errors,
            // missing action arguments and failed runs, becomes 400 with the exception message as
            // the body. The specific catches must stay above catch (Exception) or they would never
            // be reached.
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<ModelListResponse> oResponse = getmodellist2(oQuery);

                return Ok(oResponse);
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
        /// Builds the model tree from the XML returned by GetModelList: model, then
        /// analyticlist/analytic, then widgetlist/widget, each taking its name element. Only Dsn
        /// and ServerName are set here, whereas the start helpers also set DsnHost from the
        /// tenant's settings.
        /// </summary>
        private List<ModelListResponse> getmodellist2(ModelListBamStandardQuery oQuery)
		{
			List<ModelListResponse> oResponse = new List<ModelListResponse>();

			SERVEROBRLib.Bam oBam = new SERVEROBRLib.Bam();
			// ActionArguments is a dictionary, so the indexer throws KeyNotFoundException when the
			// key is absent, and the action turns that into 400. When the key is present but holds
			// a non-string, "as" yields null instead.
			oBam.Dsn = this.ActionContext.ActionArguments["ConnectionString"] as string;
			oBam.ServerName = this.ActionContext.ActionArguments["Tenant"] as string;


			try
			{
				string xml_ModelList = oBam.GetModelList();

				// A null XmlResolver stops LoadXml from fetching any external DTD or entity that
				// the returned XML refers to.
				XmlDocument xmldoc_ModelList = new XmlDocument() { XmlResolver = null };
				xmldoc_ModelList.LoadXml(xml_ModelList);

                // The leading // matches modellist elements at any depth. The inner paths are
                // relative to the current node, so an analytic only picks up widgets under its own
                // widgetlist.
                foreach (XmlNode node_Model in xmldoc_ModelList.SelectNodes("//modellist/model"))
                {
                    ModelListResponse oModel = new ModelListResponse();

                    // Throws NullReferenceException when a model has no name element or the
                    // element is empty, such as <name/>, because FirstChild is null. That aborts
                    // the whole list with a 400.
                    oModel.name = node_Model["name"].FirstChild.Value;

                    foreach (XmlNode node_Analytic in node_Model.SelectNodes("analyticlist/analytic"))
                    {
                        Analytic oAnalytic = new Analytic();

                        oAnalytic.name = node_Analytic["name"].FirstChild.Value;

                        foreach (XmlNode node_Widget in node_Analytic.SelectNodes("widgetlist/widget"))
                        {
                            WidGet oWidget = new WidGet();
                            oWidget.name = node_Widget["name"].FirstChild.Value;
                            oAnalytic.widget.Add(oWidget);
                        }
                        oModel.analytic.Add(oAnalytic);
                    }
                    oResponse.Add(oModel);
                }
            }
            catch (Exception)
			{
				throw;
			}

			return oResponse;
		}
        #endregion ModelList

        #region StartModel



        /// <summary>
        /// Start Bam Model
        /// </summary>
        [Route("startmodel")]
        [HttpPost]
        [ResponseType(typeof(StartModelBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartModelBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startmodel(StartModelBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartModelBamResponse oResponse = startmodel2(oQuery);

                return Ok(oResponse);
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
        /// Runs a model in-process. The library writes the export to a fresh temp file, which is
        /// read fully into memory, optionally compressed, Base64-encoded and then deleted in
        /// finally, whether or not the run succeeded.
        /// </summary>
        private StartModelBamResponse startmodel2(StartModelBamStandardQuery oQuery)
        {
            StartModelBamResponse oResponse = new StartModelBamResponse();

            // GetTempFileName creates an empty file on disk and returns its path. The export
            // overwrites that file, so the path exists before StartModel is called.
            string tempexportfilename = Path.GetTempFileName();


            SERVEROBRLib.Bam oBam = new SERVEROBRLib.Bam();
            oBam.Dsn = this.ActionContext.ActionArguments["ConnectionString"] as string;
            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;
            // DsnHost is looked up per tenant. The tenant string also becomes ServerName.
            oBam.DsnHost = MyConfig.AppSettings(tenant, "DsnHost");
            oBam.ServerName = tenant;

            try
            {
                // The format is cast by number, as described on the enum. The result is expected
                // in tempexportfilename, and an empty or missing file makes ReadAllBytes return
                // nothing or throw.
                oBam.StartModel(oQuery.modelname, (SERVEROBRLib.Exportation_Format)oQuery.format, "", tempexportfilename);

                Byte[] arrayBytes = File.ReadAllBytes(tempexportfilename);

                // Compression goes through a second temp file. MyCompression.Compress writes the
                // archive there, it is read back to replace arrayBytes, and the file is deleted
                // whatever happens.
                if (oQuery.filedatacompression != MyCompression.CompressionType.None)
                {
                    string temparchivefilename = null;
                    try
                    {
                        temparchivefilename = Path.GetTempFileName();
                        MyCompression.Compress(oQuery.filedatacompression, arrayBytes, temparchivefilename);
                        arrayBytes = File.ReadAllBytes(temparchivefilename);
                    }
                    finally
                    {
                        // If GetTempFileName itself failed, the name is still null and File.Delete
                        // throws ArgumentNullException. That exception is swallowed so it does not
                        // hide the original error.
                        try { File.Delete(temparchivefilename); } catch { }
                    }
                }

                oResponse.filedatacompression = oQuery.filedatacompression;
                // Base64 grows the payload by four characters for every three bytes, so a 300-byte
                // export becomes a 400-character filedata.
                oResponse.filedata = Convert.ToBase64String(arrayBytes);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Cleanup runs on success and on failure. A delete error is ignored so it cannot
                // replace the result or the exception.
                try { File.Delete(tempexportfilename); } catch { }
            }

            return oResponse;
        }

        [Route("startmodelasync")]
        [HttpPost]
        [ResponseType(typeof(StartModelAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartModelAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startmodelasync(StartModelBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartModelAsyncBamResponse oResponse = startmodelasync2(oQuery);

                return Ok(oResponse);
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
        /// Starts the model run as a background process and returns at once with a GUID. The
        /// process writes to a temp file named on its command line, and the file, task and
        /// compression are cached together so getasyncresult can finish the job.
        /// </summary>
        private StartModelAsyncBamResponse startmodelasync2(StartModelBamStandardQuery oQuery)
        {
            var oResponse = new StartModelAsyncBamResponse();
            BamProcessResult result = new BamProcessResult();

            string guid = Guid.NewGuid().ToString();
            string tempexportfilename = Path.GetTempFileName();

            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;

            // Maps the format to the switch letters that the command line expects: Csv to CSV, Txt
            // to TXT, Html to HTM, IHtml to ITM and Xml to XML, with every other value, here Json,
            // falling to JSN. With Csv and a temp path X.tmp this gives /CSV:X.tmp.
            string param3 = string.Format("/{0}:{1}", oQuery.format == AnalyticExportationFormat.Csv ? "CSV" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : (oQuery.format == AnalyticExportationFormat.Html ? "HTM" : (oQuery.format == AnalyticExportationFormat.IHtml ? "ITM" : (oQuery.format == AnalyticExportationFormat.Xml ? "XML" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : "JSN"))))), tempexportfilename);
            // For model Sales and tenant T1 this yields "/MODEL:Sales" "/CSV:X.tmp" /SERVER:T1.
            // The name and the format switch are quoted so that spaces stay inside one argument,
            // which is why SafeArgument strips quotes and trailing backslashes from the name.
            string arguments = string.Format("\"/MODEL:{0}\" \"{1}\" /SERVER:{2}", SafeArgument(oQuery.modelname), param3, tenant);

            try
            {
                oResponse.id = guid;

                result.filedatacompression = oQuery.filedatacompression;
                result.filename = tempexportfilename;
                // The returned task represents the running process. It is stored rather than
                // awaited, so the request returns while the program is still working.
                result.BamProcess = ProcessAsyncHelper.ExecuteShellCommand("p5bam.exe", arguments, -1);

                string cachenameresult = string.Format("BAM:{0}", guid);
                // Key BAM:<guid>, with an absolute expiry 60 minutes from now. After expiry, or
                // after a process restart, a poll with this id finds nothing and fails as invalid.
                // MemoryCache.Default is shared across requests in the process, which lets a
                // different controller instance find the entry.
                MemoryCache.Default.Set(cachenameresult, result, DateTimeOffset.Now.AddMinutes(60));

            }
            catch (Exception)
            {
                throw;
            }

            return oResponse;
        }

        #endregion StartModel


        #region StartAnalytic

        /// <summary>
        /// Start Bam Analytic
        /// </summary>
        [Route("startanalytic")]
        [HttpPost]
        [ResponseType(typeof(StartAnalyticBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartAnalyticBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startanalytic(StartAnalyticBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartAnalyticBamResponse oResponse = startanalytic2(oQuery);

                return Ok(oResponse);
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
        /// Same flow as startmodel2, with an analytic name and an optional widget name passed to
        /// StartAnalytic.
        /// </summary>
        private StartAnalyticBamResponse startanalytic2(StartAnalyticBamStandardQuery oQuery)
        {
            StartAnalyticBamResponse oResponse = new StartAnalyticBamResponse();


            string tempexportfilename = Path.GetTempFileName();


            SERVEROBRLib.Bam oBam = new SERVEROBRLib.Bam();
            oBam.Dsn = this.ActionContext.ActionArguments["ConnectionString"] as string;
            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;
            oBam.DsnHost = MyConfig.AppSettings(tenant, "DsnHost");
            oBam.ServerName = tenant;

            try
            {
                // widgetname is passed through as received, which may be null or empty when the
                // client left it out.
                oBam.StartAnalytic( oQuery.analyticname, oQuery.widgetname, (SERVEROBRLib.Exportation_Format)oQuery.format, "", tempexportfilename);

                Byte[] arrayBytes = File.ReadAllBytes(tempexportfilename);

                if (oQuery.filedatacompression != MyCompression.CompressionType.None)
                {
                    string temparchivefilename = null;
                    try
                    {
                        temparchivefilename = Path.GetTempFileName();
                        MyCompression.Compress(oQuery.filedatacompression, arrayBytes, temparchivefilename);
                        arrayBytes = File.ReadAllBytes(temparchivefilename);
                    }
                    finally
                    {
                        try { File.Delete(temparchivefilename); } catch { }
                    }
                }

                // Same response shaping as the model path: compression echoed, bytes
                // Base64-encoded.
                oResponse.filedatacompression = oQuery.filedatacompression;
                oResponse.filedata = Convert.ToBase64String(arrayBytes);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                try { File.Delete(tempexportfilename); } catch { }
            }

            return oResponse;
        }

        [Route("startanalyticasync")]
        [HttpPost]
        [ResponseType(typeof(StartAnalyticAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartAnalyticAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startanalyticasync(StartAnalyticBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartAnalyticAsyncBamResponse oResponse = startanalyticasync2(oQuery);

                return Ok(oResponse);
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
        /// Same launch-and-cache flow as startmodelasync2, with an /ANALYSE switch that can carry a
        /// widget.
        /// </summary>
        private StartAnalyticAsyncBamResponse startanalyticasync2(StartAnalyticBamStandardQuery oQuery)
        {
            var oResponse = new StartAnalyticAsyncBamResponse();
            BamProcessResult result = new BamProcessResult();

            string guid = Guid.NewGuid().ToString();
            string tempexportfilename = Path.GetTempFileName();

            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;

            string param3 = string.Format("/{0}:{1}", oQuery.format == AnalyticExportationFormat.Csv ? "CSV" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : (oQuery.format == AnalyticExportationFormat.Html ? "HTM" : (oQuery.format == AnalyticExportationFormat.IHtml ? "ITM" : (oQuery.format == AnalyticExportationFormat.Xml ? "XML" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : "JSN"))))), tempexportfilename);
            // The widget is appended after a semicolon only when present. Analytic Sales with
            // widget W gives "/ANALYSE:Sales;W", and without a widget it gives "/ANALYSE:Sales".
            // Both names go through SafeArgument, but the tenant is inserted unquoted.
            string arguments = string.Format("\"/ANALYSE:{0}{1}\" \"{2}\" /SERVER:{3}", SafeArgument(oQuery.analyticname), string.IsNullOrEmpty(oQuery.widgetname) ? "" : (";" + SafeArgument(oQuery.widgetname)), param3, tenant);

            try
            {
                oResponse.id = guid;

                result.filedatacompression = oQuery.filedatacompression;
                result.filename = tempexportfilename;
                result.BamProcess = ProcessAsyncHelper.ExecuteShellCommand("p5bam.exe", arguments, -1);

                string cachenameresult = string.Format("BAM:{0}", guid);
                // Cached under the same BAM: key scheme as models and plans, so one getasyncresult
                // endpoint serves all three kinds.
                MemoryCache.Default.Set(cachenameresult, result, DateTimeOffset.Now.AddMinutes(60));
            }
            catch (Exception)
            {
                throw;
            }

            return oResponse;
        }
        #endregion analytic

        #region GetAsyncResult


        [Route("getasyncresult")]
        [HttpPost]
        [ResponseType(typeof(GetAsyncResultBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(GetAsyncResultBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getasyncresult(GetAsyncResultBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                GetAsyncResultBamResponse oResponse = getasyncresult2(oQuery);

                return Ok(oResponse);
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
        /// Looks up the cached run for an id. Once the process has finished with exit code 0 it
        /// returns the file as Base64 and removes every trace of the run. A non-zero exit code is
        /// turned into an exception carrying the process output.
        /// </summary>
        private GetAsyncResultBamResponse getasyncresult2(GetAsyncResultBamStandardQuery oQuery)
        {
            var oResponse = new GetAsyncResultBamResponse();

            // Must match the key format used by the start*async helpers.
            string cachenameresult = string.Format("BAM:{0}", oQuery.id);

            try
            {
                // Get returns null for an unknown or expired key. The cast then succeeds with
                // null, which is caught by the next check.
                BamProcessResult result = (BamProcessResult)MemoryCache.Default.Get(cachenameresult);

                if (result == null)
                {
                    // This message reaches the client as the 400 body through the action's general
                    // catch.
                    throw new Exception("oQuery.id invalid");
                }

                // Task.Result is read only once the process task has finished. While it runs, or
                // when Completed is false, the response keeps terminatedstate false with no data,
                // and the cache entry stays so the caller can ask again.
                if (result.BamProcess.IsCompleted && result.BamProcess.Result.Completed)
                {
                    // Exit code 0 is treated as success. Any other code goes to the else branch.
                    if (result.BamProcess.Result.ExitCode == 0)
                    {
                        // The file must be read and compressed before it is deleted. The cache
                        // entry is removed only after filedata is set, so a failure in between
                        // leaves the outer catch to remove it.
                        byte[] arrayBytes = File.ReadAllBytes(result.filename);

                        if (result.filedatacompression != MyCompression.CompressionType.None)
                        {
                            string temparchivefilename = null;
                            try
                            {
                                temparchivefilename = Path.GetTempFileName();
                                MyCompression.Compress(result.filedatacompression, arrayBytes, temparchivefilename);
                                arrayBytes = File.ReadAllBytes(temparchivefilename);
                            }
                            finally
                            {
                                try { File.Delete(temparchivefilename); } catch { }
                            }
                        }

                        oResponse.terminatedstate = true;
                        oResponse.filedatacompression = result.filedatacompression;
                        oResponse.filedata = Convert.ToBase64String(arrayBytes);

                        // After this the id is spent: a second poll for the same id finds no entry
                        // and gets the invalid-id error rather than the data again.
                        try { File.Delete(result.filename); } catch { }
                        MemoryCache.Default.Remove(cachenameresult);
                        result.BamProcess.Dispose();
                    }
                    else
                    {
                        // The process output becomes the exception message, so the client sees it
                        // as the 400 body. The temp file is deleted and the task disposed before
                        // throwing, and the outer catch then removes the cache entry.
                        String error = result.BamProcess.Result.Output;
                        try { File.Delete(result.filename); } catch { }
                        result.BamProcess.Dispose();
                        throw new Exception(error);

                    }
                }
            }
            catch (Exception)
            {
                // Every failure ends the run's cache entry: an unknown id, a non-zero exit, a read
                // or compression error, or a faulted task, whose Result throws AggregateException.
                // Rethrowing keeps the original exception for the action's status mapping.
                MemoryCache.Default.Remove(cachenameresult);
                throw;
            }

            return oResponse;
        }

        #endregion

        #region PlanList

        public class PlanListBamStandardQuery
        {
        }

        public class Maintenance
        {
            public string name { get; set; }
            
        }

        public class PlanListResponse
        {
            public string name { get; set; }
            public List<Maintenance> maintenance = new List<Maintenance>();
        }

        /// <summary>
        /// Get Bam Plan List
        /// </summary>
        [Route("getplanlist")]
        [HttpPost]
        [ResponseType(typeof(List<PlanListResponse>))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<PlanListResponse>))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult getplanlist(PlanListBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                List<PlanListResponse> oResponse = getplanlist2(oQuery);

                return Ok(oResponse);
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
        /// Same pattern as getmodellist2 for plans. Each plan lists the names found under
        /// maintenancelist/maintenance, and a missing or empty name element throws and aborts the
        /// list.
        /// </summary>
        private List<PlanListResponse> getplanlist2(PlanListBamStandardQuery oQuery)
        {
            List<PlanListResponse> oResponse = new List<PlanListResponse>();

            SERVEROBRLib.Bam oBam = new SERVEROBRLib.Bam();
            oBam.Dsn = this.ActionContext.ActionArguments["ConnectionString"] as string;
            oBam.ServerName = this.ActionContext.ActionArguments["Tenant"] as string;


            try
            {
                string xml_PlanList = oBam.GetPlanList();

                XmlDocument xmldoc_PlanList = new XmlDocument() { XmlResolver = null };
                xmldoc_PlanList.LoadXml(xml_PlanList);

                // Plans are matched at any depth under planlist. Maintenance entries are looked up
                // relative to each plan.
                foreach (XmlNode node_Plan in xmldoc_PlanList.SelectNodes("//planlist/plan"))
                {
                    PlanListResponse oPlan = new PlanListResponse();

                    oPlan.name = node_Plan["name"].FirstChild.Value;

                    foreach (XmlNode node_Maintenance in node_Plan.SelectNodes("maintenancelist/maintenance"))
                    {
                        Maintenance oMaintenance = new Maintenance();

                        oMaintenance.name = node_Maintenance["name"].FirstChild.Value;
                        // maintenance starts as an empty list, so a plan without entries
                        // serialises with [].
                        oPlan.maintenance.Add(oMaintenance);
                    }
                    oResponse.Add(oPlan);
                }
            }
            catch (Exception)
            {
                throw;
            }

            return oResponse;
        }
        #endregion PlanList


        #region Startplan

        /// <summary>
        /// Request body for startplan and startplanasync. The validation rules match the model
        /// query: planname and format are required, and an undefined format number fails
        /// EnumDataType.
        /// </summary>
        public class StartPlanBamStandardQuery
        {
            [Required]
            public string planname { get; set; }

            [Required]
            [EnumDataType(typeof(AnalyticExportationFormat))]
            public AnalyticExportationFormat format { get; set; }

            [EnumDataType(typeof(MyCompression.CompressionType))]
            public MyCompression.CompressionType filedatacompression { get; set; }

            public void validate() { }
        }

        public class StartPlanBamResponse
        {
            public MyCompression.CompressionType filedatacompression { get; set; }
            public string filedata { get; set; }
        }

        public class StartPlanAsyncBamResponse
        {
            public string id { get; set; }
        }


        /// <summary>
        /// Start Bam Plan
        /// </summary>
        [Route("startplan")]
        [HttpPost]
        [ResponseType(typeof(StartPlanBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartPlanBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startplan(StartPlanBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartPlanBamResponse oResponse = startplan2(oQuery);

                return Ok(oResponse);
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
        /// Same temp-file, compress and Base64 flow as startmodel2, using StartPlan.
        /// </summary>
        private StartPlanBamResponse startplan2(StartPlanBamStandardQuery oQuery)
        {
            StartPlanBamResponse oResponse = new StartPlanBamResponse();

            string tempexportfilename = Path.GetTempFileName();


            SERVEROBRLib.Bam oBam = new SERVEROBRLib.Bam();
            oBam.Dsn = this.ActionContext.ActionArguments["ConnectionString"] as string;
            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;
            oBam.DsnHost = MyConfig.AppSettings(tenant, "DsnHost");
            oBam.ServerName = tenant;

            try
            {
                // The format is cast by number to the library enum, and the export is written into
                // tempexportfilename.
                oBam.StartPlan(oQuery.planname, false, (SERVEROBRLib.Exportation_Format)oQuery.format, "", tempexportfilename);

                Byte[] arrayBytes = File.ReadAllBytes(tempexportfilename);

                if (oQuery.filedatacompression != MyCompression.CompressionType.None)
                {
                    string temparchivefilename = null;
                    try
                    {
                        temparchivefilename = Path.GetTempFileName();
                        MyCompression.Compress(oQuery.filedatacompression, arrayBytes, temparchivefilename);
                        arrayBytes = File.ReadAllBytes(temparchivefilename);
                    }
                    finally
                    {
                        try { File.Delete(temparchivefilename); } catch { }
                    }
                }

                oResponse.filedatacompression = oQuery.filedatacompression;
                oResponse.filedata = Convert.ToBase64String(arrayBytes);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                try { File.Delete(tempexportfilename); } catch { }
            }

            return oResponse;
        }




        [Route("startplanasync")]
        [HttpPost]
        [ResponseType(typeof(StartPlanAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.OK, Type = typeof(StartPlanAsyncBamResponse))]
        [SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [SwaggerResponse(HttpStatusCode.Unauthorized)]
        [SwaggerResponse(HttpStatusCode.Forbidden)]
        [SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
        public IHttpActionResult startplanasync(StartPlanBamStandardQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                StartPlanAsyncBamResponse oResponse = startplanasync2(oQuery);

                return Ok(oResponse);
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
        /// Same launch-and-cache flow as the other async helpers, using a /PLANL switch.
        /// </summary>
        private StartPlanAsyncBamResponse startplanasync2(StartPlanBamStandardQuery oQuery)
        {
            var oResponse = new StartPlanAsyncBamResponse();
            BamProcessResult result = new BamProcessResult();

            string guid = Guid.NewGuid().ToString();
            string tempexportfilename = Path.GetTempFileName();

            string tenant = this.ActionContext.ActionArguments["Tenant"] as string;

            string param3 = string.Format("/{0}:{1}", oQuery.format == AnalyticExportationFormat.Csv ? "CSV" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : (oQuery.format == AnalyticExportationFormat.Html ? "HTM" : (oQuery.format == AnalyticExportationFormat.IHtml ? "ITM" : (oQuery.format == AnalyticExportationFormat.Xml ? "XML" : (oQuery.format == AnalyticExportationFormat.Txt ? "TXT" : "JSN"))))), tempexportfilename);
            // Plan Monthly with Csv and tenant T1 gives "/PLANL:Monthly" "/CSV:X.tmp" /SERVER:T1.
            string arguments = string.Format("\"/PLANL:{0}\" \"{1}\" /SERVER:{2}", SafeArgument(oQuery.planname), param3, tenant);

            try
            {
                oResponse.id = guid;

                result.filedatacompression = oQuery.filedatacompression;
                result.filename = tempexportfilename;
                result.BamProcess = ProcessAsyncHelper.ExecuteShellCommand("p5bam.exe", arguments, -1);

                string cachenameresult = string.Format("BAM:{0}", guid);
                // The same 60-minute absolute expiry applies, so the plan's result must be
                // collected through getasyncresult within that time.
                MemoryCache.Default.Set(cachenameresult, result, DateTimeOffset.Now.AddMinutes(60));

            }
            catch (Exception)
            {
                throw;
            }

            return oResponse;
        }

        #endregion Startplan




    }
}
