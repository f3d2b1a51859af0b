using DalnoFen.Interfaces.BriteNex;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Text;

namespace DalnoFen.Portal
{
    /// <summary>
    /// Encryption of connection strings, saved passwords and password-protected files, and the
    /// hashes used for change detection. Ciphertexts are AES-GCM, written as base64.
    /// </summary>
    public static class EncryptionHelper
    {
        private const string ApplicationKeySource = "DalnoFen.Portal.EncryptionHelper";
        private const int SaltSize = 16;
        private const int Iterations = 100000;

        /// <summary>
        /// Key for connection strings and saved passwords: the SHA-256 of a constant of this
        /// library, so every installation can read what another wrote.
        /// </summary>
        private static readonly byte[] ApplicationKey = SHA256.HashData(Encoding.UTF8.GetBytes(ApplicationKeySource));

        /// <summary>
        /// Encrypts a text (a connection string) with the application key.
        /// </summary>
        public static string Encrypt(string text)
        {
            return Convert.ToBase64String(Seal(ApplicationKey, Encoding.UTF8.GetBytes(text ?? string.Empty)));
        }

        /// <summary>
        /// Decrypts the output of <see cref="Encrypt(string)"/>. Null or empty stays as it is.
        /// Throws FormatException or CryptographicException for anything else that is not such
        /// output.
        /// </summary>
        public static string Decrypt(string text)
        {
            if (string.IsNullOrEmpty(text)) return text;
            return Encoding.UTF8.GetString(Open(ApplicationKey, Convert.FromBase64String(text)));
        }

        /// <summary>
        /// Encrypts a password for the settings file. Null gives an empty string.
        /// </summary>
        public static string EncryptPassword(SecureString password)
        {
            if (password == null) return string.Empty;
            return Encrypt(ToPlainText(password));
        }

        /// <summary>
        /// Reads a password written by <see cref="EncryptPassword"/>; an empty setting gives an
        /// empty password.
        /// </summary>
        public static SecureString DecryptPassword(string encryptedPassword)
        {
            var password = new SecureString();
            foreach (var c in Decrypt(encryptedPassword) ?? string.Empty)
            {
                password.AppendChar(c);
            }
            return password;
        }

        /// <summary>
        /// Encrypts a text with a key derived (PBKDF2, SHA-256) from the password and a random
        /// salt. The salt is stored in front of the ciphertext.
        /// </summary>
        public static string Encrypt(string text, SecureString password)
        {
            var salt = RandomNumberGenerator.GetBytes(SaltSize);
            var sealedData = Seal(DeriveKey(password, salt), Encoding.UTF8.GetBytes(text ?? string.Empty));
            return Convert.ToBase64String(salt.Concat(sealedData).ToArray());
        }

        /// <summary>
        /// Decrypts the output of <see cref="Encrypt(string, SecureString)"/>. A wrong password
        /// gives an empty string, which the callers' JSON reading turns into null and reports as a
        /// wrong password.
        /// </summary>
        public static string Decrypt(string text, SecureString password)
        {
            var data = Convert.FromBase64String(text);
            var salt = data.Take(SaltSize).ToArray();
            try
            {
                return Encoding.UTF8.GetString(Open(DeriveKey(password, salt), data.Skip(SaltSize).ToArray()));
            }
            catch (CryptographicException)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Hash of the data as upper-case hex text.
        /// </summary>
        public static string GetHash(SHA256 sha256, byte[] data)
        {
            return Convert.ToHexString(sha256.ComputeHash(data));
        }

        /// <summary>
        /// Hash of a data list's items (Content, Text and IsDefault of each, in order): the value
        /// kept in IDataListMapping.DataListHash.
        /// </summary>
        public static string GetDataListHash(IList<IValue> items)
        {
            var json = JsonConvert.SerializeObject(items.Select(i => new object[] { i.Content, i.Text, i.IsDefault }));
            using (var sha256 = SHA256.Create())
            {
                return GetHash(sha256, Encoding.UTF8.GetBytes(json));
            }
        }

        /// <summary>
        /// True when the items still have the stored hash; false when they changed or no hash is
        /// stored.
        /// </summary>
        public static bool VerifyDataListHash(IList<IValue> items, string hash)
        {
            if (string.IsNullOrEmpty(hash)) return false;
            return string.Equals(GetDataListHash(items), hash, StringComparison.OrdinalIgnoreCase);
        }

        private static byte[] DeriveKey(SecureString password, byte[] salt)
        {
            return Rfc2898DeriveBytes.Pbkdf2(ToPlainText(password), salt, Iterations, HashAlgorithmName.SHA256, 32);
        }

        /// <summary>
        /// nonce (12 bytes) + tag (16 bytes) + ciphertext.
        /// </summary>
        private static byte[] Seal(byte[] key, byte[] plain)
        {
            var nonce = RandomNumberGenerator.GetBytes(AesGcm.NonceByteSizes.MaxSize);
            var tag = new byte[AesGcm.TagByteSizes.MaxSize];
            var cipher = new byte[plain.Length];
            using (var aes = new AesGcm(key, tag.Length))
            {
                aes.Encrypt(nonce, plain, cipher, tag);
            }
            return nonce.Concat(tag).Concat(cipher).ToArray();
        }

        private static byte[] Open(byte[] key, byte[] data)
        {
            int nonceSize = AesGcm.NonceByteSizes.MaxSize, tagSize = AesGcm.TagByteSizes.MaxSize;
            var plain = new byte[data.Length - nonceSize - tagSize];
            using (var aes = new AesGcm(key, tagSize))
            {
                aes.Decrypt(data.AsSpan(0, nonceSize), data.AsSpan(nonceSize + tagSize), data.AsSpan(nonceSize, tagSize), plain);
            }
            return plain;
        }

        private static string ToPlainText(SecureString secure)
        {
            var ptr = Marshal.SecureStringToGlobalAllocUnicode(secure);
            try
            {
                return Marshal.PtrToStringUni(ptr);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(ptr);
            }
        }
    }
}
