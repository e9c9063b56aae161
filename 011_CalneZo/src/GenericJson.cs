using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;

namespace CalneZo
{
    public class GenericQuery
    {
        public virtual void validate()
        {
            // Paging is initialised to a new instance, so validate does not fail on a missing
            // paging block unless the client sends paging as null.
            this.paging.validate();
        }

        public Paging paging { get; set; } = new Paging();
    }

    public class PdsHolderQuery
    {
        /// <summary>
        /// Entity code (may be "$AA$" to match any entity)
        /// </summary>
        [Required]
        [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
        public string entitycode { get; set; }

        /// <summary>
        /// Holder code (may be "$ALL$" to match any holder user code)
        /// </summary>
        [Required]
        [RegularExpression(@"^[a-zA-Z0-9$]{1,8}$")]
        public string holdercode { get; set; }

        /// <summary>
        /// Service name as concatenation of the 8 chanracters Holder code, an @ character and a 8 characters Service code
        /// </summary>
        [Required]
        [RegularExpression(@"^[a-zA-Z0-9]{1,8}@[a-zA-Z0-9]{0,8}$")]
        public string fncode { get; set; }
    }

    /// <summary>
    /// Repeats the PdsHolderQuery fields because it must derive from GenericQuery to get paging.
    /// </summary>
    public class PdsHolderPagingQuery : GenericQuery
    {
        /// <summary>
        /// Entity code (may be "$AA$" to match any entity)
        /// </summary>
        [Required]
        [RegularExpression(@"\$AA\$|^[a-zA-Z0-9_]{1,8}$")]
        public string entitycode { get; set; }

        /// <summary>
        /// Holder code (may be "$ALL$" to match any holder user code)
        /// </summary>
        [Required]
        [RegularExpression(@"^[a-zA-Z0-9$]{1,8}$")]
        public string holdercode { get; set; }

        /// <summary>
        /// Service name as concatenation of the 8 chanracters Holder code, an @ character and a 8 characters Service code
        /// </summary>
        [Required]
        [RegularExpression(@"^[a-zA-Z0-9]{1,8}@[a-zA-Z0-9]{0,8}$")]
        public string fncode { get; set; }
    }

    public class GenericResponse
    {
        /// <summary>
        /// Defaults mean start at record 1 with no limit (-1).
        /// </summary>
        public int from = 1;
        public int limit = -1;
        public int recordcount;

        /// <summary>
        /// Copies paging state, including the total record count, from another response.
        /// </summary>
        public void setPagin(GenericResponse oResp)
        {
            this.from = oResp.from;
            this.limit = oResp.limit;
            this.recordcount = oResp.recordcount;
        }
    };

    public class NoPayloadResponse
    {
    };
}
