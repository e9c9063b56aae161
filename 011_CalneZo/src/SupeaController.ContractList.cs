/*
 * Nested response and request models for a contract tree. A ContractListResponse holds entities,
 * each entity lists signature protocols, each protocol lists services, and each service lists
 * clients, so a client is reached by walking entity, protocol and service in turn. The request
 * carries the holder fields of PdsHolderQuery plus a required direction.
 */
using System.Collections.Generic;
using System.Web.Http;
using System.ComponentModel.DataAnnotations;


namespace CalneZo
{
    public partial class SupeaController : ApiController
    {
        public class ContractEntityElement
        {
            public string code { get; set; }
            public string label { get; set; }
            public List<ProtocolElement> ptc { get; set; }
        }

        public class ProtocolElement
        {
            /// <summary>
            /// Typed as the SignatureProtocol enum, unlike the string codes at the other three
            /// levels of the tree.
            /// </summary>
            public SignatureProtocol code { get; set; }
            public List<ServiceElement> svc { get; set; }
        }

        public class ServiceElement
        {
            public string code { get; set; }
            public string label { get; set; }
            public List<ClientElement> cli { get; set; }
        }

        public class ClientElement
        {
            public string code { get; set; }
            public string label { get; set; }
        }

        public class ContractListResponse
        {
            public List<ContractEntityElement> contracts { get; set; }
        }

        public class GetContractListQuery : PdsHolderQuery
        {
            [Required]
            public HstDirection dir { get; set; }
        }
    }
}
