using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Pelvera.Windows.Application.Text
{
    /// <summary>
    /// Password-based Rijndael (AES block) encryption of short texts such as stored profile
    /// passwords. The key comes from the pass phrase and salt over the given iterations, the
    /// initialisation vector from the shared secret; the cipher text is Base64.
    /// </summary>
    public static class Cryptographer
    {
        public static string RijndaelEncrypt(string plainText, string passPhrase, string saltValue, int iterations, string sharedSecret, int keySize)
        {
            using (RijndaelManaged rijndael = Create(passPhrase, saltValue, iterations, sharedSecret, keySize))
            using (MemoryStream output = new MemoryStream())
            {
                using (CryptoStream crypto = new CryptoStream(output, rijndael.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    byte[] plainBytes = Encoding.UTF8.GetBytes(plainText);
                    crypto.Write(plainBytes, 0, plainBytes.Length);
                }
                return Convert.ToBase64String(output.ToArray());
            }
        }

        public static string RijndaelDecrypt(string cipherText, string passPhrase, string saltValue, int iterations, string sharedSecret, int keySize)
        {
            using (RijndaelManaged rijndael = Create(passPhrase, saltValue, iterations, sharedSecret, keySize))
            using (CryptoStream crypto = new CryptoStream(new MemoryStream(Convert.FromBase64String(cipherText)), rijndael.CreateDecryptor(), CryptoStreamMode.Read))
            using (StreamReader reader = new StreamReader(crypto, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        private static RijndaelManaged Create(string passPhrase, string saltValue, int iterations, string sharedSecret, int keySize)
        {
            RijndaelManaged rijndael = new RijndaelManaged { Mode = CipherMode.CBC, Padding = PaddingMode.PKCS7 };
            using (Rfc2898DeriveBytes key = new Rfc2898DeriveBytes(passPhrase, Encoding.UTF8.GetBytes(saltValue), iterations))
            using (MD5 md5 = MD5.Create())
            {
                rijndael.Key = key.GetBytes(keySize / 8);
                rijndael.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(sharedSecret));
            }
            return rijndael;
        }
    }
}
