/*
 * Request for updating file aliases in bulk: a required list, non-empty going by its attribute
 * message, of id and alias pairs.
 */
using System;
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class FileAlias
        {
            public Int32 id { get; set; }
            /// <summary>
            /// No Required here, so a null alias passes; a given one is capped at 128 characters.
            /// </summary>
            [MaxLength(128)]
            public string alias { get; set; }
        }

        public class UpdateFileAliasQuery : PdsHolderQuery
        {
            [Required]
            [EnsureOneElement(ErrorMessage = "At least one alias with id is required")]
            public List<FileAlias> files { get; set; }
        }
    }
}
