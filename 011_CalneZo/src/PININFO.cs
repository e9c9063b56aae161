/*
 * Plain data class of four optional string properties, with no validation attributes or logic.
 */
namespace CalneZo
{
    /// <summary>Class PININFO</summary>
    public class PININFO
    {
        public string presence { get; set; }
        public string format { get; set; }
        public string label { get; set; }
        public string description { get; set; }
    }
}
