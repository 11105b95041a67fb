/*
 * Unit tests for the DTO library's text encryption, license encoding, log-line serialisation and
 * release version parsing. Each test builds its objects fresh and checks round trips, so what is
 * encrypted or serialised must read back equal. The license and log-line readers must report
 * malformed input as null or false.
 */
using System;
using XScreenCloud.DTO;
using Xunit;

namespace XScreenCloudDTO.Tests
{
    public class EncryptionTests
    {
        [Fact]
        public void RoundTripsAndDrawsANewIvEachTime()
        {
            // Two Encrypt calls on the same text must differ, yet both decrypt; the second is
            // decrypted by a new instance built from the same two strings, so decryption needs
            // nothing from the instance that encrypted.
            var encryption = new Encryption("Pas5pr@se", "@1B2c3D4e5F6g7H8");
            string first = encryption.Encrypt("Hello, World!");
            string second = encryption.Encrypt("Hello, World!");

            Assert.NotEqual(first, second);
            Assert.Equal("Hello, World!", encryption.Decrypt(first));
            Assert.Equal("Hello, World!", new Encryption("Pas5pr@se", "@1B2c3D4e5F6g7H8").Decrypt(second));
        }

        [Fact]
        public void WrongPassphraseDoesNotGiveTheText()
        {
            string cipher = new Encryption("Pas5pr@se", "@1B2c3D4e5F6g7H8").Encrypt("Hello, World!");
            string result = null;
            // A wrong passphrase may either throw CryptographicException or give other text; both
            // pass as long as the original text doesn't come back.
            try
            {
                result = new Encryption("other", "@1B2c3D4e5F6g7H8").Decrypt(cipher);
            }
            catch (System.Security.Cryptography.CryptographicException)
            {
            }
            Assert.NotEqual("Hello, World!", result);
        }
    }

    public class LicensingToolTests
    {
        [Fact]
        public void DecryptReadsLevelExpiryAndMac()
        {
            var tool = new LicensingTool();
            var expiry = new DateTime(2027, 1, 31, 15, 30, 0, DateTimeKind.Utc);
            // The expiry is built in UTC and compared after ToUniversalTime, so the check holds
            // whatever DateTimeKind the decoder gives back.
            string text = tool.Encrypt(new LicenseDTO { Type = LicenseLevel.Trial, Expiry = expiry, BrabevexMac = "00:11:22:33:44:55" });

            LicenseDTO license = tool.Decrypt(text);

            Assert.Equal(LicenseLevel.Trial, license.Type);
            Assert.Equal(expiry, license.Expiry.Value.ToUniversalTime());
            Assert.Equal("00:11:22:33:44:55", license.BrabevexMac);
        }

        [Fact]
        public void DecryptGivesNullForBadInput()
        {
            var tool = new LicensingTool();
            // A MAC containing '~' must make Decrypt give null.
            string fourParts = tool.Encrypt(new LicenseDTO { Type = LicenseLevel.Full, Expiry = DateTime.UtcNow, BrabevexMac = "a~b" });
            // A license written by a tool built with true must not be read by the default tool.
            string localLicense = new LicensingTool(true).Encrypt(new LicenseDTO { Type = LicenseLevel.Full, Expiry = DateTime.UtcNow, BrabevexMac = "m" });

            // Null, empty text, text that isn't Base64 and both foreign encodings must all give
            // null rather than throw.
            Assert.Null(tool.Decrypt(null));
            Assert.Null(tool.Decrypt(""));
            Assert.Null(tool.Decrypt("not base64!"));
            Assert.Null(tool.Decrypt(fourParts));
            Assert.Null(tool.Decrypt(localLicense));
        }
    }

    public class LoggingLineTests
    {
        [Fact]
        public void SerialisedLineReadsBack()
        {
            // The message holds the field separator and markup characters, and the time has
            // milliseconds; all must come back unchanged.
            var line = new LoggingLineDTO
            {
                DateTimeUTC = new DateTime(2026, 12, 15, 10, 20, 30, 123, DateTimeKind.Utc),
                ThreadID = 7,
                LoggingLevel = LoggingLevel.Warning,
                Logger = Logger.VX,
                Message = "a |&% <b> & c"
            };

            Assert.True(new LoggingLineTool().Deserialise(line.Serialise(), out LoggingLineDTO read));

            Assert.Equal(line.DateTimeUTC, read.DateTimeUTC);
            Assert.Equal(7, read.ThreadID);
            Assert.Equal(LoggingLevel.Warning, read.LoggingLevel);
            Assert.Equal(Logger.VX, read.Logger);
            Assert.Equal("a |&% <b> & c", read.Message);
        }

        [Fact]
        public void LineWithoutMessageOrWithBadTimeIsRejected()
        {
            var tool = new LoggingLineTool();
            // Fields are separated by |&%, with the time first and the message last; an empty
            // message or a time that doesn't parse must both be refused.
            Assert.False(tool.Deserialise("20261215102030.123|&%7|&%3|&%0|&%", out _));
            Assert.False(tool.Deserialise("yesterday|&%7|&%3|&%0|&%text", out _));
        }
    }

    public class ReleaseTests
    {
        [Fact]
        public void VersionIsParsedOrNull()
        {
            // A Version string that isn't a version number gives null instead of throwing.
            Assert.Equal(new Version(2, 1, 4), new ReleaseDTO { Version = "2.1.4" }.GetVersion());
            Assert.Null(new ReleaseDTO { Version = "latest" }.GetVersion());
        }
    }
}
