/*
 * Data class describing a key: status, the algorithm list and the length are marked required,
 * while curve may stay null.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace CalneZo
{
    /// <summary>Class Key</summary>
    public class Key
    {
        [Required]
        public string status { get; set; }
        [Required]
        public List<string> algo { get; set; }
        [Required]
        public int? len { get; set; }
        public int? curve { get; set; }
    }
}
