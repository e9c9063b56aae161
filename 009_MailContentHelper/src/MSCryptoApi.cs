using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;

namespace MailContentHelper
{
    /// <summary>
    /// The CryptoAPI (crypt32) certificate-store calls MailContent makes, done in managed code. A store
    /// handle is a GCHandle (GCHandle.ToIntPtr) to an open X509Store or to an X509Certificate2Collection,
    /// such as one a PFX was imported into; a certificate context is a handle this class hands out for a
    /// copy of the certificate found, released by CertFreeCertificateContext.
    /// </summary>
    public static class MSCryptoApi
    {
        public const uint X509_ASN_ENCODING = 0x00000001;
        public const uint PKCS_7_ASN_ENCODING = 0x00010000;
        // CERT_COMPARE_SHA1_HASH << CERT_COMPARE_SHIFT
        public const uint CERT_FIND_SHA1_HASH = 0x00010000;

        [StructLayout(LayoutKind.Sequential)]
        public struct CRYPTOAPI_BLOB
        {
            public int cbData;
            public IntPtr pbData;
        }

        static readonly Dictionary<long, X509Certificate2> contexts = new Dictionary<long, X509Certificate2>();
        static long lastContext;

        static X509Certificate2Collection StoreCertificates(IntPtr hCertStore)
        {
            object store = hCertStore == IntPtr.Zero ? null : GCHandle.FromIntPtr(hCertStore).Target;
            if (store is X509Store)
                return ((X509Store)store).Certificates;
            return store as X509Certificate2Collection;
        }

        /// <summary>
        /// Finds the next certificate of the store whose SHA-1 hash is the blob's bytes, after
        /// pPrevCertContext (freed, as the API does) or from the start when it is zero; zero when none.
        /// </summary>
        public static IntPtr CertFindCertificateInStore(IntPtr hCertStore, uint dwCertEncodingType, uint dwFindFlags, uint dwFindType, ref CRYPTOAPI_BLOB pvFindPara, IntPtr pPrevCertContext)
        {
            X509Certificate2Collection certificates = StoreCertificates(hCertStore);
            X509Certificate2 previous = null;
            if (pPrevCertContext != IntPtr.Zero)
            {
                lock (contexts)
                    contexts.TryGetValue(pPrevCertContext.ToInt64(), out previous);
                CertFreeCertificateContext(pPrevCertContext);
            }
            if (certificates == null || dwFindType != CERT_FIND_SHA1_HASH || (dwCertEncodingType & X509_ASN_ENCODING) == 0)
                return IntPtr.Zero;

            byte[] hash = new byte[pvFindPara.cbData];
            Marshal.Copy(pvFindPara.pbData, hash, 0, hash.Length);
            bool started = previous == null;
            foreach (X509Certificate2 certificate in certificates)
            {
                if (!started)
                {
                    started = certificate.Thumbprint == previous.Thumbprint;
                    continue;
                }
                byte[] certHash = certificate.GetCertHash();
                if (BitConverter.ToString(certHash) == BitConverter.ToString(hash))
                {
                    lock (contexts)
                    {
                        contexts[++lastContext] = new X509Certificate2(certificate);
                        return new IntPtr(lastContext);
                    }
                }
            }
            return IntPtr.Zero;
        }

        public static bool CertFreeCertificateContext(IntPtr pCertContext)
        {
            lock (contexts)
                return contexts.Remove(pCertContext.ToInt64());
        }

        /// <summary>
        /// A copy of the certificate (with its private key) that a context stands for, as
        /// new X509Certificate2(pCertContext) gives on Windows, which Mono does not support.
        /// </summary>
        public static X509Certificate2 CertificateOfContext(IntPtr pCertContext)
        {
            lock (contexts)
            {
                X509Certificate2 certificate;
                if (!contexts.TryGetValue(pCertContext.ToInt64(), out certificate))
                    throw new ArgumentException("Invalid certificate context.", "pCertContext");
                return new X509Certificate2(certificate);
            }
        }
    }
}
