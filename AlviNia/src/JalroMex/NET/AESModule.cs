using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using Microsoft.VisualBasic;

namespace JalroMex.NET
{
    internal static class AESModule
    {
        private static byte[] GetFIPSKey(byte[] passBytes)
        {
            byte[] expandedKey = new byte[0];

            try
            {
                using (var sha256 = new SHA256Cng()) // FIPS-validated SHA-256
                {
                    expandedKey = sha256.ComputeHash(passBytes);
                }
            }
            catch (Exception)
            {
            }

            return expandedKey;
        }

        private static byte[] PrependIV(byte[] iv, byte[] data)
        {
            byte[] ivData = new byte[iv.Length + data.Length];
            Array.Copy(iv, 0, ivData, 0, iv.Length);
            Array.Copy(data, 0, ivData, iv.Length, data.Length);
            return ivData;
        }

        private static void ExtractIV(byte[] data, ref byte[] iv, ref byte[] payload)
        {
            if (data.Length < 17)
                throw new CryptographicException("Data too short to contain IV.");

            iv = new byte[16];
            payload = new byte[data.Length - 16];
            Array.Copy(data, 0, iv, 0, 16);
            Array.Copy(data, 16, payload, 0, payload.Length);
        }

        private static void DebugLog(string label, byte[] bytes)
        {
        }

        public static byte[] AES_Encrypt(string input, byte[] pass)
        {
            byte[] encrypted;

            byte[] keyBytes = GetFIPSKey(pass);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = Encoding.UTF8.GetBytes(input);
                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherText = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    encrypted = PrependIV(aes.IV, cipherText);
                }
            }

            return encrypted;
        }

        public static string AES_Encrypt2HEX(string input, string pass)
        {
            string encryptedHEX;

            byte[] keyBytes = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = Encoding.UTF8.GetBytes(input);
                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherText = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    encryptedHEX = BitConverter.ToString(PrependIV(aes.IV, cipherText)).Replace("-", "");
                }
            }

            return encryptedHEX;
        }

        public static string AES_Encrypt(string input, string pass, bool DoUnicode = false)
        {
            string encrypted = "";
            byte[] keyBytes = GetFIPSKey((DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass));
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetBytes(input);

                // Debug logging
                DebugLog("Key", keyBytes);
                DebugLog("IV", aes.IV);
                DebugLog("Plaintext", inputBytes);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherOnly = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, cipherOnly));

                    // Log encrypted
                    DebugLog("Encrypted", cipherOnly);
                }
            }
            return encrypted;
        }

        public static byte[] AES_Encrypt_byteoutput(string input, string pass, bool DoUnicode = false)
        {
            byte[] keyBytes = GetFIPSKey((DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass));
            byte[] encrypted;
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherOnly = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    encrypted = PrependIV(aes.IV, cipherOnly);
                }
            }
            return encrypted;
        }


        public static string AES_Encrypt(byte[] input, string pass)
        {
            string encrypted;
            byte[] keyBytes = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherOnly = encryptor.TransformFinalBlock(input, 0, input.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, cipherOnly));
                }
            }
            return encrypted;
        }

        public static byte[] AES_EncryptBA(byte[] input, string pass)
        {
            byte[] encrypted;
            byte[] keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass));
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipherOnly = encryptor.TransformFinalBlock(input, 0, input.Length);
                    encrypted = PrependIV(aes.IV, cipherOnly);
                }
            }
            return encrypted;
        }

        public static string AES_Decrypt(byte[] input, byte[] pass)
        {
            string decrypted;
            byte[] keyBytes = GetFIPSKey(pass);
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(input, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] result = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                    decrypted = Encoding.UTF8.GetString(result);
                }
            }
            return decrypted;
        }

        public static string AES_DecryptFromHEX(string inputHEX, string pass)
        {
            string decrypted;
            byte[] input = Enumerable.Range(0, inputHEX.Length / 2).Select(i => Convert.ToByte(inputHEX.Substring(i * 2, 2), 16)).ToArray();
            byte[] keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass));
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(input, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] result = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                    decrypted = Encoding.UTF8.GetString(result);
                }
            }
            return decrypted;
        }

        public static string AES_Decrypt(string input, string pass, bool DoUnicode = false)
        {
            string decrypted = "";
            byte[] fullCipher = Convert.FromBase64String(input);
            byte[] keyBytes = GetFIPSKey((DoUnicode ? Encoding.Unicode : Encoding.ASCII).GetBytes(pass));

            // Extract IV from beginning of ciphertext
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(fullCipher, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                // Debug logging
                DebugLog("Key", keyBytes);
                DebugLog("IV", aes.IV);
                DebugLog("Encrypted", cipherBytes);

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] plainBytes = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                    decrypted = (DoUnicode ? Encoding.Unicode : Encoding.UTF8).GetString(plainBytes);

                    // Log decrypted
                    DebugLog("decrypted", plainBytes);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(string input, string pass)
        {
            byte[] decrypted;
            byte[] inputBytes = Convert.FromBase64String(input);
            byte[] keyBytes = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(inputBytes, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(byte[] input, string pass)
        {
            byte[] decrypted;
            byte[] keyBytes = GetFIPSKey(Encoding.ASCII.GetBytes(pass));
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(input, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                }
            }
            return decrypted;
        }

        public static byte[] AES_DecryptBA(byte[] input, byte[] pass)
        {
            byte[] decrypted;
            byte[] keyBytes = GetFIPSKey(pass);
            byte[] iv = new byte[0];
            byte[] cipherBytes = new byte[0];
            ExtractIV(input, ref iv, ref cipherBytes);
            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = keyBytes;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    decrypted = decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length);
                }
            }
            return decrypted;
        }
    }
}
