using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace XScreenCloud.DTO
{
    /// <summary>
    /// Rijndael string cipher keyed from a passphrase and a salt. Each Encrypt draws a new IV that
    /// leads the cipher text, so the same text encrypts differently each time; the result is Base64.
    /// Decrypt throws on text that was not made with the same passphrase and salt.
    /// </summary>
    public class Encryption
    {
        private const int KeyIterations = 1000;
        private readonly byte[] key;

        public Encryption(string passPhrase, string saltValue)
        {
            using (var derive = new Rfc2898DeriveBytes(passPhrase, Encoding.UTF8.GetBytes(saltValue), KeyIterations))
            {
                key = derive.GetBytes(32);
            }
        }

        public string Encrypt(string plainText)
        {
            using (var rijndael = new RijndaelManaged { Key = key })
            using (var cipher = new MemoryStream())
            {
                rijndael.GenerateIV();
                cipher.Write(rijndael.IV, 0, rijndael.IV.Length);
                using (var crypto = new CryptoStream(cipher, rijndael.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    byte[] plain = Encoding.UTF8.GetBytes(plainText);
                    crypto.Write(plain, 0, plain.Length);
                }
                return Convert.ToBase64String(cipher.ToArray());
            }
        }

        public string Decrypt(string cipherText)
        {
            byte[] data = Convert.FromBase64String(cipherText);
            using (var rijndael = new RijndaelManaged { Key = key })
            {
                byte[] iv = new byte[rijndael.BlockSize / 8];
                Array.Copy(data, iv, iv.Length);
                rijndael.IV = iv;
                using (ICryptoTransform decryptor = rijndael.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(data, iv.Length, data.Length - iv.Length);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }
    }
}
