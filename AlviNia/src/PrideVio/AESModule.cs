using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace PrideVio
{
    internal static class AESModule
    {
        private static byte[] GetFIPSKey(byte[] passBytes)
        {
            try
            {
                using (var sha = new SHA256Cng())
                {
                    return sha.ComputeHash(passBytes);
                }
            }
            catch
            {
                return Array.Empty<byte>();
            }
        }
        private static byte[] PrependIV(byte[] iv, byte[] data)
        {
            byte[] full = new byte[iv.Length + data.Length];
            Array.Copy(iv, 0, full, 0, iv.Length);
            Array.Copy(data, 0, full, iv.Length, data.Length);
            return full;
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
            byte[] _AES_FIPS_Key = GetFIPSKey(pass);

            using (AesCryptoServiceProvider myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                byte[] inp = System.Text.Encoding.UTF8.GetBytes(input);
                using (ICryptoTransform encryptor = myAes.CreateEncryptor())
                {
                    byte[] encrypted = encryptor.TransformFinalBlock(inp, 0, inp.Length);
                    return PrependIV(myAes.IV, encrypted);
                }
            }
        }
        public static String AES_Encrypt2HEX(String input, String pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                byte[] inp = System.Text.Encoding.UTF8.GetBytes(input);
                using (ICryptoTransform encryptor = myAes.CreateEncryptor())
                {
                    byte[] encrypted = encryptor.TransformFinalBlock(inp, 0, inp.Length);
                    return BitConverter.ToString(PrependIV(myAes.IV, encrypted)).Replace("-", "");
                }
            }
        }
        public static string AES_Encrypt(string input, string pass, bool DoUnicode = false)
        {
            string result = "";
            byte[] _AES_FIPS_Key = GetFIPSKey(DoUnicode ? System.Text.Encoding.Unicode.GetBytes(pass) : System.Text.Encoding.ASCII.GetBytes(pass));

            using (AesCryptoServiceProvider myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                byte[] bytesOfTheString = DoUnicode ? System.Text.Encoding.Unicode.GetBytes(input) : System.Text.Encoding.UTF8.GetBytes(input);
                DebugLog("Key", _AES_FIPS_Key);
                DebugLog("IV", myAes.IV);
                DebugLog("Plaintext", bytesOfTheString);

                using (ICryptoTransform encryptor = myAes.CreateEncryptor())
                {
                    byte[] encrypted = encryptor.TransformFinalBlock(bytesOfTheString, 0, bytesOfTheString.Length);
                    result = System.Convert.ToBase64String(PrependIV(myAes.IV, encrypted));
                    DebugLog("Encrypted", encrypted);
                }
            }

            return result;
        }
        public static byte[] AES_Encrypt_byteoutput(string input, string pass, bool DoUnicode = false)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(DoUnicode ? System.Text.Encoding.Unicode.GetBytes(pass) : System.Text.Encoding.ASCII.GetBytes(pass));


            using (AesCryptoServiceProvider myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                byte[] bytesOfTheString = DoUnicode ? System.Text.Encoding.Unicode.GetBytes(input) : System.Text.Encoding.UTF8.GetBytes(input);

                using (ICryptoTransform encryptor = myAes.CreateEncryptor())
                {
                    byte[] encrypted = encryptor.TransformFinalBlock(bytesOfTheString, 0, bytesOfTheString.Length);
                    return PrependIV(myAes.IV, encrypted);
                }
            }

        }
        public static string AES_Encrypt(byte[] input, string pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));

            byte[] cipher;

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var encryptor = myAes.CreateEncryptor())
                {
                    cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    return System.Convert.ToBase64String(PrependIV(myAes.IV, cipher));
                }
            }
        }
        public static byte[] AES_EncryptBA(byte[] input, string pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.GenerateIV();
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var encryptor = myAes.CreateEncryptor())
                {
                    var cipher = encryptor.TransformFinalBlock(input, 0, input.Length);
                    return PrependIV(myAes.IV, cipher);
                }
            }
        }
        public static string AES_Decrypt(byte[] input, byte[] pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(pass);
            byte[] iv = Array.Empty<byte>();
            byte[] payload = Array.Empty<byte>();

            ExtractIV(input, ref iv, ref payload);

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var decryptor = myAes.CreateDecryptor())
                {
                    var decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    return System.Text.Encoding.UTF8.GetString(decrypted);
                }
            }
        }
        public static string AES_DecryptFromHEX(String inputHEX, String pass)
        {
            byte[] input = Enumerable.Range(0, inputHEX.Length / 2)
                        .Select(i => Convert.ToByte(inputHEX.Substring(i * 2, 2), 16))
                        .ToArray();

            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));
            byte[] iv = Array.Empty<byte>();
            byte[] payload = Array.Empty<byte>();

            ExtractIV(input, ref iv, ref payload);

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var decryptor = myAes.CreateDecryptor())
                {
                    var decrypted = decryptor.TransformFinalBlock(payload, 0, payload.Length);
                    return System.Text.Encoding.UTF8.GetString(decrypted);
                }
            }
        }
        public static string AES_Decrypt(string input, string pass, bool DoUnicode = false)
        {
            string decrypted = "";
            byte[] fullCipher = System.Convert.FromBase64String(input);
            byte[] _AES_FIPS_Key = GetFIPSKey(DoUnicode ? System.Text.Encoding.Unicode.GetBytes(pass) : System.Text.Encoding.ASCII.GetBytes(pass));
            byte[] iv = Array.Empty<byte>();
            byte[] encrypted = Array.Empty<byte>();

            ExtractIV(fullCipher, ref iv, ref encrypted);

            using (AesCryptoServiceProvider myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;
                DebugLog("Key", _AES_FIPS_Key);
                DebugLog("IV", myAes.IV);
                DebugLog("Encrypted", encrypted);

                using (ICryptoTransform decryptor = myAes.CreateDecryptor())
                {
                    byte[] restoredText = decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length);
                    decrypted = (DoUnicode ? System.Text.Encoding.Unicode : System.Text.Encoding.UTF8).GetString(restoredText);
                    DebugLog("decrypted", restoredText);
                }
            }

            return decrypted;
        }
        public static byte[] AES_DecryptBA(string input, string pass)
        {
            byte[] fullCipher = System.Convert.FromBase64String(input);
            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));
            byte[] iv = Array.Empty<byte>();
            byte[] encrypted = Array.Empty<byte>();

            ExtractIV(fullCipher, ref iv, ref encrypted);

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var decryptor = myAes.CreateDecryptor())
                {
                    return decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length);
                }
            }
        }
        public static byte[] AES_DecryptBA(byte[] input, string pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(System.Text.Encoding.ASCII.GetBytes(pass));
            byte[] iv = Array.Empty<byte>();
            byte[] encrypted = Array.Empty<byte>();

            ExtractIV(input, ref iv, ref encrypted);

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var decryptor = myAes.CreateDecryptor())
                {
                    return decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length);
                }
            }
        }
        public static byte[] AES_DecryptBA(byte[] input, byte[] pass)
        {
            byte[] _AES_FIPS_Key = GetFIPSKey(pass);
            byte[] iv = Array.Empty<byte>();
            byte[] encrypted = Array.Empty<byte>();

            ExtractIV(input, ref iv, ref encrypted);

            using (var myAes = new AesCryptoServiceProvider())
            {
                myAes.Key = _AES_FIPS_Key;
                myAes.IV = iv;
                myAes.Mode = CipherMode.CBC;
                myAes.Padding = PaddingMode.PKCS7;

                using (var decryptor = myAes.CreateDecryptor())
                {
                    return decryptor.TransformFinalBlock(encrypted, 0, encrypted.Length);
                }
            }
        }
    }
}
