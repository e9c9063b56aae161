/*
 * Serves POST endpoints of a supervision web API: model deletion, user preferences, notification
 * resend, purges of transmission, notification and event history rows, and reads of exit lists,
 * notification detail and notification history. Each public action validates its model, delegates
 * to a Requests.Common helper or to a private worker whose name ends in 2, and turns exceptions
 * into status codes. Most workers take the connection string from the action arguments under
 * "ConnectionString", open an OleDb connection, run UserEntity.Check on it, then run SQL with
 * positional "?" parameters. Those parameters must be added in the same order as their markers
 * appear in the command text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.InteropServices;
using System.Web;
using System.Web.Http;


namespace CalneZo
{
	public partial class SupeaController : ApiController
	{
		#region Transmission - Historique de transmission

		/// <summary>
		/// Deletes a model through Requests.Common.Model, tagged with the Supervision web service
		/// name, passing the action context and the query unchanged. No database work happens in
		/// this controller for this route.
		/// </summary>
		[Route("deletemodel")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult DeleteModel(Requests.Common.Model.DeleteQuery oQuery)
		{
			try
			{
				// Every action answers 400 on an invalid model before any work is done. After
				// that, ForbiddenException maps to 403, UnauthorizedAccessException to 401, and
				// any other exception to 400 carrying its message.
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				new Requests.Common.Model { webServiceName = Requests.Common.WebServiceName.Supervision}.Delete(ActionContext, oQuery);				
				// Success returns an empty 200. The ResponseType attribute only describes that
				// shape for API documentation.
				return Ok();
			}
			catch (ForbiddenException)
			{
				// The specific catches have to stay ahead of catch (Exception). C# rejects a
				// specific catch placed after the general one.
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				// Any other failure is reported as 400 carrying only the exception message,
				// whether it came from SQL, COM or XML work in the worker.
				return BadRequest(ex.Message);
			}
		}

		#endregion


		#region Mon compte / Préférences de l'utilisateur
		/// <summary>
		/// Returns the caller's preferences as stored JSON text, fetched by
		/// Requests.Common.Preferences.Get for the holder named in the query.
		/// </summary>
		[Route("getpreferences")]
		[HttpPost]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult GetPreferences(PdsHolderQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var supea = new Requests.Common.Preferences();
				// If Get returns null, the StringContent constructor below throws
				// ArgumentNullException, and the catch turns that into a 400.
				var data = supea.Get(ActionContext, oQuery);
				// -----------------------------------------------------------------------
				var response = Request.CreateResponse(HttpStatusCode.OK);
				// The preferences come back as a raw string and are sent unchanged as UTF-8 JSON,
				// so Get must return text that is already JSON.
				response.Content = new StringContent(data, System.Text.Encoding.UTF8, "application/json");
				// ResponseMessage sends the prepared message as it is. Returning Ok(data) would
				// serialize the string again as a quoted JSON string literal.
				return ResponseMessage(response);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Stores preferences through Requests.Common.Preferences.Save and answers with an empty
		/// 200 when no exception is thrown.
		/// </summary>
		[Route("savepreferences")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult SavePreferences(Requests.Common.Preferences.SaveQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var supea = new Requests.Common.Preferences();
				// Save receives the action context, so it can resolve the caller and connection
				// details itself. This action passes nothing else.
				supea.Save(ActionContext, oQuery);
				// -----------------------------------------------------------------------
				return Ok();
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}

		#endregion


		#region Ntf & Transmission - Re-écoulement Notification
		/// <summary>
		/// Asks the notification server component to replay one notification history entry,
		/// identified by oQuery.id.
		/// </summary>
		[Route("resendntf")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult resendntf(ResentNtfQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				ReSendNtf2(oQuery);
				// 200 only means ReSend returned without throwing. Any COM or interop exception
				// raised during the replay ends as a 400 with its message.
				return (Ok());
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Unlike the database workers, this overload of Check is called without an open
		/// connection. The resend itself runs through a COM object, which receives the raw
		/// connection string.
		/// </summary>
		private void ReSendNtf2(ResentNtfQuery oQuery)
		{
			//-- Check action context parameters and rights
			var userEntity = new UserEntity();
			// Rights are checked before the resend is triggered; a ForbiddenException or
			// UnauthorizedAccessException thrown here becomes 403 or 401 in the caller.
			userEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

			//-- Rejeu notif
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			// The resend component is the notification server's class (CLSID 39A1F5D2-0ED4-11D3-8B65-00A024A7D848).
			var oType = typeof(SERVERNTFLib.Report);
			// Activator.CreateInstance on the interop type creates the COM object. ReSend then
			// gets the history id and the same connection string the SQL workers use.
			var oTools = Activator.CreateInstance(oType);
			((SERVERNTFLib.Report)oTools).ReSend(oQuery.id, connectionString);
			
		}
		#endregion

		#region Purge historique Transmission

		/// <summary>
		/// Deletes transmission history rows whose ids are listed in the query, after the rights
		/// check.
		/// </summary>
		[Route("purgetrnhisto")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult purgetrnhisto(PurgeItemQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				purgetrnhisto2(oQuery);
				// 200 is returned even when none of the ids matched a row, because the worker does
				// not look at the number of deleted rows.
				return Ok();
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Builds one DELETE on HST_TRS with an IN list sized to oQuery.ids. One marker is added
		/// per id, so the whole batch goes in a single statement.
		/// </summary>
		private void purgetrnhisto2(PurgeItemQuery oQuery)
		{
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			// The using block disposes the connection even when Check or the DELETE throws before
			// the explicit Close below is reached.
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				// Rights are checked on the open connection before anything is deleted, so a
				// refused check leaves the table untouched.
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// -------------------------------------------------------------------
				// Compute sql command 
				string ListValue = "?";
				// An empty ids list still yields a single "?" with no parameter bound, so the
				// command fails at execution and the caller answers BadRequest.
				if (oQuery.ids.Count > 1)
					ListValue += string.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));  // don't forget to add 1 because first '?' is added previously
				// command
				var command = new OleDbCommand();
				command.Connection = connection;
				// The foreach adds parameters in list order. That is the order the "?" markers are
				// filled, since OleDb binds by position and ignores the names.
				foreach (Int32 id in oQuery.ids)
				{
					// Duplicate ids only repeat a value inside the IN list and delete nothing
					// extra.
					command.Parameters.Add("?", OleDbType.Integer).Value = id;
				}
				// Worked example: ids [5, 9, 12] gives Count 3, so ListValue is "?" plus two ",?"
				// segments, "?,?,?". The text becomes DELETE FROM HST_TRS WHERE HSTTRSID
				// IN(?,?,?), bound to 5, 9 and 12.
				command.CommandText = $"DELETE FROM HST_TRS WHERE HSTTRSID IN({ListValue})";
				// execute
				var reader = command.ExecuteReader();
				// ExecuteReader is used to run a statement that returns no rows. Closing the
				// reader is all that is needed to finish it.
				reader.Close();
				// The command is disposed explicitly. The connection is closed here and then
				// disposed again when the using block exits, which is harmless.
				command.Dispose();
				// close
				connection.Close();
			}
		}

		/// <summary>
		/// Deletes notification history rows by id, built the same way as the transmission purge.
		/// </summary>
		[Route("purgentfhisto")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult purgentfhisto(PurgeItemQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				purgentfhisto2(oQuery);
				return Ok();
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Removes HST_NTF rows whose IDHSTNTF is in oQuery.ids. The placeholders, parameter
		/// binding and rights check match purgetrnhisto2.
		/// </summary>
		private void purgentfhisto2(PurgeItemQuery oQuery)
		{
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// -------------------------------------------------------------------
				// Compute sql command 
				string ListValue = "?";
				// With exactly one id the condition is false and ListValue stays "?", which
				// matches the single parameter bound below.
				if (oQuery.ids.Count > 1)
					ListValue += string.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));  // don't forget to add 1 because first '?' is added previously
				// command
				var command = new OleDbCommand();
				command.Connection = connection;
				foreach (int id in oQuery.ids)
				{
					command.Parameters.Add("?", OleDbType.Integer).Value = id;
				}
				// Only HST_NTF is touched by this statement. Other tables keyed by IDHSTNTF, such
				// as DATANTF read by the detail route, are not part of it.
				command.CommandText = $"DELETE FROM HST_NTF WHERE IDHSTNTF IN({ListValue})";
				// execute
				var reader = command.ExecuteReader();
				// The number of deleted rows is never read, so unknown ids still produce 200.
				reader.Close();
				command.Dispose();
				// close
				connection.Close();
			}
		}
		#endregion

		#region Purge event log
		/// <summary>
		/// Deletes event log entries by AUDITID after validation, mapping errors like the other
		/// actions.
		/// </summary>
		[Route("purgeeventlog")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NoPayloadResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult purgeeventlog(PurgeItemQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				purgeeventlog2(oQuery);
				return Ok();
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Deletes EVENT rows by AUDITID in one statement, after the rights check.
		/// </summary>
		private void purgeeventlog2(PurgeItemQuery oQuery)
		{
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			// The connection must be open before Check runs, because this Check overload receives
			// it.
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// -------------------------------------------------------------------
				// Compute sql command 
				string ListValue = "?";
				if (oQuery.ids.Count > 1)
					ListValue += string.Concat(Enumerable.Repeat(",?", oQuery.ids.Count - 1));  // don't forget to add 1 because first '?' is added previously
				// command
				var command = new OleDbCommand();
				command.Connection = connection;
				foreach (Int32 id in oQuery.ids)
				{
					command.Parameters.Add("?", OleDbType.Integer).Value = id;
				}
				// Example: ids [42] gives DELETE FROM EVENT WHERE AUDITID IN(?) with one integer
				// parameter set to 42.
				command.CommandText = $"DELETE FROM EVENT WHERE AUDITID IN({ListValue})";
				// execute
				var reader = command.ExecuteReader();
				reader.Close();
				command.Dispose();
				// close
				connection.Close();
			}
		}
		#endregion

		#region Transmission - Exit liste Detail
		#region Data - Detail Exit Liste

		#endregion
		
		/// <summary>
		/// Returns, as a JSON array, every exit execution row recorded for one file id.
		/// </summary>
		[Route("getexitlist")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(List<ExitSupeaResponse>))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ExitSupeaResponse>))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getexitlist(ExitSupeaQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var data = getexitlist2(oQuery);
				return Ok(data);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Reads HST_EXITS rows for oQuery.id and maps each one to an ExitSupeaResponse, keeping
		/// the order of the SQL ORDER BY.
		/// </summary>
		private List<ExitSupeaResponse> getexitlist2(ExitSupeaQuery oQuery)
		{
			// The list starts empty, so an id with no rows gives an empty array with status 200,
			// not an error.
			var data = new List<ExitSupeaResponse>();
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// ------------------------------------------------------------------------
				// Read data in base
				var command = new OleDbCommand();
				command.Connection = connection;
				// Rows for one file id, grouped by exit type and then by exit order within each
				// type.
				string sRequest = "SELECT ID_FIC,TYPEEXIT,ORDEREXIT,EXITNAME,DATE_REC,NBRETRY,NOMUTILISATEUR,DATETIMEDEB,DATETIMEFIN,RCEXIT,LIBRCEXIT \r\n" +
								  "FROM HST_EXITS WHERE ID_FIC=? ORDER BY TYPEEXIT,ORDEREXIT";
				command.CommandText = sRequest;
				// The single marker in the query is ID_FIC, bound as an integer from oQuery.id.
				command.Parameters.Add("?", OleDbType.Integer).Value = oQuery.id;
				var reader = command.ExecuteReader();
				while (reader.Read())
				{
					var line = new ExitSupeaResponse();
					// DBNull.ToString returns an empty string, so NULL text columns become "" here
					// and in the name, user and detail fields.
					line.id = reader["ID_FIC"].ToString().Trim();
					// TYPEEXIT is cast to ExitType without a range check, so a value outside the
					// enum still comes through as a number.
					line.type = (ExitType)reader.GetInteger("TYPEEXIT");
					line.order = reader.GetInteger("ORDEREXIT");
					line.name = reader["EXITNAME"].ToString().Trim();
					// A NULL date column is returned as a null date in the nullable response fields.
					line.date = reader.IsDBNull(reader.GetOrdinal("DATE_REC")) ? (DateTime?)null : reader.GetDateTime(reader.GetOrdinal("DATE_REC"));
					// The integer columns go through the GetInteger reader helper by column name.
					line.retry = reader.GetInteger("NBRETRY");
					line.user = reader["NOMUTILISATEUR"].ToString().Trim();
					line.start = reader.IsDBNull(reader.GetOrdinal("DATETIMEDEB")) ? (DateTime?)null : reader.GetDateTime(reader.GetOrdinal("DATETIMEDEB"));
					line.end = reader.IsDBNull(reader.GetOrdinal("DATETIMEFIN")) ? (DateTime?)null : reader.GetDateTime(reader.GetOrdinal("DATETIMEFIN"));
					line.rc = reader.GetInteger("RCEXIT");
					line.detail = reader["LIBRCEXIT"].ToString().Trim();
					data.Add(line);
				}
				reader.Close();
				command.Dispose();
				// close
				connection.Close();
			}
			return data;
		}
		#endregion


		#region Transmission - Mailing Detail
		#region Data - Detail Mailing

		#endregion
		
		/// <summary>
		/// Returns the stored content of one notification: its body text and any attachments, taken
		/// from the DATANTF blob.
		/// </summary>
		[Route("getntfhstdetail")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NtfHstDetailSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(NtfHstDetailSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult getntfhstdetailDetail(NtfHstDetailQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var data = GetNtfHstDetail2(oQuery);
				return Ok(data);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Loads the DATANTF blob for oQuery.id, parses it as XML, and fills body, attachment names
		/// and attachment data. Unless the caller's entity code is "$AA$", the row must also belong
		/// to a VPNAME linked to the holder.
		/// </summary>
		private NtfHstDetailSupeaResponse GetNtfHstDetail2(NtfHstDetailQuery oQuery)
		{
			var data = new NtfHstDetailSupeaResponse();
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// ------------------------------------------------------------------------
				// Read data in base
				var command = new OleDbCommand();
				command.Connection = connection;				
				string sRequest = @"SELECT IDHSTNTF,DATANTF FROM DATANTF WHERE IDHSTNTF=?";
				// The comparison ignores case, so "$aa$" also skips the holder restriction. A null
				// entitycode throws here and the request ends as 400.
				bool noRight = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);
				// Appending the holder subquery adds a second "?" marker after IDHSTNTF=?. That is
				// why the id is bound first and the holder code second.
				if (!noRight)
					sRequest += " AND IDHSTNTF IN (SELECT IDHSTNTF FROM HST_NTF WHERE VPNAME IN (SELECT RTRIM(VPNAME) FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?)))";
				command.CommandText = sRequest;
				// Example: id 17 for a non-"$AA$" entity binds 17 as the first parameter and the
				// holder code as the second.
				command.Parameters.Add("?", OleDbType.Integer).Value = oQuery.id;				
				// The holder code is bound as VarChar with a size of 8, the same as in the history
				// list query.
				if (!noRight)
					command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
				var reader = command.ExecuteReader();
				// Only the first row for this id is read. When no row matches, the response comes
				// back with id, body and attachments all null.
				if (reader.Read())
				{
					data.id = reader.GetInteger("IDHSTNTF");
					// If DATANTF is NULL, the cast from DBNull to byte[] throws
					// InvalidCastException, which ends as 400.
					byte[] bNotification = (byte[])reader["DATANTF"];					
					// The notification blob is first decoded as UTF-8 to read BODY. Attachments
					// are read in a second pass under another encoding.
					string sNotification = System.Text.Encoding.UTF8.GetString(bNotification);
					// With XmlResolver set to null, the parser will not fetch external resources
					// that the XML refers to.
					var xd = new System.Xml.XmlDocument() { XmlResolver = null };
					xd.LoadXml(sNotification);
					// Only the first NTF element is used; if none exists, indexing the empty node
					// list throws and the caller answers BadRequest.
					var node = xd.SelectNodes("//NTF")[0];
					// If the NTF element has no BODY child, the indexer returns null and reading
					// InnerText throws, which ends as 400.
					data.body = node["BODY"].InnerText;
					// Attachment lists are only filled when at least one ATTACHMENT node exists;
					// otherwise attachedfilenames and attachedfiles stay null rather than empty.
					if (xd.SelectNodes("//NTF/ATTACHMENT").Count > 0)
					{
						// Force encoding to Windows-1252 (ANSI)
						string sNotification2 = System.Text.Encoding.Default.GetString(bNotification);
						// The replacement only matches this exact declaration text. A declaration
						// written any other way is left as it is.
						sNotification2 = sNotification2.Replace(@"<?xml version=""1.0"" encoding=""utf-8""?>", @"<?xml version=""1.0"" encoding=""windows-1252""?>");
						var xd2 = new System.Xml.XmlDocument() { XmlResolver = null };
						// The second parse works on the same bytes decoded with the system default
						// encoding. Only attachment nodes are read from it; the body keeps its
						// UTF-8 reading.
						xd2.LoadXml(sNotification2);
						//-- atachments data
						var attachments = xd2.SelectNodes("//NTF/ATTACHMENT");
						var listfilenames = new List<string>();
						var listfilesdata = new List<string>();
						foreach (System.Xml.XmlNode attachment in attachments)
						{
							// Names and data are added in document order in one loop, so
							// attachedfilenames[i] always belongs with attachedfiles[i].
							listfilenames.Add(attachment["NAME"].InnerText);
							listfilesdata.Add(attachment["DATA"].InnerText);
						}
						// DATA text is passed on as it is in the XML, with no decoding of its
						// content here.
						data.attachedfilenames = listfilenames;
						data.attachedfiles = listfilesdata;
					}
				}
				// The reader is closed after at most one row has been read.
				reader.Close();
				command.Dispose();
				// close
				connection.Close();
			}
			return data;
		}
		#endregion

		#region Transmission - Mailing Liste
		#region Data - Mailing Liste

		#endregion
		/// <summary>
		/// Lists notification history rows, filtered by the request filter and by the holder's
		/// rights unless the entity code is "$AA$".
		/// </summary>
		[Route("getntfhst")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(NtfHstSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(NtfHstSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult GetNtfHst(NtfHstQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var data = GetNtfHst2(oQuery);
				return Ok(data);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		/// <summary>
		/// Builds a SELECT over HST_NTF, left-joined to ENTITE for the entity name, adds an
		/// optional rights clause and an optional filter clause, then maps every row, newest first.
		/// </summary>
		private List<NtfHstSupeaResponse> GetNtfHst2(NtfHstQuery oQuery)
		{
			var data = new List<NtfHstSupeaResponse>();
			//-- Open connection
			var connectionString = ActionContext.ActionArguments["ConnectionString"] as string;
			using (var connection = new OleDbConnection(connectionString))
			{
				connection.MyOpen();
				//-- Check action context parameters and rights
				var userEntity = new UserEntity();
				userEntity.Check(ActionContext, connection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);                                                      //-- Check

				// ------------------------------------------------------------------------
				// Read data in base
				bool noRight = oQuery.entitycode.Equals("$AA$", StringComparison.InvariantCultureIgnoreCase);
				var command = new OleDbCommand();
				command.Connection = connection;
				// whereClause holds the SQL fragment from DbFilterClause. It stays empty when the
				// request has no filter to apply.
				string whereClause = "";
				string sRequest = "SELECT IDHSTNTF,TYPE,DATENTF,TR.VPNAME,E.NOM AS ENTITYNAME,ALIASNTF,OBJECT,NOMFICTRACE,PTCEXTRAINFO,NOMDOM,TYPENTF,NUMREQINT,NUMREQEX \r\n" +
								  "FROM HST_NTF TR LEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)";
				// The filter takes its language from the UserEntity after Check has run on it.
				var filter = new HST_NTF_Filter();
				filter.m_language = userEntity.m_language;
				// Example: for "$AA$", noRight is true, so withWhere is true and no rights clause
				// is added.
				filter.withWhere = noRight;
				// The filter clause is built before the rights clause is known to be present;
				// withWhere tells it whether it starts the WHERE or appends to the existing one.
				whereClause = DbFilterClause.ToString(oQuery.filter, filter);
				// The rights subquery is attached directly after the FROM clause, ahead of the
				// filter fragment appended below.
				if (!noRight)
				{
					// For other entity codes the rows are limited to the VPNAMEs linked through
					// UTILS and IUT to the holder's user id. This clause adds the first positional
					// parameter, so it must come before any parameter the filter might need.
					sRequest += " WHERE TR.VPNAME IN (SELECT RTRIM(VPNAME) FROM UTILS,IUT WHERE UTILS.VUNAME=IUT.VUNAME AND IUT.ID_UTIL=(SELECT ID_UTIL FROM IUT WHERE IUT.VUNAME=?))";
					// The holder code is bound as VarChar with a size of 8.
					command.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
				}
				// An empty fragment adds nothing, so a "$AA$" caller with no filter reads every
				// HST_NTF row.
				if (whereClause.Length > 0)
					sRequest += whereClause;
				// Newest notifications come first.
				command.CommandText = $"{sRequest} ORDER BY DATENTF DESC";
				// Example: a non-"$AA$" caller with no filter runs the base SELECT, then the WHERE
				// TR.VPNAME IN subquery, then ORDER BY DATENTF DESC, with one bound parameter.
				var reader = command.ExecuteReader();
				while (reader.Read())
				{
					var line = new NtfHstSupeaResponse();
					line.id = reader.GetInteger("IDHSTNTF");
					// TYPE and TYPENTF are cast to their enums without a range check.
					line.type = (HstType)reader.GetInteger("TYPE");
					// DATENTF is read without a NULL check, so a NULL date throws and the whole
					// request ends as 400.
					line.date = reader.GetDateTime(reader.GetOrdinal("DATENTF"));
					line.tabentitycode = reader["VPNAME"].ToString().Trim();
					// Because of the LEFT OUTER JOIN, a VPNAME with no matching ENTITE row yields
					// a NULL ENTITYNAME, which becomes "" here.
					line.entityname = reader["ENTITYNAME"].ToString().Trim();
					line.alias = reader["ALIASNTF"].ToString().Trim();
					line.objet = reader["OBJECT"].ToString().Trim();
					line.tracefile = reader["NOMFICTRACE"].ToString().Trim();
					// A NULL PTCEXTRAINFO column leaves traceinfo null.
					byte[] bufferlog = reader["PTCEXTRAINFO"] as byte[];
					// When present, the extra trace information blob is decoded as UTF-8 text.
					line.traceinfo = bufferlog == null ? null : System.Text.Encoding.UTF8.GetString(bufferlog);
					line.domain = reader["NOMDOM"].ToString().Trim();
					// TYPENTF is cast to NtfProtocol and TYPE to HstType in the same way, so
					// unknown codes come through as bare numbers.
					line.protocolname = (NtfProtocol)reader.GetInteger("TYPENTF");
					line.internalref = reader["NUMREQINT"].ToString().Trim();
					line.externalref = reader["NUMREQEX"].ToString().Trim();
					data.Add(line);
				}
				reader.Close();
				command.Dispose();
				// close
				connection.Close();
			}
			// An empty result is returned as an empty list with status 200.
			return data;
		}
		#endregion		


		#region Transmission - Historique de Trame Liste
		#region Data - Historique de trame Liste

		#endregion
		/// <summary>
		/// Returns the frame history produced by GetTransHst2 for the query, with the same
		/// validation and exception mapping as the other actions.
		/// </summary>
		[Route("gettranshst")]
		[HttpPost]
		[System.Web.Http.Description.ResponseType(typeof(TransHstSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.OK, Type = typeof(TransHstSupeaResponse))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Unauthorized)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.Forbidden)]
		[Swashbuckle.Swagger.Annotations.SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public IHttpActionResult GetTransHst(TransHstQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return BadRequest(ModelState);
				// -----------------------------------------------------------------------
				var data = GetTransHst2(oQuery);
				// The worker's result is serialized by Ok as the response body.
				return Ok(data);
			}
			catch (ForbiddenException)
			{
				return StatusCode(HttpStatusCode.Forbidden);
			}
			catch (System.UnauthorizedAccessException)
			{
				return StatusCode(HttpStatusCode.Unauthorized);
			}
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}
		#endregion		


	}
}
