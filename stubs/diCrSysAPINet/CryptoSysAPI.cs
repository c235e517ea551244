// Stand-in for the CryptoSys API classes Cnv, Des and Mode (namespace CryptoSysAPI), which are not to be had:
// hex conversion of text (one byte a character) and DES on hex data without padding, handed on to
// System.Security.Cryptography.
using System;
using System.Security.Cryptography;
using System.Text;

namespace CryptoSysAPI
{
    public enum Mode { ECB, CBC }

    public static class Cnv
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        public static string ToHex(string s)
        {
            var hex = new StringBuilder();
            foreach (byte b in Latin1.GetBytes(s ?? "")) hex.Append(b.ToString("X2"));
            return hex.ToString();
        }

        public static string StringFromHex(string hex) => Latin1.GetString(FromHex(hex));

        internal static byte[] FromHex(string hex)
        {
            hex = hex ?? "";
            var bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++) bytes[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return bytes;
        }
    }

    public static class Des
    {
        /// <summary>DES-encrypts hex data whose length is a multiple of 8 bytes with an 8-byte hex key;
        /// the IV (hex) is used in CBC mode. Returns hex, or "" when the data or key has the wrong length.</summary>
        public static string Encrypt(string inputHex, string keyHex, Mode mode, string ivHex) => Run(true, inputHex, keyHex, mode, ivHex);

        public static string Decrypt(string inputHex, string keyHex, Mode mode, string ivHex) => Run(false, inputHex, keyHex, mode, ivHex);

        private static string Run(bool encrypt, string inputHex, string keyHex, Mode mode, string ivHex)
        {
            byte[] data = Cnv.FromHex(inputHex), key = Cnv.FromHex(keyHex);
            if (key.Length != 8 || data.Length % 8 != 0) return "";
            using (DES des = DES.Create())
            {
                des.Mode = mode == Mode.CBC ? CipherMode.CBC : CipherMode.ECB;
                des.Padding = PaddingMode.None;
                des.Key = key;
                des.IV = mode == Mode.CBC ? Cnv.FromHex(ivHex) : new byte[8];
                using (ICryptoTransform t = encrypt ? des.CreateEncryptor() : des.CreateDecryptor())
                {
                    var hex = new StringBuilder();
                    foreach (byte b in t.TransformFinalBlock(data, 0, data.Length)) hex.Append(b.ToString("X2"));
                    return hex.ToString();
                }
            }
        }
    }
}
