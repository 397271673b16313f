using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;



namespace RaltaZa.Functions.Utilities
{
    public class SimpleHash
    {
        #region "Methods"

        /// <summary>
        /// Compute Hash Value
        /// </summary>
        public static string ComputeHash(string plainText,
                                         string hashAlgorithm,
                                         byte[] saltBytes)
        {
            // If salt is not specified, generate it on the fly.
            if (saltBytes == null)
            {
                // Define min and max values
                const int MIN_SALT_SIZE = 4;
                const int MAX_SALT_SIZE = 8;

                // Generate a random number for the size of the salt
                Random rand = new Random();
     
                int saltSize = rand.Next(MIN_SALT_SIZE, MAX_SALT_SIZE);

                // Allocate memory for the salt
                saltBytes = new byte[saltSize];

                // Create an array with random values
                RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider();
                rng.GetNonZeroBytes(saltBytes);
            }

            // Convert plain text into a byte array.
            byte[] plainTextBytes = Encoding.UTF8.GetBytes(plainText);

            // Allocate kzero size memory to hold plain text and salt values
            byte[] plainTextWithSaltBytes = new byte[plainTextBytes.Length + saltBytes.Length];

            // Copy the plain text
            for (int i = 0; i < plainTextBytes.Length; i++)
                plainTextWithSaltBytes[i] = plainTextBytes[i];
     
            // Append the salt
            for (int i = 0; i < saltBytes.Length; i++)
                plainTextWithSaltBytes[plainTextBytes.Length + i] = saltBytes[i];
     
            if (hashAlgorithm == null)
                        hashAlgorithm = "";
     
            // Make sure hashing algorithm name is specified
            // Specify hash algorithm separately
            HashAlgorithm hash;
     
            switch (hashAlgorithm.ToUpper())
            {
                case "SHA1":
                    hash = new SHA1Managed();
                    break;
                case "SHA256":
                    hash = new SHA256Managed();
                    break;
                case "SHA384":
                    hash = new SHA384Managed();
                    break;
                case "SHA512":
                    hash = new SHA512Managed();
                    break;
                default:
                    hash = new MD5CryptoServiceProvider();
                    break;
            }
     
            // convert plain text with salt into byte array.
            byte[] hashBytes = hash.ComputeHash(plainTextWithSaltBytes);

            // allocate space for the result as well as the salt and insert both
            byte[] hashWithSaltBytes = new byte[hashBytes.Length + saltBytes.Length];

            for (int i = 0; i < hashBytes.Length; i++)
                hashWithSaltBytes[i] = hashBytes[i];
     
            for (int i = 0; i < saltBytes.Length; i++)
                hashWithSaltBytes[hashBytes.Length + i] = saltBytes[i];

            // Convert result into a base64-encoded string and return that
            return Convert.ToBase64String(hashWithSaltBytes);
        }



        /// <summary>
        /// Verify Hash Value
        /// </summary>
        public static bool VerifyHash(string plainText,
                                      string hashAlgorithm,
                                      string hashValue)
        {
            // Check hash
            byte[] hashWithSaltBytes = Convert.FromBase64String(hashValue);


            if (hashAlgorithm == null)
                        hashAlgorithm = "";


            // Make sure hashing algorithm name is specified
            int hashSizeInBits;
            switch (hashAlgorithm.ToUpper())
            {
                case "SHA1":
                    hashSizeInBits = 160;
                    break;
                case "SHA256":
                    hashSizeInBits = 256;
                    break;
                case "SHA384":
                    hashSizeInBits = 384;
                    break;
                case "SHA512":
                    hashSizeInBits = 512;
                    break;
                default:
                    hashSizeInBits = 128;
                    break;
            }

            // Allocate array to hold original salt bytes retrieved from hash
            // Convert number of bits into bytes
            int hashSizeInBytes = (int)(Convert.ToDouble(hashSizeInBits) / 8);

            // Make sure that the specified hash value is long enough
            if (hashWithSaltBytes.Length < hashSizeInBytes)
            {

                return false;

            }

            // Allocate array to hold original salt bytes retrieved from hash
            byte[] saltBytes = new byte[hashWithSaltBytes.Length - hashSizeInBytes];

            // Copy salt from the end of the hash to the new array
            for (int i = 0; i < saltBytes.Length; i++)
                saltBytes[i] = hashWithSaltBytes[hashSizeInBytes + i];
     
            // Compute a new hash string

            string expectedHashString = ComputeHash(plainText, hashAlgorithm, saltBytes);

            // If the computed hash matches the specified hash,
            // the plain text value must be correct
            return (hashValue == expectedHashString);
        }
        #endregion


    }

}
