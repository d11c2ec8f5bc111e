using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace VelvoTix.CommonClasses.CommonFucntions
{
    /// <summary>Shared helpers. A module, so that Visual Basic callers reach the members unqualified.</summary>
    [StandardModule]
    public sealed class CommonFunctions
    {
        /// <summary>
        /// Escapes a value for use inside a quoted DataView LIKE pattern: ' is doubled, and the
        /// wildcards * and % and the brackets [ and ] are bracketed, so they match themselves.
        /// </summary>
        public static string FilterSafeString(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            var sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\'': sb.Append("''"); break;
                    case '*': case '%': case '[': case ']': sb.Append('[').Append(c).Append(']'); break;
                    default: sb.Append(c); break;
                }
            }
            return sb.ToString();
        }

        /// <summary>Writes the table (XML with its schema) to the file, encrypted with the key.</summary>
        public static void WriteDataTableToFileAES(DataTable table, string file, string key)
        {
            using (var xml = new MemoryStream())
            {
                table.WriteXml(xml, XmlWriteMode.WriteSchema);
                File.WriteAllBytes(file, Encrypt(xml.ToArray(), key));
            }
        }

        /// <summary>
        /// Loads a file written by WriteDataTableToFileAES into the table. A wrong key or an
        /// altered file throws CryptographicException.
        /// </summary>
        public static void ReadDataTableFromFileAES(DataTable table, string file, string key)
        {
            using (var xml = new MemoryStream(Decrypt(File.ReadAllBytes(file), key)))
                table.ReadXml(xml);
        }

        // Layout: salt (16) | IV (16) | HMAC-SHA256 of salt, IV and cipher text (32) | AES-256-CBC cipher text.
        // The AES and HMAC keys are derived from the key string and the salt (PBKDF2, 10000 rounds).
        private const int SaltSize = 16, IvSize = 16, MacSize = 32, Rounds = 10000;

        internal static byte[] Encrypt(byte[] plain, string key)
        {
            byte[] salt = new byte[SaltSize];
            using (var rng = RandomNumberGenerator.Create())
                rng.GetBytes(salt);
            DeriveKeys(key, salt, out byte[] aesKey, out byte[] macKey);
            using (var aes = Aes.Create())
            {
                aes.Key = aesKey;
                aes.GenerateIV();
                byte[] cipher;
                using (var enc = aes.CreateEncryptor())
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length);
                byte[] head = salt.Concat(aes.IV).ToArray();
                return head.Concat(Mac(macKey, head, cipher)).Concat(cipher).ToArray();
            }
        }

        internal static byte[] Decrypt(byte[] data, string key)
        {
            if (data.Length < SaltSize + IvSize + MacSize)
                throw new CryptographicException("The encrypted data is too short.");
            byte[] head = data.Take(SaltSize + IvSize).ToArray();
            byte[] mac = data.Skip(head.Length).Take(MacSize).ToArray();
            byte[] cipher = data.Skip(head.Length + MacSize).ToArray();
            DeriveKeys(key, head.Take(SaltSize).ToArray(), out byte[] aesKey, out byte[] macKey);
            if (!Mac(macKey, head, cipher).SequenceEqual(mac))
                throw new CryptographicException("The key does not fit the encrypted data, or the data was altered.");
            using (var aes = Aes.Create())
            {
                aes.Key = aesKey;
                aes.IV = head.Skip(SaltSize).ToArray();
                using (var dec = aes.CreateDecryptor())
                    return dec.TransformFinalBlock(cipher, 0, cipher.Length);
            }
        }

        private static void DeriveKeys(string key, byte[] salt, out byte[] aesKey, out byte[] macKey)
        {
            using (var kdf = new Rfc2898DeriveBytes(key, salt, Rounds, HashAlgorithmName.SHA256))
            {
                aesKey = kdf.GetBytes(32);
                macKey = kdf.GetBytes(32);
            }
        }

        private static byte[] Mac(byte[] macKey, byte[] head, byte[] cipher)
        {
            using (var hmac = new HMACSHA256(macKey))
                return hmac.ComputeHash(head.Concat(cipher).ToArray());
        }
    }
}
