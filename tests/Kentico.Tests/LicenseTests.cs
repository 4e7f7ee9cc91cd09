/*
 * Checks which result code LicenseValidator returns for malformed keys, wrong checksums and a key
 * of another product. It also checks that LicenseManager throws the format message once the test
 * sets its checked flag to false. That last test restores the flag in finally, because the flag is
 * static and shared with the other test classes.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Kentico.LicenseProvider;
using Xunit;

namespace Kentico.Tests
{
    public class LicenseTests
    {
        [Fact]
        public void KeysThatFailGiveTheirReason()
        {
            Assert.Equal(LicenseValidityResultEnum.InvalidFormat, LicenseValidator.ValidateLicense("", ""));
            Assert.Equal(LicenseValidityResultEnum.InvalidFormat, LicenseValidator.ValidateLicense("CS01-1234", ""));
            // The key is well formed, but its checksum does not match the body, so the result is
            // InvalidChecksum.
            Assert.Equal(LicenseValidityResultEnum.InvalidChecksum, LicenseValidator.ValidateLicense("CS01-ABCD-10-00000000-000000", ""));
        }

        [Fact]
        public void KeyOfAnotherProductIsRefused()
        {
            // The checksum is read from the validator's own rule, so that only the product is wrong.
            string body = "XX01-ABCD-10-00000000-";
            // The private static SECRET is read by reflection so that the checksum follows the
            // validator's rule: the first six hex characters of the SHA-1 of body plus secret.
            string secret = (string)typeof(LicenseValidator).GetField("SECRET", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
            byte[] hash = new SHA1Managed().ComputeHash(Encoding.ASCII.GetBytes(body + secret));
            string checksum = BitConverter.ToString(hash).Replace("-", "").Substring(0, 6);
            // With the checksum matching, only the XX product prefix is left to fail, which gives
            // InvalidProduct.
            Assert.Equal(LicenseValidityResultEnum.InvalidProduct, LicenseValidator.ValidateLicense(body + checksum, ""));
        }

        [Fact]
        public void CheckWithoutKeyThrowsTheLicenceError()
        {
            TestEnvironment.PassLicenseCheck(false);
            try
            {
                Exception ex = Assert.Throws<Exception>(() => LicenseManager.CheckLicenseValidity());
                Assert.Equal("Your license key has wrong format.", ex.Message);
                // GetProductCode fails as well while the check is marked as not passed.
                Assert.Throws<Exception>(() => LicenseManager.GetProductCode());
            }
            finally
            {
                TestEnvironment.PassLicenseCheck();
            }
        }
    }
}
