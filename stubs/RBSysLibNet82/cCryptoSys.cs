// Stand-in for the maker's RBSysLibNet82.cCryptoSys, which is not here: string encryption (the login cipher,
// see LoginCipher.cs), hex conversion, file encryption handed on to System.Security.Cryptography, and the
// password-protected unzip of a prepared backup file handed on to DotNetZip.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Ionic.Zip;

namespace RBSysLibNet82
{
    public class cCryptoSys
    {
        public string stringEncrypt(string s, string key) => LoginCipher.Encrypt(s, key);

        /// <summary>Decrypts what <see cref="stringEncrypt"/> made with the same key; "" when it cannot.</summary>
        public string stringDecrypt(string s, string key) => LoginCipher.TryDecrypt(s, key, out string plain) ? plain : "";

        /// <summary>The UTF-8 bytes of a text as upper-case hex.</summary>
        public string StringToHex(ref string s)
        {
            var hex = new StringBuilder();
            foreach (byte b in Encoding.UTF8.GetBytes(s ?? "")) hex.Append(b.ToString("X2"));
            return hex.ToString();
        }

        public string HexToString(string hex) => Encoding.UTF8.GetString(FromHex(hex));

        /// <summary>Encrypts a file with the first method (AES-256, the key text as key). Returns 0, or 1 with the error.</summary>
        public int EncryptFile(string source, string destination, string key, ref string error)
            => Run(true, 0, source, destination, Encoding.UTF8.GetBytes(key ?? ""), ref error);

        public int DecryptFile(string source, string destination, string key, ref string error)
            => Run(false, 0, source, destination, Encoding.UTF8.GetBytes(key ?? ""), ref error);

        /// <summary>Encrypts a file with cipher <paramref name="method"/> (0 Triple DES, 1 AES-128, 2 AES-192,
        /// 3 AES-256) and a key given in hex. Returns false when it worked, true on an error.</summary>
        public bool EncryptFile(ref short method, ref string source, ref string destination, ref bool overwrite, ref string keyHex, ref bool deleteSource)
        {
            string error = null;
            return Run(true, method + 1, source, destination, FromHex(keyHex), ref error) != 0;
        }

        public bool DecryptFile(ref short method, ref string source, ref string destination, ref bool overwrite, ref string keyHex, ref bool deleteSource)
        {
            string error = null;
            return Run(false, method + 1, source, destination, FromHex(keyHex), ref error) != 0;
        }

        /// <summary>Extracts a zip file (password <paramref name="key"/>) into a folder with its stored folders.</summary>
        public bool Unzip(string zipFile, string destination, string key, ref string storedPath, ref string fullBasePath, ref string message)
            => Extract(zipFile, destination, key, true, ref storedPath, ref fullBasePath, ref message);

        /// <summary>Extracts a zip file (password <paramref name="key"/>) into a folder, without its stored folders.</summary>
        public bool Unzip_Nopath(string zipFile, string destination, string key, ref string storedPath, ref string fullBasePath, ref string message)
            => Extract(zipFile, destination, key, false, ref storedPath, ref fullBasePath, ref message);

        // File layout: the IV, then the data in CBC mode with PKCS7 padding; the key is the SHA-256 of the key bytes,
        // cut to the cipher's key size. Method 0 is the old one of the four-argument calls.
        private static int Run(bool encrypt, int method, string source, string destination, byte[] key, ref string error)
        {
            try
            {
                using (SymmetricAlgorithm alg = method == 1 ? (SymmetricAlgorithm)TripleDES.Create() : Aes.Create())
                {
                    alg.KeySize = method == 1 ? 192 : method == 2 ? 128 : method == 3 ? 192 : 256;
                    byte[] hash;
                    using (SHA256 sha = SHA256.Create()) hash = sha.ComputeHash(key);
                    var k = new byte[alg.KeySize / 8];
                    Array.Copy(hash, k, k.Length);
                    alg.Key = k;
                    alg.Mode = CipherMode.CBC;
                    alg.Padding = PaddingMode.PKCS7;
                    using (var input = new FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read))
                    using (var output = new FileStream(destination, FileMode.Create, FileAccess.Write))
                    {
                        var iv = new byte[alg.BlockSize / 8];
                        if (encrypt)
                        {
                            using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(iv);
                            output.Write(iv, 0, iv.Length);
                        }
                        else if (input.Read(iv, 0, iv.Length) != iv.Length)
                            throw new CryptographicException("The file is too short to be encrypted.");
                        alg.IV = iv;
                        using (ICryptoTransform t = encrypt ? alg.CreateEncryptor() : alg.CreateDecryptor())
                        using (var crypto = new CryptoStream(output, t, CryptoStreamMode.Write))
                            input.CopyTo(crypto);
                    }
                }
                return 0;
            }
            catch (Exception ex) when (ex is CryptographicException || ex is IOException || ex is UnauthorizedAccessException)
            {
                error = ex.Message;
                if (!encrypt) try { File.Delete(destination); } catch (Exception) { }
                return 1;
            }
        }

        private static bool Extract(string zipFile, string destination, string key, bool withFolders, ref string storedPath, ref string fullBasePath, ref string message)
        {
            try
            {
                using (ZipFile zip = ZipFile.Read(zipFile))
                {
                    if (!string.IsNullOrEmpty(key)) zip.Password = key;
                    fullBasePath = zip.Comment ?? "";
                    foreach (ZipEntry entry in zip)
                    {
                        if (entry.IsDirectory) continue;
                        storedPath = entry.FileName;
                        if (!string.IsNullOrEmpty(entry.Comment)) fullBasePath = entry.Comment;
                        string target = withFolders
                            ? Path.Combine(destination, entry.FileName.Replace('/', Path.DirectorySeparatorChar))
                            : Path.Combine(destination, Path.GetFileName(entry.FileName));
                        Directory.CreateDirectory(Path.GetDirectoryName(target));
                        using (var output = new FileStream(target, FileMode.Create, FileAccess.Write))
                            entry.Extract(output);
                    }
                }
                return true;
            }
            catch (Exception ex) when (ex is ZipException || ex is IOException || ex is UnauthorizedAccessException)
            {
                message = ex.Message;
                return false;
            }
        }

        private static byte[] FromHex(string hex)
        {
            hex = hex ?? "";
            var bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++) bytes[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return bytes;
        }
    }
}
