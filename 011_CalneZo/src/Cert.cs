/*
 * Holds the certificate part of a credential-info response: a status word, a list of base64
 * certificates, and issuer, serial, subject and validity strings. Every text member except status
 * and certificates carries ForceLowerCase(false).
 */
namespace CalneZo
{
    #region Using Directives
    using System.Collections.Generic;
    using System.ComponentModel.DataAnnotations;
    using System.Runtime.CompilerServices;
    #endregion

    public class Cert
    {
        #region Properties
        public string status { get; set; }
        public List<string> certificates { get; set; }
        [ForceLowerCase(false)]
        public string issuerDN { get; set; }
        [ForceLowerCase(false)]
        public string serialNumber { get; set; }
        [ForceLowerCase(false)]
        public string subjectDN { get; set; }
        [ForceLowerCase(false)]
        public string validFrom { get; set; }
        [ForceLowerCase(false)]
        public string validTo { get; set; }
        #endregion
    }
}
