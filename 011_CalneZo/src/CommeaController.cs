/*
 * Exposes four POST endpoints under v1/commea, named for EBICS key initialisation, change,
 * revocation and edition. Each one creates a new SERVERCOMLib Ebics COM object for the request and
 * calls one method on it. Each public action relies on model binding and on the DataAnnotations
 * rules of its nested request class. If those rules fail it returns 400 with the ModelState;
 * otherwise it calls a private worker whose name ends in "2". The worker fills the COM object with
 * the ConnectionString, ComComputerName and Tenant entries of ActionContext.ActionArguments, then
 * with the request fields, then makes the single COM call. Only the edition endpoint returns data:
 * a file written by the COM object, optionally compressed, encoded as base64.
 */
using System;
using System.Web.Http;
using System.Web.Http.Description;
using System.Net;
using SERVERCOMLib;
using File = System.IO.File;
using CalneZo;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.ComponentModel.DataAnnotations;
namespace CalneZo
{
	/// <summary>
	/// The prefix combines with each action's Route attribute, so for example the first action
	/// answers at v1/commea/ebicsinitialisationkeys.
	/// </summary>
	[RoutePrefix("v1/commea")]
    [GroupName("COM Extended Production Api")]
    [UmapiRole(UmapiRoleLevel.ExtendedApi)]
    public class CommeaController : ApiController
	{
		
#region methods

		#region EbicsInitialisationKeys

        /// <summary>
        /// Bound from the POST body. RegularExpressionAttribute accepts null or empty values, so
        /// each string also carries Required to reject missing ones, and the pattern must match the
        /// whole value.
        /// </summary>
        public class EbicsInitialisationKeysCommeaRequest
        {
            /// <summary>
            /// Accepts either the literal $AA$ or 1 to 8 letters, digits or underscores.
            /// </summary>
            [Required][RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode {get;set;}
            /// <summary>
            /// Any 1 to 8 characters except a line break.
            /// </summary>
            [Required][RegularExpression(@"^.{1,8}$")]
            public string clientcode {get;set;}
            /// <summary>
            /// 1 to 35 letters, digits or spaces.
            /// </summary>
            [Required][RegularExpression(@"^[ a-zA-Z0-9]{1,35}$")]
            public string identitycode {get;set;}
            /// <summary>
            /// 1 to 35 letters, digits, commas or equals signs.
            /// </summary>
            [Required][RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid {get;set;}
            public void validate()
            {
            }
        }

        /// <summary>
        /// Has no properties, so a successful call answers 200 with an empty JSON object.
        /// </summary>
        public class EbicsInitialisationKeysComeaResponse
        {
        }

        [Route("ebicsinitialisationkeys")]
        [HttpPost]
        [ResponseType(typeof(CommeaController.EbicsInitialisationKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommeaController.EbicsInitialisationKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult EbicsinitialisationKeys(CommeaController.EbicsInitialisationKeysCommeaRequest oQuery)
        {
            try
            {
                // ModelState already holds the validation results from binding, so invalid input
                // returns 400 before any COM object is created.
                if (!ModelState.IsValid)
                    return this.BadRequest(this.ModelState);

                var res = this.EbicsinitialisationKeys2(oQuery);
                return Ok(res);
            }
            catch (ForbiddenException)
            {
                // ForbiddenException and UnauthorizedAccessException become bare status codes. C#
                // requires these specific catches to come before the general one below.
                return this.StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return this.StatusCode(HttpStatusCode.Unauthorized);
            }
            catch(Exception e)
            {
                // Every other failure becomes 400 with the exception message rather than 500. This
                // includes COM errors and a KeyNotFoundException raised when an ActionArguments
                // entry is absent.
                return this.BadRequest(e.Message);
            }
        }
        
        /// <summary>
        /// Creates a new Ebics instance for every call and returns the still empty response object
        /// once InitCntr completes.
        /// </summary>
        CommeaController.EbicsInitialisationKeysComeaResponse EbicsinitialisationKeys2(CommeaController.EbicsInitialisationKeysCommeaRequest oQuery)
		{				
			CommeaController.EbicsInitialisationKeysComeaResponse ret = new CommeaController.EbicsInitialisationKeysComeaResponse();	
		

			Ebics eb = new Ebics();


				
			// The dictionary indexer throws if a key is absent. A present value that is not a
			// string becomes null through the as cast.
			eb.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
				
			eb.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
				
			// The tenant goes into DuplicataName.
			eb.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;
				
			// The request fields are copied one to one, with identitycode going into Alias.
			eb.EntityName = oQuery.entitycode;
			eb.ServiceName = oQuery.servicecode;
			eb.ClientName = oQuery.clientcode;
			eb.Alias = oQuery.identitycode;
			eb.UserID = oQuery.userid;

			try {
				// The catch only rethrows, so any exception reaches the action's handlers
				// unchanged.
				eb.InitCntr();
			} catch (System.Exception) {
				throw;
			}


			return ret;
			
		}
		
		#endregion EbicsInitialisationKeys
		
		#region EbicsChangeKeys

        /// <summary>
        /// Takes the same identity fields and rules as the initialisation request, plus three
        /// certificate strings. Because Required rejects empty strings and MaxLength caps them at
        /// 255 characters, each certificate must be 1 to 255 characters long.
        /// </summary>
        public class EbicsChangeKeysCommeaRequest
        {
            [Required][RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode {get;set;}
            [Required][RegularExpression(@"^.{1,8}$")]
            public string clientcode {get;set;}
            [Required][RegularExpression(@"^[ a-zA-Z0-9]{1,35}$")]
            public string identitycode {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid {get;set;}
            [Required][MaxLength(255)]
            public string signaturecertificate {get;set;}
            [Required][MaxLength(255)]
            public string authenticationcertificate {get;set;}
            [Required][MaxLength(255)]
            public string ciphercertificate {get;set;}
            public void validate()
            {
            }
        }

        public class EbicsChangeKeysComeaResponse
        {
        }

        [Route("ebicschangekeys")]
        [HttpPost]
        [ResponseType(typeof(CommeaController.EbicsChangeKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommeaController.EbicsChangeKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult EbicschangeKeys(CommeaController.EbicsChangeKeysCommeaRequest oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return this.BadRequest(this.ModelState);

                var res = this.EbicschangeKeys2(oQuery);
                return Ok(res);
            }
            catch (ForbiddenException)
            {
                return this.StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return this.StatusCode(HttpStatusCode.Unauthorized);
            }
            catch(Exception e)
            {
                return this.BadRequest(e.Message);
            }
        }
        
        CommeaController.EbicsChangeKeysComeaResponse EbicschangeKeys2(CommeaController.EbicsChangeKeysCommeaRequest oQuery)
		{				
			CommeaController.EbicsChangeKeysComeaResponse ret = new CommeaController.EbicsChangeKeysComeaResponse();	
		

			Ebics eb = new Ebics();


				
			eb.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
				
			eb.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
				
			eb.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;
				
			eb.EntityName = oQuery.entitycode;
			eb.ServiceName = oQuery.servicecode;
			eb.ClientName = oQuery.clientcode;
			eb.Alias = oQuery.identitycode;
			eb.UserID = oQuery.userid;
			// The signature, authentication and cipher certificates map to SigCert, AutCert and
			// EncCert.
			eb.SigCert = oQuery.signaturecertificate;
			eb.AutCert = oQuery.authenticationcertificate;
			eb.EncCert = oQuery.ciphercertificate;

			// ChangeCntr is called through the SERVERCOMLib.IEbics interface rather than on the
			// Ebics class.
			try {
				((SERVERCOMLib.IEbics)eb).ChangeCntr(0);
			} catch (System.Exception) {
				throw;
			}


			return ret;
			
		}
		
		#endregion EbicsChangeKeys
		
		#region EbicsRevokationKeys

        /// <summary>
        /// Inherits every property and validation attribute of the initialisation request, so
        /// revocation accepts exactly the same body.
        /// </summary>
        public class EbicsRevokationKeysCommeaRequest : EbicsInitialisationKeysCommeaRequest
        {
        }

        /// <summary>
        /// Inherits the empty initialisation response, so revocation also answers 200 with an empty
        /// JSON object.
        /// </summary>
        public class EbicsRevokationKeysComeaResponse : EbicsInitialisationKeysComeaResponse
        {
        }

        [Route("ebicsrevokationkeys")]
        [HttpPost]
        [ResponseType(typeof(CommeaController.EbicsRevokationKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommeaController.EbicsRevokationKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult EbicsrevokationKeys(CommeaController.EbicsRevokationKeysCommeaRequest oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return this.BadRequest(this.ModelState);

                var res = this.EbicsrevokationKeys2(oQuery);
                return Ok(res);
            }
            catch (ForbiddenException)
            {
                return this.StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return this.StatusCode(HttpStatusCode.Unauthorized);
            }
            catch(Exception e)
            {
                return this.BadRequest(e.Message);
            }
        }
        
        /// <summary>
        /// Same setup as initialisation, but the single COM call is ResetCert.
        /// </summary>
        CommeaController.EbicsRevokationKeysComeaResponse EbicsrevokationKeys2(CommeaController.EbicsRevokationKeysCommeaRequest oQuery)
		{				
			CommeaController.EbicsRevokationKeysComeaResponse ret = new CommeaController.EbicsRevokationKeysComeaResponse();	
		

			Ebics eb = new Ebics();


				
			eb.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
				
			eb.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
				
			eb.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;
				
			eb.EntityName = oQuery.entitycode;
			eb.ServiceName = oQuery.servicecode;
			eb.ClientName = oQuery.clientcode;
			eb.Alias = oQuery.identitycode;
			eb.UserID = oQuery.userid;

			try {
				eb.ResetCert();
			} catch (System.Exception) {
				throw;
			}


			return ret;
			
		}
		
		#endregion EbicsRevokationKeys
		
		#region EbicsEditionKeys

        /// <summary>
        /// Unlike the other requests, this one identifies the client by hostid and partnerid
        /// instead of identitycode.
        /// </summary>
        public class EbicsEditionKeysCommeaRequest
        {
			/// <summary>
			/// Has no validation attributes. Any value other than None makes the worker compress
			/// the returned file.
			/// </summary>
			public MyCompression.CompressionType filedatacompression{get;set;} 
            [Required][RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
            public string entitycode {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9_]{1,8}$")]
            public string servicecode {get;set;}
            [Required][RegularExpression(@"^.{1,8}$")]
            public string clientcode {get;set;}
            /// <summary>
            /// Any 1 to 35 characters except a line break.
            /// </summary>
            [Required][RegularExpression(@"^.{1,35}$")]
            public string hostid {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string partnerid {get;set;}
            [Required][RegularExpression(@"^[a-zA-Z0-9,=]{1,35}$")]
            public string userid {get;set;}
            [Required][MaxLength(255)]
            public string signaturecertificate {get;set;}
            [Required][MaxLength(255)]
            public string authenticationcertificate {get;set;}
            [Required][MaxLength(255)]
            public string ciphercertificate {get;set;}
            public void validate()
            {
            }
        }

        /// <summary>
        /// Echoes the compression type next to the base64 file content, so the client knows whether
        /// the bytes must be decompressed.
        /// </summary>
        public class EbicsEditionKeysComeaResponse
        {
			public MyCompression.CompressionType filedatacompression{get;set;} 
            public string filedata {get;set;}
        }

        [Route("ebicseditionkeys")]
        [HttpPost]
        [ResponseType(typeof(CommeaController.EbicsEditionKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(CommeaController.EbicsEditionKeysComeaResponse))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]

        public IHttpActionResult EbicseditionKeys(CommeaController.EbicsEditionKeysCommeaRequest oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                    return this.BadRequest(this.ModelState);

                var res = this.EbicseditionKeys2(oQuery);
                return Ok(res);
            }
            catch (ForbiddenException)
            {
                return this.StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return this.StatusCode(HttpStatusCode.Unauthorized);
            }
            catch(Exception e)
            {
                return this.BadRequest(e.Message);
            }
        }
        
        CommeaController.EbicsEditionKeysComeaResponse EbicseditionKeys2(CommeaController.EbicsEditionKeysCommeaRequest oQuery)
		{				
			CommeaController.EbicsEditionKeysComeaResponse ret = new CommeaController.EbicsEditionKeysComeaResponse();	
		
// Path.GetTempFileName creates an empty file with a unique name. Its path is handed to the COM
// object, and the bytes read back from it after GenInitLetter become the response content.
string tempfilename = Path.GetTempFileName();
			Ebics eb = new Ebics();


				
			eb.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
				
			eb.ComputerName = ActionContext.ActionArguments["ComComputerName"] as string;
				
			eb.DuplicataName = ActionContext.ActionArguments["Tenant"] as string;
				
			eb.EntityName = oQuery.entitycode;
			eb.ServiceName = oQuery.servicecode;
			eb.ClientName = oQuery.clientcode;
			eb.HostID = oQuery.hostid;
			eb.PartnerID = oQuery.partnerid;
			eb.UserID = oQuery.userid;
			eb.SigCert = oQuery.signaturecertificate;
			eb.AutCert = oQuery.authenticationcertificate;
			eb.EncCert = oQuery.ciphercertificate;

eb.TempFileName = tempfilename ;
			try {
				byte[] tmp;
				try {
				eb.GenInitLetter();
				
// The file must be read here, before the finally block deletes it.
tmp = File.ReadAllBytes(tempfilename);
				} finally {
					// Deletion runs on success and on failure alike. Errors while deleting are
					// swallowed so they cannot replace the result or the original exception.
					try
					{
					  File.Delete(tempfilename) ;
					}catch{}
				}

	
			// With None, the raw bytes from the COM file are returned unchanged.
			if(oQuery.filedatacompression != MyCompression.CompressionType.None)
			{
				string tempfilepath = null;
			
            try
            {
				tempfilepath = Path.GetTempFileName();

                // Compress writes the compressed form of tmp into a second temporary file, which
                // is then read back to replace tmp.
                MyCompression.Compress(oQuery.filedatacompression, tmp, tempfilepath);
				tmp = File.ReadAllBytes(tempfilepath);
            }
			finally
			{ 
				// If GetTempFileName threw, tempfilepath is still null. File.Delete then throws
				// ArgumentNullException, which the empty catch absorbs.
				try
				{
				  File.Delete(tempfilepath) ;
				}catch{}
				
			}
			}
		

				ret.filedatacompression = oQuery.filedatacompression;
				// Base64 makes the bytes safe to carry in JSON; for example, 3 bytes become 4
				// characters.
				ret.filedata = Convert.ToBase64String(tmp);			
				
						
				
			} catch (System.Exception) {
				throw;
			}


			return ret;
			
		}
		
		#endregion EbicsEditionKeys
		

		
#endregion methods
}

}
