/*
 * Plain data class of seven optional string properties. Only ID carries ForceLowerCase(false), and
 * nothing here validates or fills the properties.
 */
namespace CalneZo
{
    /// <summary>Class OTPINFO</summary>
    public class OTPINFO
    {
        public string presence { get; set; }
        public string type { get; set; }
        public string format { get; set; }
        public string label { get; set; }
        public string description { get; set; }
        [ForceLowerCase(false)]
        public string ID { get; set; }
        public string provider { get; set; }
    }
}
