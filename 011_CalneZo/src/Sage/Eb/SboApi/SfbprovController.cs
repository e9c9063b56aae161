/*
 * Exposes two admin-only POST endpoints that create a holding or check whether one exists, both
 * keyed by an octaveid. Each action validates the posted model, delegates to a private helper and
 * maps exceptions to HTTP status codes. Both helpers go through checkDuplicate, which looks up the
 * id in the ENTITE table and throws DuplicateException depending on the bSens flag. Connection
 * string, tenant, code and user name are read from ActionContext.ActionArguments rather than
 * passed in.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using CalneZo;
using Sage.Eb.SageID;


namespace Sage.Eb.SboApi
{
    /// <summary>
    /// Provisionning api for SFB Authentification
    /// </summary>
    [RoutePrefix("v1/prov")]
    [GroupName("SFB Production Api")]
    [UmapiRole(UmapiRoleLevel.AdminApi)]
    [LicenceMode(LicenceProfil.SfbOnly)]
    public class SfbprovController : ApiController
    {
        #region Model to post

        /// <summary>
        /// Body for createhld; the attribute rules are checked through ModelState before any
        /// database work.
        /// </summary>
        public class CreateHoldingQuery
        {
            /// <summary>
            /// Only 1 to 8 ASCII letters or digits pass: "AB12" is accepted, "AB-12" or a
            /// nine-character id is rejected, which keeps values within the 8-character parameter
            /// used in checkDuplicate.
            /// </summary>
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public String octaveid { get; set; }

            [Required]
            [MaxLength(128)]
            public String holdingname { get; set; }

            public void validate()
            {

            }
        }
        #endregion

        /// <summary>
        /// create a holding 
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("createhld"), HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Created)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.NotFound)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Conflict)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult Createhld ( CreateHoldingQuery oQuery)
        {
            try
            {
                // A failed attribute rule returns 400 with the ModelState errors and skips
                // Createhld2.
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                // A null oQuery here would raise NullReferenceException, which the final catch
                // turns into 400.
                Createhld2(oQuery);
                return StatusCode(HttpStatusCode.Created);
            }
            catch (ForbiddenException fe)
            {
                // The exception message is passed back as the reason phrase of the 403 response.
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Forbidden) { ReasonPhrase = fe.Message });
            }
            catch (UnauthorizedAccessException ue)
            {
                return ResponseMessage(new HttpResponseMessage(HttpStatusCode.Unauthorized) { ReasonPhrase = ue.Message });
            }
            catch (DuplicateException)
            {
                // Here DuplicateException means a holding with this octaveid already exists.
                return StatusCode(HttpStatusCode.Conflict);

            }
            catch (Exception e)
			{
                // Any other failure, including a failed octave check or a missing action argument,
                // becomes 400 with its message.
                return BadRequest(e.Message);
			}
        }

        private void Createhld2 ( CreateHoldingQuery oQuery)
		{
            // With true, checkDuplicate throws when a row for this id is found, so creation stops
            // before any other call.
            checkDuplicate(oQuery.octaveid, true);
         
            OctaveInfo oAdminInfo = new OctaveInfo();
            // The same oAdminInfo that passed validation is handed to createHolding; on failure
            // its LastException text becomes the 400 message.
            if (oAdminInfo.ValidateOctaveInfo2(oQuery.octaveid))
            {
                // The ActionArguments indexer throws KeyNotFoundException for a missing key, while
                // "as string" yields null for a value that is not a string.
                SobCOM oSobCOM = new SobCOM(ActionContext.ActionArguments["Tenant"] as string,
                                    ActionContext.ActionArguments["CodeID"] as string,
                                   ActionContext.ActionArguments["UserName"] as string);
                oSobCOM.createHolding(oQuery, oAdminInfo);
            }
            else
            {
                throw new Exception(oAdminInfo.LastException);
            }
		}
		
        #region Model to post

        public class ExistHoldingQuery
        {
            [Required]
            [RegularExpression(@"^[a-zA-Z0-9]{1,8}$")]
            public String octaveid { get; set; }


            public void validate()
            {

            }
        }
        #endregion

        /// <summary>
        /// Existhld
        /// </summary>
        /// <param name="oQuery"></param>
        /// <returns></returns>
        [Route("existhld"), HttpPost]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.NotFound)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Conflict)]
        [Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult Existhld ( ExistHoldingQuery oQuery)
        {
            try
            {
                if (!ModelState.IsValid)
                {
                    return BadRequest(ModelState);
                }

                Existhld2(oQuery);
                // 200 means a holding with this octaveid was found.
                return StatusCode(HttpStatusCode.OK);
            }
            catch (ForbiddenException)
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }
            catch (UnauthorizedAccessException)
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
            catch (DuplicateException)
            {
                // In this endpoint DuplicateException signals that no holding exists, so it maps
                // to 404.
                return StatusCode(HttpStatusCode.NotFound);
            }
            catch (Exception e)
            {
                return BadRequest(e.Message);
            }
        }

        private void Existhld2(ExistHoldingQuery oQuery)
        {
            // With false, checkDuplicate throws only when no row matches.
            checkDuplicate(oQuery.octaveid, false);
        }

        /// <summary>
        /// Throws DuplicateException when the existence of octaveid equals bSens: with bSens true
        /// an existing id throws, with bSens false a missing id throws; otherwise it returns
        /// normally.
        /// </summary>
        private void checkDuplicate(String octaveid, Boolean bSens)
        {
            // Create the connection object
            OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string);
            oConnection.MyOpen();

            // Create the command object
            OleDbCommand oCommand = new OleDbCommand();
            oCommand.Connection = oConnection;
            oCommand.CommandText = "SELECT 1 FROM ENTITE WHERE VPNAME=?";
            // The positional "?" placeholder is bound by order, so the id is sent as a parameter
            // instead of being joined into the SQL text.
            oCommand.Parameters.Add("?", OleDbType.Char, 8).Value = octaveid;

            OleDbDataReader oReader = oCommand.ExecuteReader();
            // Read returns true if at least one matching row was found; no column value is read.
            Boolean bExist = oReader.Read();
            oReader.Close(); oCommand.Dispose();
            oConnection.Close();

            if (bExist == bSens)
            {
                throw new DuplicateException();
            }
 
        }

    }
}
