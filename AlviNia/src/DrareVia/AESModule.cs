using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace DrareVia
{
    /// <summary>
    /// AES Encryption and Decryption using FIPS-compliant SHA256.
    /// </summary>
    [StandardModule]
    internal sealed class AESModule
    {
        // FIPS-compliant key derivation using SHA256
        private static byte[] GetFIPSKey(byte[] passBytes)
        {
            byte[] key = new byte[0];
            try
            {
                using (var sha256 = new SHA256Cng()) // FIPS-140 algorithm
                {
                    key = sha256.ComputeHash(passBytes);
                }
            }
            catch (Exception ex) { ProjectData.SetProjectError(ex); ProjectData.ClearProjectError(); }
            return key;
        }

        // Prepend IV to ciphertext
        private static byte[] PrependIV(byte[] iv, byte[] data)
        {
            byte[] result = new byte[iv.Length + data.Length];
            Array.Copy(iv, 0, result, 0, iv.Length);
            Array.Copy(data, 0, result, iv.Length, data.Length);
            return result;
        }

        // Extract IV from packed ciphertext
        private static void ExtractIV(byte[] data, ref byte[] iv, ref byte[] payload)
        {
            if (data.Length < 17) throw new CryptographicException("Data too short to contain IV.");
            iv = new byte[16];
            payload = new byte[data.Length - 16];
            Array.Copy(data, 0, iv, 0, 16);
            Array.Copy(data, 16, payload, 0, payload.Length);
        }

        // Debug helper
        private static void DebugLog(string label, byte[] bytes)
        {
        }

        public static byte[] AES_Encrypt(string input, byte[] pass)
        {
            byte[] key = GetFIPSKey(pass);
            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                byte[] inputBytes = Encoding.UTF8.GetBytes(input);
                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    return PrependIV(aes.IV, cipher);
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
                byte[] inputBytes = Encoding.UTF8.GetBytes(input);
                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    string hex = BitConverter.ToString(PrependIV(aes.IV, cipher)).Replace("-", "");
                    return hex;
                }
            }
        }

        public static string AES_Encrypt(string input, string pass, bool DoUnicode = false)
        {
            string retval = "";
            Encoding encoding = !DoUnicode ? Encoding.ASCII : Encoding.Unicode;
            byte[] key = GetFIPSKey(encoding.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetBytes(input);
                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Plaintext", inputBytes);

                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    retval = Convert.ToBase64String(PrependIV(aes.IV, cipher));
                    DebugLog("Encrypted", cipher);
                }
            }

            return retval;
        }

        public static byte[] AES_Encrypt_byteoutput(string input, string pass, bool DoUnicode = false)
        {
            Encoding encoding = !DoUnicode ? Encoding.ASCII : Encoding.Unicode;
            byte[] retval;
            byte[] key = GetFIPSKey(encoding.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                byte[] inputBytes = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetBytes(input);
                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length);
                    retval = PrependIV(aes.IV, cipher);
                }
            }
            
            return retval;
        }

        public static string AES_Encrypt(byte[] input, string pass)
        {
            string retval = "";
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.GenerateIV();
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    retval = Convert.ToBase64String(PrependIV(aes.IV, cipher));
                }
            }

            return retval;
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
                using (var encryptor = aes.CreateEncryptor())
                {
                    byte[] cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    return PrependIV(aes.IV, cipher);
                }
            }
        }

        public static string AES_Decrypt(byte[] input, byte[] pass)
        {
            string retval = "";
            byte[] key = GetFIPSKey(pass);

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    retval = Encoding.UTF8.GetString(decrypted);
                }
            }

            return retval;
        }

        public static string AES_DecryptFromHEX(string inputHEX, string pass)
        {
            string retval;
            byte[] input;
            input = Enumerable.Range(0, inputHEX.Length / 2).Select(i => Convert.ToByte(inputHEX.Substring(i * 2, 2), 16)).ToArray();
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    retval = Encoding.UTF8.GetString(decrypted);
                }
            }

            return retval;
        }

        public static string AES_Decrypt(string input, string pass, bool DoUnicode = false)
        {
            string retval = "";
            Encoding encoding = !DoUnicode ? Encoding.ASCII : Encoding.Unicode;
            byte[] fullCipher = Convert.FromBase64String(input);
            byte[] key = GetFIPSKey(encoding.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(fullCipher, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                DebugLog("Key", key);
                DebugLog("IV", aes.IV);
                DebugLog("Encrypted", payload);

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    retval = (!DoUnicode ? Encoding.UTF8 : Encoding.Unicode).GetString(decrypted);
                    DebugLog("decrypted", decrypted);
                }
            }

            return retval;
        }

        public static byte[] AES_DecryptBA(string input, string pass)
        {
            byte[] fullCipher = Convert.FromBase64String(input);
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(fullCipher, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    return decrypted;
                }
            }
        }

        public static byte[] AES_DecryptBA(byte[] input, string pass)
        {
            byte[] key = GetFIPSKey(Encoding.ASCII.GetBytes(pass));

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    return decrypted;
                }
            }
        }

        public static byte[] AES_DecryptBA(byte[] input, byte[] pass)
        {
            byte[] key = GetFIPSKey(pass);

            byte[] iv = new byte[0];
            byte[] payload = new byte[0];
            ExtractIV(input, ref iv, ref payload);

            using (var aes = new AesCryptoServiceProvider())
            {
                aes.Key = key;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;

                using (var decryptor = aes.CreateDecryptor())
                {
                    byte[] decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    return decrypted;
                }
            }
        }
    }
}
