/*
 * Serves a POST API under v1/fileea through which a caller acting for an entity reads transfer
 * data from an OLE DB database. It renders a stored file to PDF and returns it base64-encoded,
 * optionally compressed, and lists HTTP transfer history lines, files made available to the entity
 * and the services the entity may write to. Display models and preferences are handed to shared
 * helpers. Each public action checks the model state and calls a private worker, then maps
 * ForbiddenException to 403, UnauthorizedAccessException to 401 and any other exception to 400.
 * Each worker takes the connection string from the "ConnectionString" action argument, checks the
 * user and restricts its queries to the requested entity code.
 */
namespace CalneZo
{
	using System;
	using System.Net;
	using System.IO;
	using System.Collections.Generic;
	using System.ComponentModel.DataAnnotations;
	using System.Web.Http;
	using System.Web.Http.Description;
	using Swashbuckle.Swagger.Annotations;
	using CalneZo.Requests.Common;
	using System.Net.Http;
	using System.Runtime.InteropServices;
	using System.Data.OleDb;
	using System.Linq;

	/// <summary>
	/// Api de service de lecture de fichier
	/// </summary>
	[RoutePrefix("v1/fileea")]
	[GroupName("File Extended Production Api")]
	[UmapiRole(UmapiRoleLevel.ExtendedApi)]
	[LicenceMode(LicenceProfil.All)]
	public class FileeaController : System.Web.Http.ApiController
	{
		/// <summary>
		/// Request body for getrpt: id selects the file, and filedatacompression defaults to None,
		/// so a request that omits it gets the raw PDF bytes; entitycode, holdercode and fncode
		/// come from PdsHolderQuery and drive the user check and ownership test.
		/// </summary>
		public class GetReportFileeaStandardQuery : PdsHolderQuery
		{
			/// <summary>Identifiant interne du fichier</summary>
			[Required]
			public int id { get; set; }

			/// <summary>Compression</summary>
			[EnumDataType(typeof(MyCompression.CompressionType))]
			public MyCompression.CompressionType filedatacompression { get; set; } = MyCompression.CompressionType.None;
		}

		/// <summary>
		/// filedatacompression repeats the value the request asked for, so the client knows whether
		/// filedata must be decompressed after base64 decoding.
		/// </summary>
		public class GetReportFileeaResponse
		{
			/// <summary>Compression</summary>
			public MyCompression.CompressionType filedatacompression { get; set; } = MyCompression.CompressionType.None;

			/// <summary>Contenu du fichier afficher dans le navigateur (converti en pdf )</summary>
			public string filedata { get; set; }
		}

		/// <summary>
		/// Recuperer le contenu d'un fichier converti en pdf
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getrpt")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(GetReportFileeaResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(GetReportFileeaResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult GetReport([FromBody] GetReportFileeaStandardQuery oQuery)
		{
			// The specific catches come before the general one so that access failures keep their
			// 403 or 401 status instead of falling into the 400 branch.
			try
			{
				// A body that fails validation, such as one missing the required id, is rejected
				// with its model errors before any user check or database access.
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				var oResponse = GetReport2(oQuery);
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
			catch (Exception ex)
			{
				// Every other failure, database and COM errors included, is returned as 400
				// carrying the exception message.
				return BadRequest(ex.Message);
			}
		}

		/// <summary>
		/// Checks the user, confirms through FileBelongsToEntity that the file id belongs to the
		/// entity, has the COM server render it to a temporary PDF, reads the PDF back, compresses
		/// it if asked, encodes it as base64 and deletes the temporary files.
		/// </summary>
		GetReportFileeaResponse GetReport2(GetReportFileeaStandardQuery oQuery)
		{
			var oResponse = new GetReportFileeaResponse();
			var oUser = new CalneZo.UserEntity();
			// This overload takes no connection; any exception it throws propagates out of
			// GetReport2 and is mapped by GetReport.
			oUser.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

			// The connection is used only for the ownership test and is closed before rendering
			// starts, so it is not held while the COM call runs.
			using (var oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string).MyOpen())
			{
				// An id that is neither a current file of the entity nor in its transfer history
				// is answered with 401, so guessing another entity's id does not return its file.
				if (!FileBelongsToEntity(oConnection, oQuery.id, oQuery.entitycode))
					throw new UnauthorizedAccessException();
				oConnection.Close();
			}

			// A new GUID gives every request its own output path in the temp folder, so concurrent
			// requests cannot overwrite each other's PDF.
			var pdffilename = Guid.NewGuid().ToString() + ".pdf";
			var reportfile = Path.Combine(Path.GetTempPath(), pdffilename);
			// The report is rendered by the transfer server's class (CLSID 3D6DA724-281D-11D3-AFF5-00001B242323); it reads
			// the file itself through the same connection string, so only the file id is passed.
			var cObj = (SERVERCOMLib.File)Activator.CreateInstance(typeof(SERVERCOMLib.File));
			// The renderer gets the same connection string that served the ownership test, so it
			// reads the file from the database that was just checked.
			cObj.Dsn = ActionContext.ActionArguments["ConnectionString"] as string;
			cObj.FileID = oQuery.id;

			try
			{
				// The COM call writes the PDF to reportfile; the user's m_language is cast to uint
				// because the COM method takes an unsigned value.
				cObj.TransformToFile(reportfile, 1, (uint)oUser.m_language);
			}
			catch (Exception)
			{
				throw;
			}

			// zipfile stays null unless compression is requested, which tells the finally block
			// whether there is a second temporary file to delete.
			string zipfile = null;
			try
			{
				// The whole PDF is loaded into memory, and base64 turns every 3 bytes into 4
				// characters, so a 300,000-byte PDF becomes a 400,000-character filedata string.
				var bytes = File.ReadAllBytes(reportfile);

				if (oQuery.filedatacompression != MyCompression.CompressionType.None)
				{
					// GetTempFileName creates an empty file and returns its path; Compress writes
					// into that path and bytes is then replaced by the compressed content.
					zipfile = Path.GetTempFileName();
					MyCompression.Compress(oQuery.filedatacompression, bytes, zipfile);
					bytes = File.ReadAllBytes(zipfile);
				}

				oResponse.filedatacompression = oQuery.filedatacompression;
				oResponse.filedata = Convert.ToBase64String(bytes);
			}
			finally
			{
				// Each delete has its own try so that a failure removing the compressed file does
				// not skip removing the PDF, and cleanup errors never replace the result or an
				// exception already in flight.
				try
				{
					if (zipfile != null)
						File.Delete(zipfile);
				}
				catch { }
				try
				{
					File.Delete(reportfile);
				}
				catch { }
			}

			return oResponse;
		}

		/// <summary>
		/// Returns true when the file id appears for the entity either among current files in
		/// TRF_FIC or in transfer history in HST_TRF; the history query runs only when the first
		/// count is zero. Example: file 42 present only in history for the entity gives counts 0
		/// then 1, so the result is true.
		/// </summary>
		private static bool FileBelongsToEntity(OleDbConnection oConnection, int fileId, string entitycode)
		{
			using (var cmd = new OleDbCommand("SELECT COUNT(*) FROM TRF_FIC WHERE ID_FIC=? AND VPNAMEFIC=?", oConnection))
			{
				// OLE DB binds ? placeholders by position, not by name, so the file id must be
				// added first and the entity code second to match the SQL.
				cmd.Parameters.Add("?", OleDbType.Integer).Value = fileId;
				// The entity code is sent as an 8-character Char parameter, the same type and size
				// used for it in every query of this controller.
				cmd.Parameters.Add("?", OleDbType.Char, 8).Value = entitycode;
				if (Convert.ToInt32(cmd.ExecuteScalar()) > 0)
					return true;
			}
			using (var cmd = new OleDbCommand("SELECT COUNT(*) FROM HST_TRF WHERE IDFICVFS=? AND VPNAME=?", oConnection))
			{
				cmd.Parameters.Add("?", OleDbType.Integer).Value = fileId;
				cmd.Parameters.Add("?", OleDbType.Char, 8).Value = entitycode;
				return Convert.ToInt32(cmd.ExecuteScalar()) > 0;
			}
		}

		/// <summary>
		/// One HTTP transfer history line as returned by getcomhst; getcomhst2 sets protocolname to
		/// Http for every row and fills the name fields from left-joined tables.
		/// </summary>
		public class ComHstSupeaResponse
		{
			/// <summary>identifiant interne</summary>
			public string id { get; set; }
			/// <summary>id du fichier</summary>
			public int fileid { get; set; }
			/// <summary>Type du fichier</summary>
			public HstType type { get; set; }
			/// <summary>Reférence</summary>
			public string externalreference { get; set; }

			/// <summary>Entite associé au transfert</summary>
			public string entitycode { get; set; }
			/// <summary>Proprietaire de l'entite associé au transfert</summary>
			public string entityname { get; set; }

			/// <summary>Service associé au transfert</summary>
			public string servicecode { get; set; }
			/// <summary>Libellé service associé au transfert</summary>
			public string servicename { get; set; }

			/// <summary>protocol du transfert</summary>
			public Protocol protocolname { get; set; }

			/// <summary>Date du fichier</summary>
			public DateTime? date { get; set; }
			/// <summary>Erreur du transfert</summary>
			public string error { get; set; }
			/// <summary>
			/// Nom du Fichier
			/// </summary>
			public string filename { get; set; }
		}



		/// <summary>
		/// Paging query for getcomhst; the filter conditions are turned into SQL by DbFilterClause
		/// with an HST_TRF_Filter and appended to the history query.
		/// </summary>
		public class ComHstSupeaQuery : PdsHolderPagingQuery
		{
			[HST_TRF_FilterConditionList]
			public List<FilterCondition> filter { set; get; }
		}

		/// <summary>
		/// Recuperer une liste des lines d'historique des derniers fichier transferreés entre 1 entite et une plateforme (protocol Http uniquement)
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getcomhst")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(List<ComHstSupeaResponse>))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<ComHstSupeaResponse>))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult getcomhst([FromBody] ComHstSupeaQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				var oResponse = getcomhst2(oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}

		/// <summary>
		/// Reads the entity's history lines, keeping only those whose service has an STFMS contract
		/// with ACCESWEB=1, and returns them newest first. Entity, service and file names come from
		/// left outer joins, so a missing row gives empty strings rather than dropping the line.
		/// </summary>
		List<ComHstSupeaResponse> getcomhst2(ComHstSupeaQuery oQuery)
		{
			// The statement ends inside the WHERE clause with the entity-code placeholder last, so
			// filter text can be appended directly and ORDER BY added afterwards; RTRIM on the
			// joined columns strips trailing blanks so they compare equal to the HST_TRF values.
			const string sqlcom = @"SELECT HSTID,IDFICVFS,TR.TYPE,DATETIME,TR.VPNAME,E.NOM AS ENTITYNAME,VFNAME,S.LIBELLE,PTCLIBRC,SECLIBRC,TR.NUMREQEX,F.NOMFICORG FROM HST_TRF TR
INNER JOIN STFMS ST ON RTRIM(ST.VXNAME)=TR.VFNAME AND RTRIM(ST.VPNAME)=TR.VPNAME AND ST.TYPE_PTC_STFMS=TR.TYPE_PTC AND ST.ACCESWEB=1
LEFT OUTER JOIN ENTITE E ON TR.VPNAME=RTRIM(E.VPNAME)
LEFT OUTER JOIN SRVC S ON TR.VFNAME=RTRIM(S.VXNAME)
LEFT OUTER JOIN TRF_FIC F ON F.ID_FIC=TR.IDFICVFS
WHERE TR.TYPE_PTC=131072 AND TR.MODETRF=1 AND TR.VPNAME=?";

			var oResponse = new List<ComHstSupeaResponse>();

			using (var oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string).MyOpen())
			{
				var oUser = new UserEntity();
				// The user check runs on the open connection before the history query; if it
				// throws, the using block still disposes the connection.
				oUser.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

				var cmd = new OleDbCommand();
				cmd.Connection = oConnection;
				var sql = sqlcom;
				// This is the only parameter; the filter text appended below is added as SQL and
				// adds no parameters to the command.
				cmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;

				// withWhere is set to false because the base statement already has its WHERE
				// clause; m_language is passed along from the checked user.
				HST_TRF_Filter oFilter = new HST_TRF_Filter() { m_language = oUser.m_language, withWhere = false };
				var o = DbFilterClause.ToString(oQuery.filter, oFilter);
				if (o.Length > 0)
					sql += o;

				// ORDER BY is added after any filter text so that it stays the last clause of the
				// statement.
				cmd.CommandText = string.Format("{0} ORDER BY DATETIME DESC", sql);

				var sqldr = cmd.ExecuteReader();

				while (sqldr.Read())
				{
					var o2 = new ComHstSupeaResponse();
					// Trim removes the padding of fixed-width columns, and a NULL column gives an
					// empty string because DBNull converts to "".
					o2.id = sqldr["HSTID"].ToString().Trim();
					o2.fileid = sqldr.GetInteger("IDFICVFS");
					// The stored TYPE integer is cast straight to HstType; C# allows a value with
					// no named member, which is then serialized as its number or however the
					// serializer handles it.
					o2.type = (HstType)sqldr.GetInteger("TYPE");
					o2.externalreference = sqldr["NUMREQEX"].ToString().Trim();
					o2.date = sqldr.GetDateTime(sqldr.GetOrdinal("DATETIME"));
					o2.entitycode = sqldr["VPNAME"].ToString().Trim();
					o2.entityname = sqldr["ENTITYNAME"].ToString().Trim();
					o2.protocolname = Protocol.Http;
					o2.servicecode = sqldr["VFNAME"].ToString().Trim();
					o2.servicename = sqldr["LIBELLE"].ToString().Trim();
					// The error text is built by HST_TRF_Filter from the current reader row.
					o2.error = HST_TRF_Filter.GetFormattedError(sqldr);
					// GetFileName keeps only the last path segment of the original name, so
					// "C:\in\a.txt" becomes "a.txt".
					o2.filename = Path.GetFileName(sqldr["NOMFICORG"].ToString().Trim());
					oResponse.Add(o2);
				}

				// Reader and command are closed here; the using block disposes the connection even
				// when the loop throws.
				sqldr.Close();
				cmd.Dispose();
				oConnection.Close();
			}

			return oResponse;
		}

		/// <summary>
		/// One file available to the entity; credate, lastaccess, aliasfic and origin stay null
		/// when their columns are NULL, and cns stays null when the contract has no certificate
		/// list.
		/// </summary>
		public class FileResponse
		{
			public int id { get; set; }
			public string entitycode { get; set; }
			public string entityname { get; set; }
			public Protocol protocolname { get; set; }
			public string servicecode { get; set; }
			public string servicename { get; set; }
			public DateTime? credate { get; set; }
			public DateTime? lastaccess { get; set; }
			public int ackcount { get; set; }
			public int nackcount { get; set; }
			public string filename { get; set; }
			public string aliasfic { get; set; }
			public string origin { get; set; }
			public SignatureEnvelop envtype { get; set; }
			public List<string> cns { get; set; }
			public bool encrypt { get; set; }
			public bool sign { get; set; }
		}


		/// <summary>
		/// Paging query for getfilelist; its filter conditions are turned into SQL by
		/// DbFilterClause with a TRF_FIC_Filter.
		/// </summary>
		public class ComFileSupeaQuery : PdsHolderPagingQuery
		{
			[TRF_FIC_FilterConditionList]
			public List<FilterCondition> filter { set; get; }
		}

		/// <summary>
		/// Recuperer une liste des fichiers mit a disposition pour 1 entite
		/// 1 ligne par fichier
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getfilelist")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(List<FileResponse>))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(List<FileResponse>))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult getFilelist([FromBody] ComFileSupeaQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				var oResponse = getFilelist2(oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}

		/// <summary>
		/// Lists the entity's files with MODEFIC=1 and ACCESFIC=0 whose read count still allows a
		/// download: NB_RELECT_AUTORISE=-1 means no limit; otherwise with a limit of 3, NBRACCACK=3
		/// is listed and 4 is not. Inner joins drop files whose entity, INFSFIC or service row is
		/// missing, while the STFMS contract is left-joined.
		/// </summary>
		List<FileResponse> getFilelist2(ComFileSupeaQuery oQuery)
		{
			var oResponse = new List<FileResponse>();

			using (var oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string).MyOpen())
			{
				var oUser = new UserEntity();
				oUser.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

				var cmd = new OleDbCommand();
				cmd.Connection = oConnection;
				cmd.CommandText = @"SELECT VPNAMEFIC,E.NOM AS VPLIB,VXNAMEFIC,S.LIBELLE,ID_FIC,NOMFICORG,ALIASFIC,NBRACCACK,NBRACCNAK,DATETIMECRE,DATETIMEACC,OVPNAMEFIC,
I.NB_RELECT_AUTORISE,I.NB_JOUR_MAD_SVR,R.TYPESIGNE_L,R.SIGNE_L,R.CERTSIGNE_L,R.CHIFFRE_L FROM TRF_FIC F
INNER JOIN ENTITE E ON RTRIM(E.VPNAME)=F.VPNAMEFIC
INNER JOIN INFSFIC I ON I.VXNAME = F.VXNAMEFIC
INNER JOIN SRVC S ON RTRIM(S.VXNAME)=F.VXNAMEFIC
LEFT OUTER JOIN STFMS R ON R.VPNAME=F.VPNAMEFIC AND R.VXNAME=F.VXNAMEFIC
WHERE VPNAMEFIC=? AND MODEFIC=1 AND ACCESFIC=0 AND(I.NB_RELECT_AUTORISE=-1 OR F.NBRACCACK<=I.NB_RELECT_AUTORISE)";
				// OLE DB binds by position, so this value fills the single placeholder VPNAMEFIC=?
				// whatever text is used as the parameter name.
				cmd.Parameters.Add(" ? ", OleDbType.Char, 8).Value = oQuery.entitycode;

				TRF_FIC_Filter oFilter = new TRF_FIC_Filter() { m_language = oUser.m_language, withWhere = false };
				var o = DbFilterClause.ToString(oQuery.filter, oFilter);
				// Filter text extends the fixed WHERE clause; this query has no ORDER BY, so rows
				// come back in whatever order the database returns.
				if (o.Length > 0)
					cmd.CommandText += o;

				var sqldr = cmd.ExecuteReader();

				while (sqldr.Read())
				{
					var o2 = new FileResponse();
					o2.id = sqldr.GetInteger("ID_FIC");
					o2.entitycode = sqldr["VPNAMEFIC"].ToString().Trim();
					o2.entityname = sqldr["VPLIB"].ToString().Trim();
					o2.protocolname = Protocol.Http;
					o2.servicecode = sqldr["VXNAMEFIC"].ToString().Trim();
					o2.servicename = sqldr["LIBELLE"].ToString().Trim();
					// Date columns are tested for DBNull first, so a missing creation or access
					// date leaves the nullable property null instead of throwing.
					if (!sqldr.IsDBNull(sqldr.GetOrdinal("DATETIMECRE")))
						o2.credate = sqldr.GetDateTime(sqldr.GetOrdinal("DATETIMECRE"));
					if (!sqldr.IsDBNull(sqldr.GetOrdinal("DATETIMEACC")))
						o2.lastaccess = sqldr.GetDateTime(sqldr.GetOrdinal("DATETIMEACC"));
					o2.ackcount = sqldr.GetInteger("NBRACCACK");
					o2.nackcount = sqldr.GetInteger("NBRACCNAK");
					// If taking the file name throws, filename stays null and the row is still
					// returned.
					try { o2.filename = Path.GetFileName(sqldr["NOMFICORG"].ToString().Trim()); } catch { }
					if (!sqldr.IsDBNull(sqldr.GetOrdinal("ALIASFIC")))
						o2.aliasfic = sqldr["ALIASFIC"].ToString().Trim();
					if (!sqldr.IsDBNull(sqldr.GetOrdinal("OVPNAMEFIC")))
						o2.origin = sqldr["OVPNAMEFIC"].ToString().Trim();
					// The signature and encryption settings come from the left-joined STFMS
					// contract of the entity for the file's service; nonzero flags mean true.
					o2.envtype = (SignatureEnvelop)sqldr.GetInteger("TYPESIGNE_L");
					o2.encrypt = sqldr.GetInteger("CHIFFRE_L") != 0;
					o2.sign = sqldr.GetInteger("SIGNE_L") != 0;

					// The certificate list is stored ';'-separated; after the split each entry's
					// "$hash=" is turned back into ";hash=", so "CN=A$hash=01;CN=B" gives
					// "CN=A;hash=01" and "CN=B". A blank but non-NULL column gives a list with one
					// empty entry.
					if (!sqldr.IsDBNull(sqldr.GetOrdinal("CERTSIGNE_L")))
					{
						o2.cns = new System.Collections.Generic.List<String>();
						var list = sqldr["CERTSIGNE_L"].ToString().Trim().Split(';');
						foreach (var item in list)
						{
							o2.cns.Add(item.Replace("$hash=", ";hash="));
						}
					}

					oResponse.Add(o2);
				}

				sqldr.Close();
				cmd.Dispose();
				oConnection.Close();
			}

			return oResponse;
		}

		/// <summary>
		/// One service the entity may write to, carrying the emission-side (_E) signature settings
		/// of its contract.
		/// </summary>
		public class ServiceElement
		{
			/// <summary>Code service</summary>
			public string code { get; set; }
			/// <summary>libelle service</summary>
			public string label { get; set; }
			public SignatureEnvelop envtype { get; set; }
			public List<string> cns { get; set; }
			public bool encrypt { get; set; }
			public bool sign { get; set; }
		}

		public class SrvContractListResponse
		{
			public List<ServiceElement> contracts { get; set; }
		}

		/// <summary>
		/// Maps the reader's current row to one ServiceElement and appends it to
		/// oResponse.contracts, which the caller must have created. cns is always a list here,
		/// empty when CERTSIGNE_E is NULL, and its entries are restored the same way as in the file
		/// list.
		/// </summary>
		void BuildContractList(SrvContractListResponse oResponse, OleDbDataReader reader)
		{
			var defaultEnvelope = new ServiceElement();
			defaultEnvelope.cns = new System.Collections.Generic.List<String>();
			defaultEnvelope.code = reader["VXNAME"].ToString().Trim();
			defaultEnvelope.label = reader["LIBELLE"].ToString().Trim();
			defaultEnvelope.envtype = (SignatureEnvelop)reader.GetInteger("TYPESIGNE_E");
			defaultEnvelope.encrypt = reader.GetInteger("CHIFFRE_E") != 0;
			defaultEnvelope.sign = reader.GetInteger("SIGNE_E") != 0;

			if (!reader.IsDBNull(reader.GetOrdinal("CERTSIGNE_E")))
			{
				var list = reader["CERTSIGNE_E"].ToString().Trim().Split(';');
				foreach (var item in list)
				{
					defaultEnvelope.cns.Add(item.Replace("$hash=", ";hash="));
				}
			}

			oResponse.contracts.Add(defaultEnvelope);
		}

		/// <summary>
		/// Liste des services auquels un directory a accès Ecriture à la Plateforme
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getsrvcontractlist")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(SrvContractListResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(SrvContractListResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult getSrvContractlist([FromBody] PdsHolderQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				var oResponse = getSrvContractlist2(oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}

		/// <summary>
		/// Lists services for which the entity has an STFMS contract with ACCESWEB=1 and whose
		/// INFSFIC row allows writing, one element per joined row.
		/// </summary>
		SrvContractListResponse getSrvContractlist2(PdsHolderQuery oQuery)
		{
			var oResponse = new SrvContractListResponse();
			// contracts is created before reading because BuildContractList adds to it directly;
			// an entity with no matching rows gets an empty list rather than null.
			oResponse.contracts = new System.Collections.Generic.List<ServiceElement>();

			using (var oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string).MyOpen())
			{
				var oUser = new UserEntity();
				oUser.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

				var cmd = new OleDbCommand();
				cmd.Connection = oConnection;
				cmd.CommandText = string.Format(@"SELECT SRVC.LIBELLE,STFMS.VXNAME, STFMS.TYPESIGNE_E, STFMS.SIGNE_E, STFMS.CHIFFRE_E,
STFMS.CERTSIGNE_E
FROM STFMS,SRVC,INFSFIC WHERE
STFMS.VXNAME=SRVC.VXNAME AND
INFSFIC.VXNAME =SRVC.VXNAME AND
INFSFIC.ACCES_ECRIT_OK=1 AND
STFMS.VPNAME=? AND
STFMS.TYPE_PTC_STFMS=131072 AND
STFMS.ACCESWEB=1");
				// The entity code fills the only placeholder, STFMS.VPNAME=?.
				cmd.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;

				var sqldr = cmd.ExecuteReader();

				while (sqldr.Read())
				{
					// Each row read produces exactly one contract entry.
					BuildContractList(oResponse, sqldr);
				}

				sqldr.Close();
				cmd.Dispose();
				oConnection.Close();
			}

			return oResponse;
		}

		/// <summary>
		/// Get settings parameters for itemname
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getmodellist")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(CalneZo.Requests.Common.Model.PageSettingsResponse))]
		[SwaggerResponse(HttpStatusCode.OK, Type = typeof(CalneZo.Requests.Common.Model.PageSettingsResponse))]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult GetDisplaySettings(CalneZo.Requests.Common.Model.GetQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				// The shared Model helper does the work; webServiceName is set to File before the
				// call so the helper acts for this service's settings.
				var cObj = new CalneZo.Requests.Common.Model();
				cObj.webServiceName = WebServiceName.File;
				var response = cObj.Get(ActionContext, oQuery);
				return Ok(response);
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
		/// Save settings parameters for itemname
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("savemodel")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(NoPayloadResponse))]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult SaveModel(CalneZo.Requests.Common.Model.SaveQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				// Same Model helper as getmodellist, set to File before saving.
				var cObj = new CalneZo.Requests.Common.Model();
				cObj.webServiceName = WebServiceName.File;
				cObj.Save(ActionContext, oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}

		}

		/// <summary>
		/// Select settings parameters for itemname
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("selectmodel")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(NoPayloadResponse))]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult SelectModel(CalneZo.Requests.Common.Model.SelectQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				// Same Model helper, set to File before the selection.
				var cObj = new CalneZo.Requests.Common.Model();
				cObj.webServiceName = WebServiceName.File;
				cObj.Select(ActionContext, oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}

		}

		/// <summary>
		/// Delete settings parameters for itemname
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("deletemodel")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(NoPayloadResponse))]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult DeleteModel(CalneZo.Requests.Common.Model.DeleteQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				// Same Model helper, set to File before deleting.
				var cObj = new CalneZo.Requests.Common.Model();
				cObj.webServiceName = WebServiceName.File;
				cObj.Delete(ActionContext, oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}

		}

		#region preferences

		/// <summary>
		/// Recuperer les preferances du profil web en cours
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("getpreferences")]
		[System.Web.Http.HttpPost]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult GetPreferences([FromBody] PdsHolderQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				var o = new CalneZo.Requests.Common.Preferences();
				var response = o.Get(ActionContext, oQuery);
				// Preferences.Get returns a string that is written as-is with the application/json
				// type, so Web API does not serialize it a second time as a quoted JSON string.
				var oResponse = Request.CreateResponse(HttpStatusCode.OK);
				oResponse.Content = new StringContent(response, System.Text.Encoding.UTF8, "application/json");
				return ResponseMessage(oResponse);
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
		/// Sauvegarder les preferances du profil web en cours
		/// </summary>
		/// <param name="oQuery"></param>
		/// <returns></returns>
		[Route("savepreferences")]
		[System.Web.Http.HttpPost]
		[ResponseType(typeof(CalneZo.NoPayloadResponse))]
		[SwaggerResponse(HttpStatusCode.OK)]
		[SwaggerResponse(HttpStatusCode.BadRequest, Type = typeof(BadRequestResult))]
		[SwaggerResponse(HttpStatusCode.Unauthorized)]
		[SwaggerResponse(HttpStatusCode.Forbidden)]
		[SwaggerResponse(HttpStatusCode.InternalServerError, Type = typeof(InternalServerResult))]
		public System.Web.Http.IHttpActionResult SavePreferences(CalneZo.Requests.Common.Preferences.SaveQuery oQuery)
		{
			try
			{
				if (!ModelState.IsValid)
					return this.BadRequest(ModelState);

				// Saving goes through the shared Preferences helper, and the action answers 200
				// with no body on success.
				var o = new CalneZo.Requests.Common.Preferences();
				o.Save(ActionContext, oQuery);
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
			catch (Exception ex)
			{
				return BadRequest(ex.Message);
			}
		}

		#endregion
	}
}
