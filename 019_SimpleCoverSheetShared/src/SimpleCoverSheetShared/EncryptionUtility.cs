/*
 * Encrypts and decrypts byte arrays and strings with RijndaelManaged in its default settings
 * (128-bit blocks, CBC mode, PKCS7 padding), using a key and IV held by each instance. The string
 * methods wrap the byte path: Encrypt(string) encodes the text as UTF-8 and returns Base64, and
 * Decrypt(string) reverses both steps through DecryptInternal. A new transform is created on every
 * call from the current Key and IV, so changing them affects only later calls. Decryption needs
 * the same key and IV that encrypted the data.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace SimpleCoverSheetShared
{
    public class EncryptionUtility
    {
        private static Encoding m_encoding = new UTF8Encoding();
        private static byte[] m_defaultKey = { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };
        private static byte[] m_defaultIV = { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 };
        private byte[] m_key;
        private byte[] m_IV;


        /// <summary>
        /// The static default arrays are passed by reference and not copied, so writing into the
        /// arrays returned by Key or IV changes them for every default-constructed instance still
        /// holding them.
        /// </summary>
        public EncryptionUtility()
            : this( m_defaultKey, m_defaultIV )
        {

        }
        //-----------------------------------------CONSTRUCTORS------------------------------
        public EncryptionUtility( byte[] key, byte[] IV )
        {
            m_key = key;
            m_IV = IV;
        }
        //-----------------------------------------PROPERTIES--------------------------------
        public byte[] Key
        {
            get { return m_key; }
            set { m_key = value; }
        }

        public byte[] IV
        {
            get { return m_IV; }
            set { m_IV = value; }
        }
        //-----------------------------------------METHODS-----------------------------------
        public string Encrypt( string data )
        {
            // Example: "abc" is 3 UTF-8 bytes, PKCS7 pads it to one 16-byte block, and the Base64
            // form of 16 bytes is 24 characters.
            return Convert.ToBase64String( Encrypt( m_encoding.GetBytes( data ) ) );
        }

        public byte[] Encrypt( byte[] data )
        {
            byte[] encryptedData = null;
            RijndaelManaged rm = new RijndaelManaged();

            using ( ICryptoTransform encryptor = rm.CreateEncryptor( m_key, m_IV ) )
            {
                using ( MemoryStream memoryStream = new MemoryStream() )
                {
                    using ( CryptoStream cryptoStream = new CryptoStream( memoryStream, encryptor, CryptoStreamMode.Write ) )
                    {
                        //Do encryption
                        cryptoStream.Write( data, 0, data.Length );
                        // FlushFinalBlock writes the padded last block; reading memoryStream
                        // before this call would miss that block.
                        cryptoStream.FlushFinalBlock();

                        encryptedData = memoryStream.ToArray();
                    }
                }
            }

            return encryptedData;
        }

        public string Decrypt( string encryptedData )
        {
            return DecryptInternal( Convert.FromBase64String( encryptedData ) );
        }

        public byte[] Decrypt( byte[] encryptedData )
        {
            RijndaelManaged rm = new RijndaelManaged();

            using ( ICryptoTransform decryptor = rm.CreateDecryptor( m_key, m_IV ) )
            {
                using ( MemoryStream memoryStream = new MemoryStream( encryptedData ) )
                {
                    using ( CryptoStream cryptoStream = new CryptoStream( memoryStream, decryptor, CryptoStreamMode.Read ) )
                    {
                        using ( MemoryStream outputStream = new MemoryStream() )
                        {
                            // Padding is removed as the final block is read. Input whose length is
                            // not a multiple of 16 bytes, or whose padding does not check out,
                            // throws CryptographicException here.
                            cryptoStream.CopyTo( outputStream );
                            return outputStream.ToArray();
                        }
                    }
                }
            }
        }

        private string DecryptInternal( byte[] encrypedData )
        {
            RijndaelManaged rm = new RijndaelManaged();
            string decryptedData;

            using ( ICryptoTransform decryptor = rm.CreateDecryptor( m_key, m_IV ) )
            {
                using ( MemoryStream memoryStream = new MemoryStream( encrypedData ) )
                {
                    using ( CryptoStream cryptoStream = new CryptoStream( memoryStream, decryptor, CryptoStreamMode.Read ) )
                    {
                        // The bytes are decoded with the same UTF-8 encoding that Encrypt(string)
                        // used, so Decrypt(Encrypt(s)) returns s.
                        using ( StreamReader streamReader = new StreamReader( cryptoStream, m_encoding ) )
                        {
                            decryptedData = streamReader.ReadToEnd();
                        }
                    }
                }
            }

            return decryptedData;
        }
    }
}
