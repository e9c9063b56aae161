/*
 * Contract list response that keeps codes and labels apart: each ContractElement holds a code and
 * a list of service codes, while entities and services give code and label pairs that a reader can
 * match against those codes.
 */
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class ContractElement
        {
            public string code { get; set; }
            public List<string> svc { get; set; }
        }

        public class CodeElement
        {
            public string code { get; set; }
            public string label { get; set; }
        }

        public class SrvContractListResponse
        {
            public List<ContractElement> contracts { get; set; }
            public List<CodeElement> entities { get; set; }
            public List<CodeElement> services { get; set; }
        }
    }
}
