/*
 * Encrypts and decrypts short strings with TripleDES, carrying the ciphertext as Base64, with the
 * key derived from the passphrase given to the constructor. Text becomes UTF-16 bytes before
 * encryption and is read back the same way, so only values written by EncryptData with the same
 * passphrase decode correctly.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace JalleRiaService
{
    public sealed class Crypto
    {
        private TripleDESCryptoServiceProvider TripleDes;

        /// <summary>Tronca bit oltre la lunghezza indicata</summary>
        private byte[] TruncateHash(string key, int length)
        {
            SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider();

            //Hash the key. 
            byte[] keyBytes = System.Text.Encoding.Unicode.GetBytes(key);
            byte[] hash = sha1.ComputeHash(keyBytes);

            //Truncate or pad the hash. 
            Array.Resize(ref hash, length);
            return hash;
        }

        /// <summary>inizializza l'oggetto crypto</summary>
        public Crypto(string key)
        {
            TripleDes = new TripleDESCryptoServiceProvider();
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize / 8);
            // The IV comes from the same routine with no passphrase, so it does not depend on the
            // key and is the same for every instance.
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize / 8);
        }

        /// <summary>codfica i dati</summary>
        public string EncryptData(string textinput)
        {
            byte[] plaintextbyte = System.Text.Encoding.Unicode.GetBytes(textinput);
            MemoryStream ms = new MemoryStream();
            CryptoStream encstream = new CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write);
            encstream.Write(plaintextbyte, 0, plaintextbyte.Length);
            encstream.FlushFinalBlock();
            return Convert.ToBase64String(ms.ToArray());
        }

        /// <summary>decodifica i dati</summary>
        public string DecryptData(string encryptedtext)
        {
            // Base64 decoding runs before the empty check, so malformed text throws
            // FormatException; empty text skips the write and yields "".
            byte[] plaintextbyte = Convert.FromBase64String(encryptedtext);
            MemoryStream ms = new MemoryStream();
            CryptoStream decstream = new CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write);

            if (encryptedtext != "")
            {
                decstream.Write(plaintextbyte, 0, plaintextbyte.Length);
                decstream.FlushFinalBlock();
            }
            return System.Text.Encoding.Unicode.GetString(ms.ToArray());
        }
    }
}
