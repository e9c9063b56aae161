/*
 * String extension helpers: strict parsing of date text, a regex check that throws, and reversible
 * scrambling selected by the Scrambling mode. The modes either leave the value unchanged, XOR it
 * with a repeating key, XOR it with the key's first character only, or decrypt it with CryptoAPI
 * 3DES. The 3DES key is derived from an MD5 hash of a constant. XOR undoes itself, so Encrypt and
 * Decrypt run the same loops. The base64 variants decode to bytes first and work on those bytes.
 */
using System;
using System.Text;

namespace CalneZo
{
    public static class StringExtensions
    {
        /// <summary>
        /// _key drives both XOR modes. _key2 is the same text followed by a NUL character, and its
        /// bytes are what Decrypt3DES hashes. Changing either makes values scrambled under the old
        /// text unreadable.
        /// </summary>
        const string _key = "SCRAMBLING_KEY_PLACEHOLDER";
        const string _key2 = "SCRAMBLING_KEY_PLACEHOLDER\0";

        /// <summary>
        /// A null value yields today's date at midnight, and a 10-character value must match
        /// yyyy-MM-dd. Any other length must match yyyy-MM-dd HH:mm:ss, or ParseExact throws
        /// FormatException. The null provider means the current culture is used.
        /// </summary>
        public static DateTime ToDateTime(this string s)
        {
            if (s == null )
                return DateTime.Today;
            else if (s.Length == 10)
                return DateTime.ParseExact(s, "yyyy-MM-dd", null);
            return DateTime.ParseExact(s, "yyyy-MM-dd HH:mm:ss", null);
        }

        /// <summary>
        /// IsMatch succeeds on a match anywhere in s, so regexp needs its own ^ and $ to check the
        /// whole string. A mismatch throws ArgumentException with an empty message and param as the
        /// parameter name.
        /// </summary>
        public static void validate(this string s, string regexp, string param)
        {
            var match = System.Text.RegularExpressions.Regex.IsMatch(s, regexp);
            if (!match)
                throw new ArgumentException("", param);
        }

        /// <summary>
        /// DefaultScrambling, and any value not named here, fall into the first-character XOR
        /// branch of every method below.
        /// </summary>
        public enum Scrambling // <=0 param mode
        {
            DefaultScrambling = 0,

            NoScrambling = -1,

            EncryptedScrambling = -2,
            
            CorrectedXORScrambling = -3
        }

        public static string Decrypt(this string s, Scrambling mode)
        {
            // Null, empty and NoScrambling inputs come back unchanged.
            if (String.IsNullOrEmpty(s) || mode == Scrambling.NoScrambling)
                return s;

            var sb = new StringBuilder(512);

            if (mode == Scrambling.EncryptedScrambling)
            {
                // If Decrypt3DES fails it returns null; appending null adds nothing, so the result
                // is then an empty string.
                var value = Decrypt3DES(Encoding.Default.GetBytes(s));
                sb.Append(value);
            }
            else if (mode == Scrambling.CorrectedXORScrambling)
            {
                for (int i = 0; i < s.Length; i++)
                {
                    // Character i is XORed with key character i % key length. When i equals the
                    // key length, the key starts over at its first character.
                    sb.Append((char)(s[i] ^ _key[i % _key.Length]));
                }
            }
            else
            {
                for (int i = 0; i < s.Length; i++)
                {
                    sb.Append((char)(s[i] ^ _key[0]));
                }
            }

            return sb.ToString();
        }

        public static string DecryptFromb64(this string s, Scrambling mode)
        {
            if (String.IsNullOrEmpty(s) || mode == Scrambling.NoScrambling)
                return s;

            // Input that is not valid base64 throws FormatException.
            byte[] data = Convert.FromBase64String(s.ToString());
            string value = null;

            if (mode == Scrambling.EncryptedScrambling)
                value = Decrypt3DES(data);
            else if (mode == Scrambling.CorrectedXORScrambling)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    // The XOR result is cast to byte, so only the low 8 bits of each key character
                    // take effect.
                    data[i] = (byte)(data[i] ^ _key[i % _key.Length]);
                }
                // ASCII decoding turns any byte above 127 into a question mark.
                value = Encoding.ASCII.GetString(data);
            }
            else
            {
                for (int i = 0; i < data.Length; i++)
                {
                    data[i] = (byte)(data[i] ^ _key[0]);
                }
                value = Encoding.ASCII.GetString(data);
            }

            return value;
        }

        public static string DecryptFromb64(this string s, Scrambling mode, Encoding enc)
        {
            if (String.IsNullOrEmpty(s) || mode == Scrambling.NoScrambling)
                return s;

            byte[] data = Convert.FromBase64String(s.ToString());
            string value = null;

            if (mode == Scrambling.EncryptedScrambling)
                value = Decrypt3DES(data);
            else if (mode == Scrambling.CorrectedXORScrambling)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    data[i] = (byte)(data[i] ^ _key[i % _key.Length]);
                }
                // Identical to the previous overload, except the bytes are decoded with the
                // caller's encoding instead of ASCII.
                value = enc.GetString(data);
            }
            else
            {
                for (int i = 0; i < data.Length; i++)
                {
                    data[i] = (byte)(data[i] ^ _key[0]);
                }
                value = enc.GetString(data);
            }

            return value;
        }

        public static string Encrypt(this string s, Scrambling mode)
        {
            if (String.IsNullOrEmpty(s) || mode == Scrambling.NoScrambling)
                return s;

            var sb = new StringBuilder(512);
            if (mode == Scrambling.EncryptedScrambling)
            {
            }
            else if (mode == Scrambling.CorrectedXORScrambling)
            {
                // Same loop as Decrypt, so running either one twice with the same mode restores
                // the original text.
                for (int i = 0; i < s.Length; i++)
                {
                    sb.Append((char)(s[i] ^ _key[i % _key.Length]));
                }
            }
            else
            {
                for (int i = 0; i < s.Length; i++)
                {
                    sb.Append((char)(s[i] ^ _key[0]));
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Acquires a temporary context without a key container, hashes the bytes of _key2 with MD5
        /// and derives a 3DES key from that hash. It then decrypts value in place with the final
        /// flag set. Handles are released in reverse order at each nesting level, and any failed
        /// step leaves the result null.
        /// </summary>
        static string Decrypt3DES(byte[] value)
        {
            string res = null;

            IntPtr hCtx = IntPtr.Zero;
            IntPtr hHash = IntPtr.Zero;
            IntPtr hKey = IntPtr.Zero;

            if (MSCryptoApi.CryptAcquireContext(
                ref hCtx,
                null,
                null,
                (int)MSCryptoApi.Provider_Type.PROV_RSA_FULL,
                MSCryptoApi.CRYPT_VERIFYCONTEXT))
            {
                if (MSCryptoApi.CryptCreateHash(hCtx,
                    (int)MSCryptoApi.Algorithm_Type.CALG_MD5,
                    IntPtr.Zero,
                    0,
                    ref hHash))
                {
                    var _bKey = Encoding.Default.GetBytes(_key2);

                    if (MSCryptoApi.CryptHashData(hHash, _bKey, _bKey.Length, 0))
                    {
                        if (MSCryptoApi.CryptDeriveKey(hCtx, (int)MSCryptoApi.Algorithm_Type.CALG_3DES, hHash, 1, ref hKey))
                        {

                            // len goes in as the ciphertext length and comes back as the plaintext
                            // length with padding removed.
                            uint len = (uint)value.Length;
                            if (MSCryptoApi.CryptDecrypt(hKey, IntPtr.Zero, true, 0, value, ref len))
                            {
                                // For example, 16 ciphertext bytes that hold 11 bytes of text
                                // return len 11, and the array is trimmed to those 11 bytes.
                                Array.Resize(ref value, (int)len);

                                res = Encoding.Default.GetString(value);
                            }
                        }
                        MSCryptoApi.CryptDestroyKey(hKey);
                    }
                    MSCryptoApi.CryptDestroyHash(hHash);
                }
                MSCryptoApi.CryptReleaseContext(hCtx, 0);
            }
            return res;
        }
    }
}
