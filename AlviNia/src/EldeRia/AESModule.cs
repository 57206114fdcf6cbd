using System;
using System.Security.Cryptography;
using System.Text;
using System.Linq;

namespace EldeRia
{
    /// <summary>
    /// AESModule - AES encryption/decryption
    /// 
    /// Key derivation uses SHA256.
    /// AES-CBC with PKCS7 padding is used throughout.
    /// 
    /// NOTE: IV is PREPENDED to ciphertext.
    /// </summary>
    internal static class AESModule
    {
        #region FIPS Helper Functions

        private static byte[] GetFIPSKey(byte[] passBytes)
        {
            byte[] key = new byte[] { };
            try
            {
                using (var sha256 = new SHA256Cng())
                {
                    key = sha256.ComputeHash(passBytes);
                }
            }
            catch (Exception)
            {
            }
            return key;
        }

        private static byte[] PrependIV(byte[] iv, byte[] data)
        {
            byte[] result = new byte[iv.Length + data.Length];
            Array.Copy(iv, 0, result, 0, iv.Length);
            Array.Copy(data, 0, result, iv.Length, data.Length);
            return result;
        }

        private static void ExtractIV(byte[] data, ref byte[] iv, ref byte[] payload)
        {
            if (data.Length < 16 + 1)
            {
                throw new CryptographicException("Data too short to contain IV.");
            }
            iv = new byte[16];
            payload = new byte[data.Length - 16];
            Array.Copy(data, 0, iv, 0, 16);
            Array.Copy(data, 16, payload, 0, payload.Length);
        }

        private static void DebugLog(string label, byte[] bytes)
        {
        }

        #endregion

        #region Encryption Functions

        /// <summary>
        /// Key: SHA256(pass), UTF8 plaintext, IV prepended.
        /// </summary>
        public static byte[] AES_Encrypt(string input, byte[] pass)
        {
            byte[] key = GetFIPSKey(pass);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] dataToEncrypt = Encoding.UTF8.GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(dataToEncrypt, 0, dataToEncrypt.Length);
                    return PrependIV(aes.IV, encryptedData);
                }
            }
        }

        public static string AES_Encrypt2HEX(string input, string pass)
        {
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] dataToEncrypt = Encoding.UTF8.GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(dataToEncrypt, 0, dataToEncrypt.Length);
                    return BitConverter.ToString(PrependIV(aes.IV, encryptedData)).Replace("-", "");
                }
            }
        }

        public static string AES_Encrypt(string input, string pass, bool DoUnicode = false)
        {
            string encrypted = "";
            byte[] passBytes = (DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass);
            byte[] key = GetFIPSKey(passBytes);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] dataToEncrypt = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetBytes(input);
                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Plaintext", dataToEncrypt);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(dataToEncrypt, 0, dataToEncrypt.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, encryptedData));
                    DebugLog("Encrypted", encryptedData);
                }
            }
            return encrypted;
        }

        public static byte[] AES_Encrypt_byteoutput(string input, string pass, bool DoUnicode = false)
        {
            byte[] passBytes = (DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass);
            byte[] key = GetFIPSKey(passBytes);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] dataToEncrypt = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(dataToEncrypt, 0, dataToEncrypt.Length);
                    return PrependIV(aes.IV, encryptedData);
                }
            }
        }

        public static string AES_Encrypt(byte[] input, string pass)
        {
            string encrypted = "";
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(input, 0, input.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, encryptedData));
                }
            }
            return encrypted;
        }

        public static byte[] AES_EncryptBA(byte[] input, string pass)
        {
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] encryptedData = encryptor.TransformFinalBlock(input, 0, input.Length);
                    return PrependIV(aes.IV, encryptedData);
                }
            }
        }

        #endregion

        #region Decryption Functions

        public static string AES_Decrypt(byte[] input, byte[] pass)
        {
            string decrypted;
            byte[] key = GetFIPSKey(pass);

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] decryptedData = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    decrypted = Encoding.UTF8.GetString(decryptedData);
                }
            }
            return decrypted;
        }

        public static string AES_DecryptFromHEX(string inputHEX, string pass)
        {
            string decrypted;
            byte[] input = Enumerable.Range(0, inputHEX.Length / 2).Select(i => Convert.ToByte(inputHEX.Substring(i * 2, 2), 16)).ToArray();
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] decryptedData = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    decrypted = Encoding.UTF8.GetString(decryptedData);
                }
            }
            return decrypted;
        }

        public static string AES_Decrypt(string input, string pass, bool DoUnicode = false)
        {
            string decrypted = "";
            byte[] inputBytes = Convert.FromBase64String(input);
            byte[] passBytes = (DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass);
            byte[] key = GetFIPSKey(passBytes);

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(inputBytes, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Encrypted", payload);

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] decryptedData = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    decrypted = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetString(decryptedData);
                    DebugLog("decrypted", decryptedData);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(string input, string pass)
        {
            byte[] decrypted;
            byte[] inputBytes = Convert.FromBase64String(input);
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(inputBytes, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(byte[] input, string pass)
        {
            byte[] decrypted;
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(byte[] input, byte[] pass)
        {
            byte[] decrypted;
            byte[] key = GetFIPSKey(pass);

            byte[] iv = new byte[] { };
            byte[] payload = new byte[] { };
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                }
            }
            return decrypted;
        }

        #endregion
    }
}
