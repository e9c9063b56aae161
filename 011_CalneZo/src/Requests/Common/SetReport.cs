/*
 * Checks the caller through UserEntity.Check, then writes one report event through
 * ApiEventSource.Log.HttpTransaction from the query fields, with fncode split at "@" into two
 * separate arguments.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Web.Http.Controllers;

namespace CalneZo.Requests.Common
{
    public class SetReport
    {
        public SetReport()
        { }

        public void Set(HttpActionContext ActionContext, SetReportQuery oQuery)
        {
            UserEntity UserEntity = new UserEntity();
            UserEntity.Check(ActionContext, oQuery.entitycode, oQuery.holdercode, oQuery.fncode);

            try
            {
                // For "ABC@x" the parts are "ABC" and "x". For "ABC@" the second part is empty, so
                // "" is passed. For "A@b@c" only the first two parts are used. With no "@" there
                // is only one part, so fncodesplit[1] throws IndexOutOfRangeException.
                string[] fncodesplit = oQuery.fncode.Split(new String[] { "@" }, StringSplitOptions.None);

                ApiEventSource.Log.HttpTransaction((int) oQuery.level, oQuery.idsession, oQuery.entitycode, oQuery.holdercode,
                           fncodesplit[0], (string.IsNullOrEmpty(fncodesplit[1]) ? "" : fncodesplit[1]), oQuery.nbtrn, oQuery.amount, oQuery.description, oQuery.idsignature);

            }
            catch (Exception)
            {
                throw;
            }
        }

        public class SetReportQuery : PdsHolderQuery
        {
            [EnumDataType(typeof(ReportLevel))]
            public ReportLevel level { get; set; }

            /// <summary>
            /// Accepts 32 hex digits grouped 8-4-4-4-12, with each hyphen and each brace optional
            /// on its own.
            /// </summary>
            [Required]
            [RegularExpression(@"^[{]?[0-9A-Fa-f]{8}[-]?(?:[0-9A-Fa-f]{4}[-]?){3}[0-9A-Fa-f]{12}[}]?$")]
            public string idsession { get; set; }

            public long nbtrn { get; set; }

            public double amount { get; set; }
            [MaxLength(1024)]
            public string description { get; set; }
            [MaxLength(18)]
            public string idsignature { get; set; }
        }
    }
}
