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
            byte[] plainBytes = Encoding.ASCII.GetBytes(text);
 
            SymmetricAlgorithm symmetricAlgorithm = DES.Create();
            byte[] byt;
 
            using (MemoryStream memoryStream = new MemoryStream())
            {
                PasswordDeriveBytes passwordDerivedKey = new PasswordDeriveBytes(Encoding.UTF8.GetBytes(PASSPHRASE), null);
                ICryptoTransform encryptor = symmetricAlgorithm.CreateEncryptor(passwordDerivedKey.GetBytes(8), Encoding.UTF8.GetBytes(PASSPHRASE));
 
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                {
 
                    cryptoStream.Write(plainBytes, 0, plainBytes.Length);
                    cryptoStream.Close();
                }
                byt = memoryStream.ToArray();
                memoryStream.Close();
            }
 
            return Convert.ToBase64String(byt);
        }
        public static string Decrypt(this string text)
        {
            byte[] cipheredText = Convert.FromBase64String(text);
 
            SymmetricAlgorithm symmetricAlgorithm = DES.Create();
            byte[] byt;
            using (MemoryStream memoryStream = new MemoryStream(cipheredText))
            {
                PasswordDeriveBytes passwordDerivedKey = new PasswordDeriveBytes(PASSPHRASE, null);
                ICryptoTransform decryptor = symmetricAlgorithm.CreateDecryptor(passwordDerivedKey.GetBytes(8), Encoding.UTF8.GetBytes(PASSPHRASE));
 
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                {
                    byt = new byte[cipheredText.Length];
                    cryptoStream.Read(byt, 0, cipheredText.Length);
                    cryptoStream.Close();
                }
                memoryStream.Close();
            }
            return Encoding.ASCII.GetString(byt);
        }
    }
}
