/*
 * Lists the users of one entity as code, last name and first name. A connection is opened from the
 * "ConnectionString" action argument, UserEntity.Check runs first on that connection with the
 * query's entity, holder and function codes, and then UTILS rows whose VPNAME equals the entity
 * code are read into UserResponse objects.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Net.Http;
using System.Web.Http.Controllers;

namespace CalneZo.Requests.Common
{
    public class GetUsers {
        public GetUsers() { }

        public List<UserResponse> Get(HttpActionContext ActionContext, GetQuery oQuery) {
            List<UserResponse> oResponse = new List<UserResponse>();
            // The "as string" cast gives null when the argument is not a string.
            using (OleDbConnection oConnection = new OleDbConnection(ActionContext.ActionArguments["ConnectionString"] as string)) {
                oConnection.MyOpen();
                UserEntity oServices = new UserEntity();
                oServices.Check(ActionContext, oConnection, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);
                OleDbCommand oUsers = new OleDbCommand();
                oUsers.Connection = oConnection;
                oUsers.CommandText = "SELECT VUNAME,NOM_UTIL,PRENOM_UTIL FROM UTILS WHERE VPNAME=?";
                // OLE DB binds "?" placeholders by position, so this single parameter fills the
                // VPNAME filter; it is sent as an 8-character Char value.
                oUsers.Parameters.Add("?", OleDbType.Char, 8).Value = oQuery.entitycode;
                OleDbDataReader oReader = oUsers.ExecuteReader();
                while (oReader.Read()) {
                    UserResponse oUser = new UserResponse();
                    // A DBNull column turns into an empty string through ToString, and Trim strips
                    // the padding of fixed-width values.
                    oUser.code = oReader["VUNAME"].ToString().Trim();
                    oUser.lastname = oReader["NOM_UTIL"].ToString().Trim();
                    oUser.firstname = oReader["PRENOM_UTIL"].ToString().Trim();
                    oResponse.Add(oUser);
                }
                oReader.Close();
                oUsers.Dispose();
                oConnection.Close();
            }
            // Stays an empty list when no row matches the entity code.
            return oResponse;
        }

        public class UserResponse {
            public string code { get; set; }
            public string firstname { get; set; }
            public string lastname { get; set; }

            public UserResponse() { }
        }

        public class GetQuery: PdsHolderPagingQuery { 
            public GetQuery() { }
        }
    }
}
