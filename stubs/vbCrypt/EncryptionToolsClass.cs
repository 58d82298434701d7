// Stand-in for the COM library vbCrypt (class EncryptionTools), which cannot be had here. It is
// not that library's cipher: Encrypt turns a text into Base64 of its AES encryption under a key
// derived from the key string, and Decrypt turns such a text back.
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace vbCrypt
{
    [ProgId("vbCrypt.EncryptionTools")]
    public class EncryptionToolsClass
    {
        public string Encrypt(string key, ref string text)
        {
            return Convert.ToBase64String(Transform(key, Encoding.UTF8.GetBytes(text), true));
        }

        public string Decrypt(string key, ref string text)
        {
            return Encoding.UTF8.GetString(Transform(key, Convert.FromBase64String(text), false));
        }

        static byte[] Transform(string key, byte[] data, bool encrypt)
        {
            using (var aes = Aes.Create())
            using (var derived = new Rfc2898DeriveBytes(key, Encoding.UTF8.GetBytes("vbCrypt.EncryptionTools"), 1000))
            {
                aes.Key = derived.GetBytes(32);
                aes.IV = derived.GetBytes(16);
                using (var transform = encrypt ? aes.CreateEncryptor() : aes.CreateDecryptor())
                {
                    return transform.TransformFinalBlock(data, 0, data.Length);
                }
            }
        }
    }
}
