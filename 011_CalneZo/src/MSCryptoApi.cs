/*
 * Emulates a handful of CryptoAPI calls in managed code, handing out numbered handles that map to
 * objects in one static table shared under a lock. A context handle must exist before a hash or
 * key is made. CryptHashData only collects bytes, and CryptDeriveKey hashes whatever was collected
 * up to that call, so all data must be added before deriving. The derived TripleDES key then
 * drives CryptDecrypt, and the destroy and release calls dispose of entries and remove them from
 * the table.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace CalneZo
{
    /// <summary>
    /// The CryptoAPI calls the project makes (advapi32), done in managed code: handles stand for
    /// a context, an MD5 hash and a 3DES key derived from it as CryptDeriveKey does; CryptDecrypt
    /// decrypts in place in CBC mode with a zero IV and PKCS#5 padding.
    /// </summary>
    public static class MSCryptoApi
    {
        public const uint CRYPT_VERIFYCONTEXT = 0xF0000000;

        public enum Provider_Type
        {
            PROV_RSA_FULL = 1
        }

        public enum Algorithm_Type
        {
            CALG_MD5 = 0x8003,
            CALG_3DES = 0x6603
        }

        /// <summary>
        /// Holds a placeholder object for each context, a List&lt;byte&gt; for each hash and a
        /// TripleDES for each key. lastHandle only increases, so ids are not reused, and the first
        /// id is 1, which means IntPtr.Zero never matches an entry.
        /// </summary>
        static readonly Dictionary<long, object> handles = new Dictionary<long, object>();
        static long lastHandle;

        static IntPtr NewHandle(object o)
        {
            lock (handles)
            {
                handles[++lastHandle] = o;
                return new IntPtr(lastHandle);
            }
        }

        static T Get<T>(IntPtr h) where T : class
        {
            lock (handles)
            {
                object o;
                // Returns null both for an unknown handle and for an entry of another type, so
                // passing a key handle to CryptHashData fails.
                return handles.TryGetValue(h.ToInt64(), out o) ? o as T : null;
            }
        }

        static bool Release(IntPtr h)
        {
            lock (handles)
            {
                object o;
                if (!handles.TryGetValue(h.ToInt64(), out o))
                    return false;
                (o as IDisposable)?.Dispose();
                return handles.Remove(h.ToInt64());
            }
        }

        public static bool CryptAcquireContext(ref IntPtr hProv, string pszContainer, string pszProvider, int dwProvType, uint dwFlags)
        {
            // Only the provider type is checked; the container name, provider name and flags are
            // not consulted.
            if (dwProvType != (int)Provider_Type.PROV_RSA_FULL)
                return false;
            hProv = NewHandle(new object());
            return true;
        }

        public static bool CryptCreateHash(IntPtr hProv, int Algid, IntPtr hKey, int dwFlags, ref IntPtr phHash)
        {
            if (Get<object>(hProv) == null || Algid != (int)Algorithm_Type.CALG_MD5)
                return false;
            phHash = NewHandle(new List<byte>());
            return true;
        }

        public static bool CryptHashData(IntPtr hHash, byte[] pbData, int dwDataLen, int dwFlags)
        {
            var data = Get<List<byte>>(hHash);
            if (data == null)
                return false;
            // If dwDataLen exceeds pbData.Length, this throws IndexOutOfRangeException, which is
            // not caught here.
            for (int i = 0; i < dwDataLen; i++)
                data.Add(pbData[i]);
            return true;
        }

        public static bool CryptDeriveKey(IntPtr hProv, int Algid, IntPtr hBaseData, int dwFlags, ref IntPtr phKey)
        {
            var data = Get<List<byte>>(hBaseData);
            if (Get<object>(hProv) == null || data == null || Algid != (int)Algorithm_Type.CALG_3DES)
                return false;
            byte[] hash;
            using (var md5 = MD5.Create())
                hash = md5.ComputeHash(data.ToArray());
            // The hash is shorter than the 24 key bytes: CryptoAPI extends it by hashing it XORed
            // into 64-byte pads of 0x36 and 0x5C, one after the other.
            byte[] pad1 = new byte[64], pad2 = new byte[64];
            for (int i = 0; i < 64; i++)
            {
                // The MD5 digest is 16 bytes, so bytes 16 to 63 of pad1 stay 0x36 and those of
                // pad2 stay 0x5C.
                pad1[i] = (byte)(0x36 ^ (i < hash.Length ? hash[i] : 0));
                pad2[i] = (byte)(0x5C ^ (i < hash.Length ? hash[i] : 0));
            }
            byte[] key = new byte[24];
            using (var md5 = MD5.Create())
            {
                // Key bytes 0 to 15 are the whole pad1 digest and bytes 16 to 23 are the first 8
                // bytes of the pad2 digest.
                Array.Copy(md5.ComputeHash(pad1), 0, key, 0, 16);
                Array.Copy(md5.ComputeHash(pad2), 0, key, 16, 8);
            }
            var des = TripleDES.Create();
            des.Key = key;
            des.IV = new byte[8];
            des.Mode = CipherMode.CBC;
            des.Padding = PaddingMode.PKCS7;
            phKey = NewHandle(des);
            return true;
        }

        /// <summary>
        /// pdwDataLen goes in as the ciphertext length and comes out as the plaintext length; for
        /// example, 16 input bytes ending in a full padding block give 8. Final, hHash and dwFlags
        /// are not consulted, and a padding or key failure returns false with pbData left
        /// unchanged.
        /// </summary>
        public static bool CryptDecrypt(IntPtr hKey, IntPtr hHash, bool Final, int dwFlags, byte[] pbData, ref uint pdwDataLen)
        {
            var des = Get<TripleDES>(hKey);
            if (des == null)
                return false;
            try
            {
                byte[] plain;
                using (var dec = des.CreateDecryptor())
                    plain = dec.TransformFinalBlock(pbData, 0, (int)pdwDataLen);
                // The plaintext is never longer than the input, so it fits. Bytes past its length
                // keep their ciphertext values.
                Array.Copy(plain, pbData, plain.Length);
                pdwDataLen = (uint)plain.Length;
                return true;
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        /// <summary>
        /// All three release calls share Release, so each accepts a handle of any kind.
        /// </summary>
        public static bool CryptDestroyKey(IntPtr hKey) { return Release(hKey); }

        public static bool CryptDestroyHash(IntPtr hHash) { return Release(hHash); }

        public static bool CryptReleaseContext(IntPtr hProv, int dwFlags) { return Release(hProv); }
    }
}
