/*
 * Provides string extension methods that turn text into Base64-encoded DES cipher text and back;
 * ConfigurationHelper uses them to store its settings file. Both methods derive an 8-byte DES key
 * from PASSPHRASE through PasswordDeriveBytes and use the UTF-8 bytes of PASSPHRASE as the
 * initialization vector.
 */
using System;
using System.IO;
using System.Text;
using System.Security.Cryptography;

namespace RalveZo.Utils
{
    public static class EncryptionHelper
    {
        public const string INIT_VECTOR = "YOUR_PASSPHRASE_HERE";
        public const string PASSPHRASE = "YOUR_PASSPHRASE_HERE";
 
        public static string Encrypt(this string text)
        {
            byte[] plainBytes = Encoding.UTF8.GetBytes(text);
 
            SymmetricAlgorithm symmetricAlgorithm = DES.Create();
            byte[] byt;
 
            using (MemoryStream memoryStream = new MemoryStream())
            {
                PasswordDeriveBytes passwordDerivedKey = new PasswordDeriveBytes(Encoding.UTF8.GetBytes(PASSPHRASE), null);
                ICryptoTransform encryptor = symmetricAlgorithm.CreateEncryptor(passwordDerivedKey.GetBytes(8), Encoding.UTF8.GetBytes(PASSPHRASE));
 
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                {
 
                    cryptoStream.Write(plainBytes, 0, plainBytes.Length);
                    // Closing the CryptoStream flushes the final padded block into memoryStream,
                    // which has to happen before ToArray reads it.
                    cryptoStream.Close();
                }
                byt = memoryStream.ToArray();
                memoryStream.Close();
            }
 
            return Convert.ToBase64String(byt);
        }
        public static string Decrypt(this string text)
        {
            // Input that is not valid Base64 throws a FormatException here.
            byte[] cipheredText = Convert.FromBase64String(text);
 
            SymmetricAlgorithm symmetricAlgorithm = DES.Create();
            byte[] byt;
            int length = 0;
            using (MemoryStream memoryStream = new MemoryStream(cipheredText))
            {
                PasswordDeriveBytes passwordDerivedKey = new PasswordDeriveBytes(PASSPHRASE, null);
                ICryptoTransform decryptor = symmetricAlgorithm.CreateDecryptor(passwordDerivedKey.GetBytes(8), Encoding.UTF8.GetBytes(PASSPHRASE));
 
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                {
                    // The plain text is shorter than its padded cipher text; reads until the stream ends.
                    byt = new byte[cipheredText.Length];
                    for (int read; (read = cryptoStream.Read(byt, length, byt.Length - length)) > 0;) length += read;
                    cryptoStream.Close();
                }
                memoryStream.Close();
            }
            // Only the bytes actually read are decoded, which drops the unused tail of the buffer.
            return Encoding.UTF8.GetString(byt, 0, length);
        }
    }
}
