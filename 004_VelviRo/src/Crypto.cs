using System;
using System.Security.Cryptography;
using System.Text;
using System.IO;
 

namespace VelviRo
{
    /// <summary>
    /// Uses TripleDES with a key taken from the SHA-1 of the key string, so the same key string
    /// always decrypts what it encrypted.
    /// </summary>
    public sealed class Crypto
    {
        private TripleDESCryptoServiceProvider TripleDes;

        /// <summary>
        /// Truncates the key hash to the given length   
        /// </summary>
        private byte[] TruncateHash(string key, int length)
        {
            var sha1 = new SHA1CryptoServiceProvider();
            // Hash the key.
            byte[] keyBytes = System.Text.Encoding.Unicode.GetBytes(key);
            byte[] hash = sha1.ComputeHash(keyBytes);
            // Copies the 20-byte SHA-1 into an array of the requested length. For a 24-byte key,
            // the last 4 bytes stay zero. For an 8-byte IV, only the first 8 hash bytes are kept.
            Array.Resize(ref hash, length);
            return hash;
        }

        /// <summary>
        /// Initialize the crypto engine 
        /// </summary>
        public Crypto(string key)
        {
            //Set the Private Key
            TripleDes = new TripleDESCryptoServiceProvider();
            // KeySize is in bits. The default 192 bits gives 24 bytes.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize / 8);
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize / 8);
        }

        /// <summary>
        /// Encrypt a string using TripleDES. Return a encrypted cipher Text
        /// </summary>
        /// <param name="textinput">string  to be encrypted</param>
        /// <returns> Encrypted string </returns>

        public string EncryptData(string textinput)
        {
            //Code to encrypt
            byte[] textBytes = System.Text.Encoding.Unicode.GetBytes(textinput);
            MemoryStream ms = new MemoryStream();
            CryptoStream encStream = new CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write);
            encStream.Write(textBytes, 0, textBytes.Length);
            // FlushFinalBlock writes the padded last block. Without it, ms would lack the tail of
            // the ciphertext.
            encStream.FlushFinalBlock();
            //end of Encryption
            return Convert.ToBase64String(ms.ToArray());
        }

        /// <summary>
        /// Decrypt the given string. Assumes the string was encrypted using    
        /// EncryptData(), using an identical sharedSecret.   
        /// </summary>
        /// <param name="encryptedtext">The string to be decrypted</param>
        /// <returns> Decrypted string</returns>
        public string DecryptData(string encryptedtext)
        {
            //Code to  Decrypt
            byte[] encryptedBytes = System.Convert.FromBase64String(encryptedtext);
            System.IO.MemoryStream ms = new System.IO.MemoryStream();
            CryptoStream decStream = new CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write);
            // Empty input skips decryption and returns an empty string, instead of failing when
            // the final block is flushed.
            if (encryptedtext != "")
            {
                decStream.Write(encryptedBytes, 0, encryptedBytes.Length);
                decStream.FlushFinalBlock();
            }
            //Code for Dycrption ends here
            return System.Text.Encoding.Unicode.GetString(ms.ToArray());
        }
    }
}
