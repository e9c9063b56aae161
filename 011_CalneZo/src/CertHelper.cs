using System.Security.Cryptography.X509Certificates;

namespace CalneZo
{
    /// <summary>Finds a certificate by "subject[;hash=thumbprint]" in a certificate store.</summary>
    public static class CertHelper
    {
        public static X509Certificate2 SelectCertificate(string certname, StoreLocation storeLocation, StoreName storeName)
        {
            return SignaturesApiController.SelectCertificate(certname, storeLocation, storeName);
        }
    }
}
