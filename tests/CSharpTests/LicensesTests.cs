/*
 * Checks that the license key check refuses a key of the wrong length and a key with an altered
 * checksum character. It also checks that on this machine, where the serial number is empty, even
 * a key with correct checksum characters is not added and no product is licensed. Each refusal
 * gives ProductOption.None with the license disabled.
 */
using Obraria.Licensing;
using Xunit;

namespace CSharpTests
{
    public class LicensesTests
    {
        /// <summary>
        /// A character's value is its index in this string; there are 35 characters, matching the
        /// modulus in WithChecksum.
        /// </summary>
        const string Alphabet = "MTDU4YRAIFE9WLPBO36N7VHS18X5ZCQG2JK";

        // Ten key characters followed by the two checksum characters the key check computes.
        static string WithChecksum(string body)
        {
            int even = 0, odd = 0;
            for (int i = 0; i < body.Length; i++)
                if (i % 2 == 0) even += Alphabet.IndexOf(body[i]); else odd += Alphabet.IndexOf(body[i]);
            // For MTDU4YRAIF the even positions sum to 0+2+4+6+8 = 20 and the odd ones to
            // 1+3+5+7+9 = 25, giving MTDU4YRAIF78.
            return body + Alphabet[even % 35] + Alphabet[odd % 35];
        }

        [Fact]
        public void KeyOfWrongLengthIsRefused()
        {
            ProductLicense l = Licenses.Instance.ValidateLicenseKey("MTDU4YRAIFE", "ABCDEFGHIJ");
            Assert.Equal(ProductOption.None, l.productOption);
            Assert.False(l.licenseEnabled);
        }

        [Fact]
        public void KeyWhoseChecksumCharactersDoNotMatchIsRefused()
        {
            string key = WithChecksum("MTDU4YRAIF");
            // For MTDU4YRAIF78 the last character is 8, so it is replaced with M.
            string wrong = key.Substring(0, 11) + (key[11] == 'M' ? 'T' : 'M');
            ProductLicense l = Licenses.Instance.ValidateLicenseKey(wrong, "ABCDEFGHIJ");
            Assert.Equal(ProductOption.None, l.productOption);
            Assert.False(l.licenseEnabled);
        }

        [Fact]
        public void NoKeyPassesOnThisMachine()
        {
            Assert.Equal("", Licenses.Instance.GetSerialNumber());
            Assert.False(Licenses.Instance.Add(WithChecksum("MTDU4YRAIF")));
            ProductLicense l = Licenses.Instance.CheckLicense(ProductOption.ProSEM);
            Assert.Equal(ProductOption.None, l.productOption);
            Assert.False(l.licenseEnabled);
        }
    }
}
