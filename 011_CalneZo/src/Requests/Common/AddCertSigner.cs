/*
 * Links a certificate to a holder by inserting rows into S_CERT for every user name tied to that
 * holder, and reports whether anything was added. Add opens an OLE DB connection from the
 * request's "ConnectionString" argument and runs the UserEntity check. It then picks one of two
 * INSERT ... SELECT statements depending on whether an rssp value was supplied, and maps the
 * affected row count to the response.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Web;
using System.Web.Http;


namespace CalneZo.Requests.Common
{
    /// <summary>
    /// Adding certificate signer
    /// </summary>
    public class AddCertSigner
    {
        /// <summary>
        /// Parameters and Responses classes
        /// </summary>
        public class AddCertSignerQuery : PdsHolderQuery
        {
            /// <summary>
            /// Sent twice as a 256-character wide-string parameter: once as the value to insert and
            /// once in the duplicate filter.
            /// </summary>
            [Required]
            [MaxLength(256)]
            public string certid { get; set; }

            /// <summary>
            /// A non-empty value selects the INSERT that also fills CSC_API with 1 and CSC_PROVIDER
            /// with this value.
            /// </summary>
            [MaxLength(128)]
            public string rssp { get; set; }
        }

        public class Response
        {
            /// <summary>
            /// Holds holdercode when at least one row was inserted, otherwise an empty string.
            /// </summary>
            public string usercode { get; set; }
        }

        /// <summary>
        /// Methods
        /// </summary>
        public AddCertSigner() { }

        public Response Add(System.Web.Http.Controllers.HttpActionContext ActionContext, AddCertSignerQuery oQuery)
        {
            Response oResponse = new Response();

            using (OleDbConnection oConnection = 
                    new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string ))
            {
                oConnection.MyOpen();
                // Checking
                UserEntity oUserEntity = new UserEntity();
                oUserEntity.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                // Add signer
                OleDbCommand oCommand = new OleDbCommand();
                oCommand.Connection = oConnection;
                oCommand.Parameters.Clear();
                if (oQuery.rssp != null && !String.IsNullOrEmpty(oQuery.rssp))
                {
                    // Inserts the trimmed VUNAME of each IUT row that shares ID_UTIL with the
                    // holder's own IUT row, which must also appear in S_PTR.ALI_PTR. Names already
                    // linked to this CERTNAME are skipped, so a repeated call inserts nothing.
                    oCommand.CommandText = @"INSERT INTO S_CERT (ALI_PTR,CERTNAME,CSC_API,CSC_PROVIDER) 
SELECT DISTINCT RTRIM(VUNAME),?,1,? FROM IUT WHERE ID_UTIL=(SELECT ID_UTIL FROM IUT,S_PTR WHERE RTRIM(IUT.VUNAME)=S_PTR.ALI_PTR AND IUT.VUNAME=?)
AND RTRIM(VUNAME) NOT IN (SELECT ALI_PTR FROM S_CERT WHERE CERTNAME=?)";
                    // OLE DB binds "?" placeholders by position, so these Add calls must follow
                    // the placeholder order in CommandText: certid, rssp, holdercode, certid.
                    oCommand.Parameters.Add("?", OleDbType.VarWChar, 256).Value = oQuery.certid;
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 128).Value = oQuery.rssp;
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                    oCommand.Parameters.Add("?", OleDbType.VarWChar, 256).Value = oQuery.certid;
                }
                else
                {
                    oCommand.CommandText = @"INSERT INTO S_CERT (ALI_PTR,CERTNAME) 
SELECT DISTINCT RTRIM(VUNAME),? FROM IUT WHERE ID_UTIL=(SELECT ID_UTIL FROM IUT,S_PTR WHERE RTRIM(IUT.VUNAME)=S_PTR.ALI_PTR AND IUT.VUNAME=?)
AND RTRIM(VUNAME) NOT IN (SELECT ALI_PTR FROM S_CERT WHERE CERTNAME=?)";
                    // Same positional order minus rssp: certid, holdercode, certid.
                    oCommand.Parameters.Add("?", OleDbType.VarWChar, 256).Value = oQuery.certid;
                    oCommand.Parameters.Add("?", OleDbType.VarChar, 8).Value = oQuery.holdercode;
                    oCommand.Parameters.Add("?", OleDbType.VarWChar, 256).Value = oQuery.certid;
                }

                int iResult = oCommand.ExecuteNonQuery();
                // For example, if the holder already has this certificate, or the subquery finds
                // no matching user, no rows are affected and usercode is "".
                oResponse.usercode = (iResult == 0) ? "" : oQuery.holdercode;
                oCommand.Dispose();
            }

            return oResponse;
        }
    }
}
