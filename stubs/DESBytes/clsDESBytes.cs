// Stand-in for the maker's DESBytes COM class (clsDESBytes and its interop class clsDESBytesClass), which is not
// here: DES-ECB with PKCS7 padding under the library's own key, the cipher text written as upper-case hex.
// The library's key is not known; the stand-in holds a placeholder.
using System.Security.Cryptography;
using System.Text;

namespace DESBytes
{
    public class clsDESBytes
    {
        private static readonly byte[] Key = Encoding.ASCII.GetBytes("PLACEHLD");

        /// <summary>Encrypts a text; returns its cipher as hex.</summary>
        public string EncryptBYTES(ref string plain)
        {
            byte[] data = Encoding.UTF8.GetBytes(plain ?? "");
            var hex = new StringBuilder();
            foreach (byte b in Run(true, data)) hex.Append(b.ToString("X2"));
            return hex.ToString();
        }

        /// <summary>Decrypts the hex that <see cref="EncryptBYTES"/> made; no text (a key never set) gives no text.</summary>
        public string DecryptBYTES(ref string hex)
        {
            if (string.IsNullOrEmpty(hex)) return "";
            var data = new byte[hex.Length / 2];
            for (int i = 0; i < data.Length; i++) data[i] = System.Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return Encoding.UTF8.GetString(Run(false, data));
        }

        private static byte[] Run(bool encrypt, byte[] data)
        {
            using (DES des = DES.Create())
            {
                des.Mode = CipherMode.ECB;
                des.Padding = PaddingMode.PKCS7;
                des.Key = Key;
                using (ICryptoTransform t = encrypt ? des.CreateEncryptor() : des.CreateDecryptor())
                    return t.TransformFinalBlock(data, 0, data.Length);
            }
        }
    }

    public class clsDESBytesClass : clsDESBytes { }
}
