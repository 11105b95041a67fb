/*
 * Turns a LicenseDTO into an encrypted string and back again. Encrypt joins the numeric level, the
 * expiry as yyyyMMddHHmm and BrabevexMac with '~' and hands the text to Encryption. Decrypt
 * reverses this. It yields null rather than throwing when the input is empty, fails to decrypt or
 * does not parse. The passphrase and salt chosen in the constructor must match between the tool
 * that encrypts and the one that decrypts.
 */
using System;
using System.Security.Cryptography;
using System.Globalization;

namespace XScreenCloud.DTO
{
    public class LicensingTool
    {
        private Encryption EncryptionTool;

        /// <summary>
        /// localLicense switches to a second passphrase and salt, so a string must be decrypted by
        /// a tool built with the same flag that encrypted it.
        /// </summary>
        public LicensingTool(bool localLicense = false)
        {
            string passPhrase = localLicense ? "<LOCAL_LICENSE_PASSPHRASE>" : "<LICENSE_PASSPHRASE>"; 
            string saltValue = localLicense ? "<LOCAL_LICENSE_SALT>" : "<LICENSE_SALT>";
            EncryptionTool = new Encryption(passPhrase, saltValue);
        }

        public string Encrypt(LicenseDTO license)
        {
            // Expiry must have a value, because .Value on an empty nullable throws; only minutes
            // are kept, so seconds and milliseconds are lost on the round trip.
            string stringLicense = String.Format("{0}~{1}~{2}", ((int)license.Type).ToString(), license.Expiry.Value.ToString("yyyyMMddHHmm"), license.BrabevexMac);
            return EncryptionTool.Encrypt(stringLicense);
        }

        public LicenseDTO Decrypt(string encryptedLicenseString)
        {
            LicenseDTO license = null;
            if (!string.IsNullOrEmpty(encryptedLicenseString))
            {
                try
                {
                    string decryptedLicenseString = EncryptionTool.Decrypt(encryptedLicenseString);
                    char[] splitter = { '~' };
                    string[] splitString = decryptedLicenseString.Split(splitter); 
                    LicenseLevel level;
                    DateTime expiry;
                    // Exactly three fields are required, so a BrabevexMac containing '~' yields
                    // null; Enum.TryParse accepts the digits Encrypt writes, even a number outside
                    // LicenseLevel.
                    if (splitString.Length == 3 &&
                        Enum.TryParse(splitString[0], out level) &&
                        DateTime.TryParseExact(splitString[1], "yyyyMMddHHmm", CultureInfo.InvariantCulture,
                                               DateTimeStyles.AssumeUniversal, out expiry))
                    {
                        license = new LicenseDTO() { Expiry = expiry, Type = level, BrabevexMac = splitString[2] };
                    }
                }
                catch 
                {
                    // Any exception from decryption or parsing ends as a null result.
                    license = null;
                }
            }
            return license;
        }
    }
}
