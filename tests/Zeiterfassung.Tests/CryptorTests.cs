/*
 * Encrypts a connection string, checks the result differs, and decrypts it with a second Cryptor
 * instance back to the same text.
 */
using EvroLor.Common;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class CryptorTests
    {
        [Fact]
        public void EncryptedSettingDecryptsToTheSameText()
        {
            var cryptor = new Cryptor();
            string secret = cryptor.Encrypt("Data Source=127.0.0.1;Password=geheim");
            Assert.NotEqual("Data Source=127.0.0.1;Password=geheim", secret);
            Assert.Equal("Data Source=127.0.0.1;Password=geheim", new Cryptor().Decrypt(secret));
        }
    }
}
