/*
 * Exercises EncryptionHelper's four uses: reversible encryption of connection strings, protection
 * of a password held as a SecureString setting, password-based encryption of JSON file content,
 * and hashing for change detection. Each test first round-trips a value and then checks the
 * failure side: tampered ciphertext throws, a wrong password yields an empty string, and a changed
 * item fails hash verification. The tests share no state, and Secure is the only helper.
 */
using System.Collections.Generic;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Models;
using DalnoFen.Models.BriteNex;
using DalnoFen.Portal;
using Xunit;

namespace DalnoFenPortal.Tests
{
    public class EncryptionHelperTests
    {
        /// <summary>
        /// Copies each character into a new SecureString, because the password overloads take a
        /// SecureString rather than a string.
        /// </summary>
        private static SecureString Secure(string text)
        {
            var s = new SecureString();
            foreach (var c in text) s.AppendChar(c);
            return s;
        }

        [Fact]
        public void ConnectionStringRoundTrips()
        {
            var plain = "Data Source=db;Initial Catalog=pris;User ID=u;Password=p";
            var encrypted = EncryptionHelper.Encrypt(plain);

            // The secret part must not appear in the output, so the call must do more than pass
            // the text through.
            Assert.DoesNotContain("Password=p", encrypted);
            Assert.Equal(plain, EncryptionHelper.Decrypt(encrypted));
        }

        [Fact]
        public void SavedPasswordRoundTrips()
        {
            var setting = EncryptionHelper.EncryptPassword(Secure("geheim"));

            var password = EncryptionHelper.DecryptPassword(setting);

            // NetworkCredential is used only to turn the returned SecureString back into plain
            // text for the comparison.
            Assert.Equal("geheim", new System.Net.NetworkCredential(string.Empty, password).Password);
            // An empty setting decrypts to an empty SecureString instead of throwing.
            Assert.Equal(0, EncryptionHelper.DecryptPassword(string.Empty).Length);
        }

        [Fact]
        public void PasswordProtectedFileRoundTripsAndWrongPasswordReadsAsNull()
        {
            var json = new Value { Content = "a", Text = "A" }.ToJson();
            var encrypted = EncryptionHelper.Encrypt(json, Secure("richtig"));

            Assert.Equal(json, EncryptionHelper.Decrypt(encrypted, Secure("richtig")));
            // A wrong password gives an empty string rather than an exception, and FromJson
            // returns null on that empty string, which is how callers notice the wrong password.
            var wrong = EncryptionHelper.Decrypt(encrypted, Secure("falsch"));
            Assert.Equal(string.Empty, wrong);
            Assert.Null(new Value().FromJson(wrong));
        }

        [Fact]
        public void TamperedConnectionStringFails()
        {
            var bytes = System.Convert.FromBase64String(EncryptionHelper.Encrypt("Data Source=db"));
            // Flips the lowest bit of the last byte, a one-bit change that decryption must detect
            // and reject with a CryptographicException or any subclass.
            bytes[bytes.Length - 1] ^= 1;

            Assert.ThrowsAny<CryptographicException>(() => EncryptionHelper.Decrypt(System.Convert.ToBase64String(bytes)));
        }

        [Fact]
        public void DataListHashDetectsAChangedItem()
        {
            var items = new List<IValue> { new Value { Content = "1", Text = "Eins" }, new Value { Content = "2", Text = "Zwei", IsDefault = true } };
            var hash = EncryptionHelper.GetDataListHash(items);

            Assert.True(EncryptionHelper.VerifyDataListHash(items, hash));
            // Only the Text of the second item changes, so the hash must cover each item's text
            // and not just the count or the ids.
            items[1].Text = "Drei";
            Assert.False(EncryptionHelper.VerifyDataListHash(items, hash));
            // An empty hash string never verifies.
            Assert.False(EncryptionHelper.VerifyDataListHash(items, string.Empty));
        }

        [Fact]
        public void GetHashIsStableForTheSameBytes()
        {
            using (var sha256 = SHA256.Create())
            {
                var first = EncryptionHelper.GetHash(sha256, Encoding.UTF8.GetBytes("meta"));

                // The same SHA256 instance is used for every call, so repeated use of one instance
                // must give equal results; a single changed character must give a different hash.
                Assert.Equal(first, EncryptionHelper.GetHash(sha256, Encoding.UTF8.GetBytes("meta")));
                Assert.NotEqual(first, EncryptionHelper.GetHash(sha256, Encoding.UTF8.GetBytes("metb")));
            }
        }
    }
}
