using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace AlviNia
{
    [StandardModule]
    internal static class AESModule
    {
        // Derive a 256-bit AES key from the passphrase (FIPS-compliant hashing)
        private static byte[] GetFIPSKey(byte[] passBytes)
        {
            byte[] result = new byte[0];

            try
            {
                using (SHA256Cng sha = new SHA256Cng())
                {
                    result = sha.ComputeHash(passBytes);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                ProjectData.ClearProjectError();
            }

            return result;
        }

        // Prepend IV to encrypted data
        private static byte[] PrependIV(byte[] iv, byte[] data)
        {
            byte[] output = new byte[checked(iv.Length + data.Length)];
            Array.Copy(iv, 0, output, 0, iv.Length);
            Array.Copy(data, 0, output, iv.Length, data.Length);
            return output;
        }

        // Extract IV from input data
        private static void ExtractIV(byte[] data, ref byte[] iv, ref byte[] payload)
        {
            if (data.Length < 17) // 16 bytes IV + at least 1 byte payload
                throw new CryptographicException("Data too short to contain IV.");

            iv = new byte[16];
            payload = new byte[data.Length - 16];

            Array.Copy(data, 0, iv, 0, 16);
            Array.Copy(data, 16, payload, 0, payload.Length);
        }

        private static void DebugLog(string label, byte[] bytes)
        {
            // Debug logging disabled
        }

        // Encrypt a UTF-8 string using AES-CBC + passphrase
        public static byte[] AES_Encrypt(string input, byte[] pass)
        {
            byte[] encrypted;
            byte[] key = GetFIPSKey(pass);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] plain = Encoding.UTF8.GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    encrypted = PrependIV(aes.IV, cipher);
                }
            }

            return encrypted;
        }

        public static string AES_Encrypt2HEX(string input, string pass)
        {
            string encrypted;
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] plain = Encoding.UTF8.GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    encrypted = BitConverter.ToString(PrependIV(aes.IV, cipher)).Replace("-", "");
                }
            }

            return encrypted;
        }

        public static string AES_Encrypt(string input, string pass, bool DoUnicode = false)
        {
            string encrypted = "";

            byte[] key = GetFIPSKey((!DoUnicode ? Encoding.ASCII : Encoding.Unicode).GetBytes(pass));

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] plain = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetBytes(input);
                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Plaintext", plain);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, cipher));
                    DebugLog("Encrypted", cipher);
                }
            }

            return encrypted;
        }

        public static byte[] AES_Encrypt_byteoutput(string input, string pass, bool DoUnicode = false)
        {
            byte[] key = GetFIPSKey((!DoUnicode ? Encoding.ASCII : Encoding.Unicode).GetBytes(pass));
            byte[] output;

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] plain = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetBytes(input);

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
                    output = PrependIV(aes.IV, cipher);
                }
            }

            return output;
        }

        public static string AES_Encrypt(byte[] input, string pass)
        {
            string encrypted;
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    encrypted = Convert.ToBase64String(PrependIV(aes.IV, cipher));
                }
            }

            return encrypted;
        }

        public static byte[] AES_EncryptBA(byte[] input, string pass)
        {
            byte[] encrypted;
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    encrypted = PrependIV(aes.IV, cipher);
                }
            }

            return encrypted;
        }

        public static string AES_Decrypt(byte[] input, byte[] pass)
        {
            string decrypted;
            byte[] key = GetFIPSKey(pass);

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    decrypted = Encoding.UTF8.GetString(plain);
                }
            }

            return decrypted;
        }

        public static string AES_DecryptFromHEX(string inputHEX, string pass)
        {
            string decrypted;
            byte[] input = Enumerable.Range(0, checked(inputHEX.Length / 2))
                                     .Select(i => Convert.ToByte(inputHEX.Substring(checked(i * 2), 2), 16))
                                     .ToArray();

            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    decrypted = Encoding.UTF8.GetString(plain);
                }
            }

            return decrypted;
        }

        public static string AES_Decrypt(string input, string pass, bool DoUnicode = false)
        {
            string decrypted = "";
            byte[] cipher = Convert.FromBase64String(input);
            byte[] key = GetFIPSKey((!DoUnicode ? Encoding.ASCII : Encoding.Unicode).GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] cipherPayload = new byte[0];
            ExtractIV(cipher, ref iv, ref cipherPayload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Encrypted", cipherPayload);

                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(cipherPayload, 0, cipherPayload.Length);
                    decrypted = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetString(plain);
                    DebugLog("decrypted", plain);
                }
            }

            return decrypted;
        }

        public static byte[] AES_DecryptBA(string input, string pass)
        {
            byte[] decrypted;
            byte[] cipher = Convert.FromBase64String(input);
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(cipher, ref iv, ref payload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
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

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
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

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (AesCryptoServiceProvider aes = new AesCryptoServiceProvider())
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
    }
}
