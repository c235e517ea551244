// Stand-in for the maker's string cipher behind cCryptoSys.stringEncrypt/stringDecrypt (RBSysLibNet82), whose
// algorithm is not known: AES-256-CBC with the key and IV derived from the key text, written as upper-case hex.
// The client encrypts its login with it and the backup server stand-in (stubs/BackupServer links this file)
// decrypts the login with it, so the pair works.
using System;
using System.Security.Cryptography;
using System.Text;

namespace RBSysLibNet82
{
    internal static class LoginCipher
    {
        public static string Encrypt(string plain, string key)
        {
            using (Aes aes = Create(key))
            using (ICryptoTransform t = aes.CreateEncryptor())
            {
                byte[] data = Encoding.UTF8.GetBytes(plain ?? "");
                byte[] cipher = t.TransformFinalBlock(data, 0, data.Length);
                var hex = new StringBuilder(cipher.Length * 2);
                foreach (byte b in cipher) hex.Append(b.ToString("X2"));
                return hex.ToString();
            }
        }

        /// <summary>Decrypts text made by <see cref="Encrypt"/> with the same key; false when it is not such text.</summary>
        public static bool TryDecrypt(string cipherHex, string key, out string plain)
        {
            plain = null;
            if (string.IsNullOrEmpty(cipherHex) || cipherHex.Length % 32 != 0) return false;
            var cipher = new byte[cipherHex.Length / 2];
            for (int i = 0; i < cipherHex.Length; i++)
            {
                if (!Uri.IsHexDigit(cipherHex[i])) return false;
                cipher[i / 2] = (byte)(cipher[i / 2] * 16 + Uri.FromHex(cipherHex[i]));
            }
            try
            {
                using (Aes aes = Create(key))
                using (ICryptoTransform t = aes.CreateDecryptor())
                    plain = Encoding.UTF8.GetString(t.TransformFinalBlock(cipher, 0, cipher.Length));
                return true;
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        private static Aes Create(string key)
        {
            byte[] k = Encoding.UTF8.GetBytes(key ?? "");
            Aes aes = Aes.Create();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            using (SHA256 sha = SHA256.Create()) aes.Key = sha.ComputeHash(k);
            using (MD5 md5 = MD5.Create()) aes.IV = md5.ComputeHash(k);
            return aes;
        }
    }
}
