using System;

namespace XScreenCloud.DTO
{
    /// <summary>
    /// Console check that Encryption can encrypt and decrypt a text and get the same text back.
    /// </summary>
    public class RijndaelEnhancedTest
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string plainText = "Hello, World!";    // original plaintext
            string encryptedText = "";              // encrypted plaintext

            string passPhrase = "Pas5pr@se";
            string saltValue = "@1B2c3D4e5F6g7H8";


            // Create the Rijndael wrapper object
            Encryption rijndaelWrapper =
                    new Encryption(passPhrase, saltValue);

            Console.WriteLine(String.Format("Plaintext   : {0}\n", plainText));

            // Encrypt a bunch of times.  
            for (int i = 0; i < 10; i++)
            {
                // Encrypt our string
                encryptedText = rijndaelWrapper.Encrypt(plainText);
                Console.WriteLine(String.Format("Encrypted #{0}: {1}", i.ToString(), encryptedText));

                plainText = rijndaelWrapper.Decrypt(encryptedText);
            }

            Console.WriteLine(String.Format("\nDecrypted   : {0}", plainText));
        }
    }
}
