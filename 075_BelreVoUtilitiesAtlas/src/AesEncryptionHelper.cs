/*
 * Encrypts and decrypts strings with AES, using a 16-byte key taken from the MD5 hash of the
 * UTF-16 key string and a shared static IV, so Decrypt restores text produced by Encrypt with the
 * same key string. Encrypt turns UTF-16 text into Base64 ciphertext, and Decrypt reverses it. Both
 * return null for null, empty or whitespace-only input.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace BelreVo.Utilities.Atlas
{
    public class AesEncryptionHelper
    {
        /// <summary>
        /// Every Encrypt and Decrypt call uses this IV, and both sides must use the same bytes for
        /// ciphertext to round-trip.
        /// </summary>
        private static byte[] _iv = new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 };
        /// <summary>
        /// Block size in bits. AES defines only a 128-bit block.
        /// </summary>
        private static int _blockSize = 128;

        public static string Encrypt(string key, string stringToEncrypt)
        {
            if (string.IsNullOrWhiteSpace(stringToEncrypt))
            {
                return null;
            }

            string base64Encoded;
            // Encoding.Unicode is UTF-16 little-endian, so "ab" becomes 4 bytes. Decrypt decodes
            // with the same encoding.
            byte[] bytesToEncrypt = Encoding.Unicode.GetBytes(stringToEncrypt);
            SymmetricAlgorithm symmetricAlgorithm = Aes.Create();
            HashAlgorithm md5 = MD5.Create();
            symmetricAlgorithm.BlockSize = _blockSize;
            // MD5 always yields 16 bytes, which AES accepts as a 128-bit key, so a key string of
            // any length gives a valid key.
            symmetricAlgorithm.Key = md5.ComputeHash(Encoding.Unicode.GetBytes(key));
            symmetricAlgorithm.IV = _iv;

            using (MemoryStream memoryStream = new MemoryStream())
            {
                // Disposing the CryptoStream at the end of this block writes the final padded
                // block into memoryStream, so ToArray must run after it. For example, the 4 bytes
                // of "ab" pad to one 16-byte block, which gives 24 Base64 characters.
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, symmetricAlgorithm.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    cryptoStream.Write(bytesToEncrypt, 0, bytesToEncrypt.Length);
                }

                base64Encoded = Convert.ToBase64String(memoryStream.ToArray());
            }

            return base64Encoded;
        }

        public static string Decrypt(string key, string encryptedString)
        {
            if (string.IsNullOrWhiteSpace(encryptedString))
            {
                return null;
            }            

            // Text that is not valid Base64 throws FormatException here, and nothing in this
            // method catches it.
            byte[] bytesToDecrypt = Convert.FromBase64String(encryptedString);
            SymmetricAlgorithm symmetricAlgorithm = Aes.Create();
            HashAlgorithm md5 = MD5.Create();
            symmetricAlgorithm.Key = md5.ComputeHash(Encoding.Unicode.GetBytes(key));
            symmetricAlgorithm.IV = _iv;

            using (MemoryStream memoryStream = new MemoryStream(bytesToDecrypt))
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, symmetricAlgorithm.CreateDecryptor(), CryptoStreamMode.Read))
                {
                    // Once padding is removed, plaintext is never longer than the ciphertext, so a
                    // buffer of the ciphertext length holds it. Bytes past totalRead stay zero.
                    byte[] bytesDecrypted = new byte[bytesToDecrypt.Length];
                    int totalRead = 0, read;
                    // Read may return fewer bytes than asked for, so the loop keeps reading at the
                    // advancing offset until Read returns 0.
                    while ((read = cryptoStream.Read(bytesDecrypted, totalRead, bytesDecrypted.Length - totalRead)) > 0)
                    {
                        totalRead += read;
                    }
                    // The whole buffer is decoded, trailing zero bytes included, and each zero
                    // pair becomes a '\0' that Replace strips. For "ab", 4 bytes are real and the
                    // other 12 become six '\0' characters. Any '\0' in the original text is
                    // removed as well.
                    string decryptedString = Encoding.Unicode.GetString(bytesDecrypted);
                    return decryptedString.Replace("\0", string.Empty);
                }                
            }
        }       
    }
}
